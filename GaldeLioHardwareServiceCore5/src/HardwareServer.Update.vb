' Loads the hardware service's XML configuration into device objects and reconciles it with
' hardware found at runtime. It also runs the polling loop that reads inputs, routes them through
' the patch bay, writes outputs and reports events. ReadConfiguration builds mConfig and hands its
' devices to mPatchBay. UpdateThread loops while mbActive, holding mMutex around UpdateHardware
' and UpdateClients so client changes cannot interleave with a device pass. It signals
' mStoppedEvent once the loop ends.
Imports System.IO
Imports System.Net
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports System.Xml.XPath
Partial Public NotInheritable Class HardwareServer
	Implements IHardwareServer, IDisposable
	' hardware configuration
	' running
	Private Function ReadConfiguration(profileName As String) As Boolean
		___BRDebug.EnterMethod()
		' The file lives in a "Hardware Service v5" subfolder of the profile's local files
		' directory.
		Dim dataDirectory As String = ___BRGeneral.GetLocalFilesDirectory(profileName) & "\" & "Hardware Service v5\"
		Try
			' An existing directory is not an error here; any exception makes the whole load
			' return False before the file is touched.
			IO.Directory.CreateDirectory(dataDirectory)
		Catch ex As Exception
			Dim info = "Create directory failed " & ex.Message
			___BRDebug.ExitMethod(info)
			Return False
		End Try
		' From here the variable holds the full file path, not the directory.
		dataDirectory = dataDirectory & "HardwareService5.xml"
		Dim configuration As New HardwareConfiguration
		' Discovered hardware is used twice: to write a default file on first run, and later to
		' mark configured devices Missing or to add new ones.
		Dim discovered As HardwareConfiguration = GetAllHardware()
		' create hardware file if not found
		If My.Computer.FileSystem.FileExists(dataDirectory) = False Then
			___BRDebug.ExitMethod("File " & dataDirectory & " not found, creating default hardware config...")
			' On first run the default port and the discovered devices are written out, then the
			' new file is read back below like any existing one. A tcpPort element in it can still
			' override this port.
			mTCPPort = Hardware.DefaultPort


			If WriteConfiguration(profileName, discovered, dataDirectory) = False Then
				___BRDebug.Append("Error writing default hardware config", DebugMode.Normal, DebugIndent.None)
				Return False
			End If
		End If
		Dim xmlDoc As XDocument
		Try
			xmlDoc = XDocument.Load(dataDirectory)
		Catch ex As Exception
			___BRDebug.ExitMethod("Failed to load XML document : " & ex.Message)
			Return False
		End Try
		Dim thisElement As XElement
		' Without the root element nothing else can be located, so the load fails.
		thisElement = xmlDoc.XPathSelectElement("galdeLio.HardwareService5")
		If thisElement Is Nothing Then
			___BRDebug.ExitMethod("Failed to read root node")
			Return False
		End If
		thisElement = xmlDoc.XPathSelectElement("galdeLio.HardwareService5/tcpPort")
		If thisElement Is Nothing = False Then
			' Val yields 0 for non-numeric text, so a garbled port is still passed through
			' TCPPortRange rather than throwing.
			mTCPPort = Hardware.TCPPortRange(CInt(Val(thisElement.Value)))
		End If
		thisElement = xmlDoc.XPathSelectElement("galdeLio.HardwareService5/latency")
		If thisElement Is Nothing = False Then
			' The value is bounded by 50 and 1000 and later used as the sleep time in milliseconds
			' between polling passes. If the element is absent, mLatency keeps its previous value.
			mLatency = ToRange(Val(thisElement.Value), 50.0, 1000.0)
		End If
		Dim hostEntry = Dns.GetHostEntry(My.Computer.Name)
		' This single ServerInfo instance is assigned to every device read from the file.
		mServerInfo = New ServerInfo(-1, hostEntry.HostName, My.Computer.Name, mTCPPort)
		Dim devicesChecked As Integer
		Dim success As Boolean
		Try
			' A device entry is silently skipped unless deviceType, deviceReference and
			' deviceHandle are all present and parse. A missing or unparsable availability falls
			' back to Disabled rather than Missing.
			Dim elements = xmlDoc.XPathSelectElements("galdeLio.HardwareService5/devices/device")
			devicesChecked = 0
			For Each element In elements
				Dim hardwareNow As DeviceBase = Nothing
				Dim typeNow As HardwareDeviceTypeEnum
				Dim handleNow As Integer = -1
				Dim referenceNow As Integer = -1
				Dim availabilityNow As AvailabilityEnum = AvailabilityEnum.Missing
				Dim descriptionNow As String = ""
				Dim thisEl As XElement
				thisEl = element.XPathSelectElement("./deviceType")
				If thisEl Is Nothing = False Then
					' Val returns a number, so the enum is parsed from its numeric text. An
					' undefined number still parses, matches no Case below, leaves hardwareNow
					' Nothing and the entry is dropped.
					If [Enum].TryParse(Val(thisEl.Value), typeNow) = True Then
						thisEl = element.XPathSelectElement("./deviceReference")
						If thisEl Is Nothing = False Then
							If Long.TryParse(thisEl.Value, referenceNow) = True Then
								thisEl = element.XPathSelectElement("./availability")
								Dim availabilityNew As AvailabilityEnum
								If thisEl Is Nothing = False Then
									If [Enum].TryParse(Val(thisEl.Value), availabilityNew) = True Then
										availabilityNow = availabilityNew
									Else
										availabilityNow = AvailabilityEnum.Disabled
									End If
								Else
									availabilityNow = AvailabilityEnum.Disabled
								End If
								thisEl = element.XPathSelectElement("./deviceHandle")
								If thisEl Is Nothing = False Then
									If Long.TryParse(thisEl.Value, handleNow) = True Then
										thisEl = element.XPathSelectElement("./description")
										If thisEl Is Nothing = False Then
											descriptionNow = thisEl.Value
										End If
										Dim additionalParametersElement As XElement = element.XPathSelectElement("./additionalParameters")
										' Disabled entries are skipped before creation and do not
										' count toward the 1000-device cap.
										Select Case typeNow
											Case HardwareDeviceTypeEnum.Disabled
												Continue For
											Case HardwareDeviceTypeEnum.VirtualNetwork
												hardwareNow = New VirtualNetworkDevice
											Case HardwareDeviceTypeEnum.Joystick
												hardwareNow = New JoystickDevice
											Case HardwareDeviceTypeEnum.RS232
												hardwareNow = New RS232Device
											Case HardwareDeviceTypeEnum.AdvantechDAQNavi
												hardwareNow = New DAQNaviDevice
											Case HardwareDeviceTypeEnum.BmcmUsbPio
												hardwareNow = New BmcmUsbPioDevice
											Case HardwareDeviceTypeEnum.KMTronic
												hardwareNow = New KMTronicDevice
											Case HardwareDeviceTypeEnum.AeqSendGpi
												hardwareNow = New SendAEQVirtualGPI
											Case HardwareDeviceTypeEnum.AeqReceiveGpo
												hardwareNow = New ReceiveAEQVirtualGPO
											Case HardwareDeviceTypeEnum.XKeys
												hardwareNow = New XKeysDevice
										End Select
										If hardwareNow Is Nothing = False Then
											hardwareNow.Availability = availabilityNow
											hardwareNow.DeviceReference = referenceNow
											hardwareNow.DeviceHandle = handleNow
											hardwareNow.SetAdditionalParametersXml(additionalParametersElement)
											hardwareNow.Description = descriptionNow
											hardwareNow.ServerInfo = mServerInfo
											' The device is added before its lines are parsed, so
											' a line error cannot remove it from the list.
											configuration.Devices.Add(hardwareNow)
											Dim hardwareLines = element.XPathSelectElements("./hardwareLines/hardwareLine")
											For Each hardwareLine In hardwareLines
												' XML data is trusted (client can adjust things but data is checked when read in)
												Dim newLine As New Line
												' A line whose lineType is missing or unparsable is
												' dropped; the other fields are optional.
												thisEl = hardwareLine.XPathSelectElement("./lineType")
												Dim typeNew As HardwareLineTypeEnum
												If thisEl Is Nothing = False Then
													If [Enum].TryParse(Val(thisEl.Value), typeNew) = True Then
														newLine.LineType = typeNew
														thisEl = hardwareLine.XPathSelectElement("./activeLow")
														If thisEl Is Nothing = False Then
															newLine.ActiveLow = (Val(thisEl.Value) <> 0)
														Else
															newLine.ActiveLow = False
														End If
														thisEl = hardwareLine.XPathSelectElement("./description")
														If thisEl Is Nothing = False Then
															newLine.Description = thisEl.Value
														End If
														thisEl = hardwareLine.XPathSelectElement("./colour")
														If thisEl Is Nothing = False Then
															newLine.Color = CInt(Val(thisEl.Value))
														End If
														thisEl = hardwareLine.XPathSelectElement("./lineIndex")
														If thisEl Is Nothing = False Then
															' Unlike the other fields, CInt throws on
															' non-numeric text, which aborts the whole load
															' through the outer Catch.
															newLine.LineIndex = CInt(thisEl.Value)
														End If
														' Duplicate lineIndex values keep only the last
														' entry. The input and output counts rise only when
														' a line is appended, not when one is replaced.
														Dim replaced As Boolean = False
														For index = 0 To hardwareNow.Lines.Count - 1
															If hardwareNow.Lines.Item(index).LineIndex = newLine.LineIndex Then
																hardwareNow.Lines.Item(index) = newLine
																replaced = True
																Exit For
															End If
														Next
														' add if not replaced
														If replaced = False Then
															hardwareNow.Lines.Add(newLine)
															Select Case newLine.LineType
																Case HardwareLineTypeEnum.None
																Case HardwareLineTypeEnum.Input
																	hardwareNow.InputLineCount += 1
																Case HardwareLineTypeEnum.Output
																	hardwareNow.OutputLineCount += 1
															End Select
														End If
													End If
												End If
											Next
											devicesChecked += 1
											' This Exit For leaves the device loop, capping the
											' file at 1000 created devices.
											If devicesChecked = 1000 Then Exit For
										End If
									End If
								End If
							End If
						End If
					End If
				End If
			Next
			' check for missing devices
			For Each device In configuration.Devices
				' Only these four types are checked against discovery, and matching is by type
				' alone. For example, a configured Joystick with no joystick discovered becomes
				' Missing. If one is discovered and the file said Missing, it drops to Disabled
				' rather than Enabled.
				Select Case device.Type
					Case HardwareDeviceTypeEnum.AdvantechDAQNavi
						If discovered.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							device.Availability = AvailabilityEnum.Missing
						Else
							If device.Availability = AvailabilityEnum.Missing Then
								device.Availability = AvailabilityEnum.Disabled
							End If
						End If
					Case HardwareDeviceTypeEnum.BmcmUsbPio
						If discovered.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							device.Availability = AvailabilityEnum.Missing
						Else
							If device.Availability = AvailabilityEnum.Missing Then
								device.Availability = AvailabilityEnum.Disabled
							End If
						End If
					Case HardwareDeviceTypeEnum.Joystick
						If discovered.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							device.Availability = AvailabilityEnum.Missing
						Else
							If device.Availability = AvailabilityEnum.Missing Then
								device.Availability = AvailabilityEnum.Disabled
							End If
						End If
					Case HardwareDeviceTypeEnum.XKeys
						If discovered.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							device.Availability = AvailabilityEnum.Missing
						Else
							If device.Availability = AvailabilityEnum.Missing Then
								device.Availability = AvailabilityEnum.Disabled
							End If
						End If
				End Select
			Next
			' if a device type is detected but not in config then add it
			For Each device In discovered.Devices
				Select Case device.Type
					Case HardwareDeviceTypeEnum.AdvantechDAQNavi
						If configuration.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							configuration.Devices.Add(device)
						End If
					Case HardwareDeviceTypeEnum.BmcmUsbPio
						If configuration.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							configuration.Devices.Add(device)
						End If
					Case HardwareDeviceTypeEnum.Joystick
						If configuration.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							configuration.Devices.Add(device)
						End If
					Case HardwareDeviceTypeEnum.KMTronic
						If configuration.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							configuration.Devices.Add(device)
						End If
					Case HardwareDeviceTypeEnum.RS232
						If configuration.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							configuration.Devices.Add(device)
						End If
					Case HardwareDeviceTypeEnum.XKeys
						If configuration.Devices.Where(Function(x) x.Type = device.Type).FirstOrDefault Is Nothing = True Then
							configuration.Devices.Add(device)
						End If
				End Select
			Next
			' mConfig is replaced only after both reconciliation passes, and the patch bay is
			' loaded against the final device list.
			mConfig = configuration
			mPatchBay.LoadFromXElement(xmlDoc.XPathSelectElement("galdeLio.HardwareService5/patchBay"), mConfig.Devices)
			success = True
		Catch ex As Exception
			' Any exception from parsing or from the patch bay makes the method return False.
			___BRDebug.Append("Error reading configuration: " & ex.Message, DebugMode.Normal, DebugIndent.None)
			success = False
		End Try
		___BRDebug.ExitMethod()
		Return success
	End Function
	Private Function ToClientConfiguration() As HardwareConfiguration
		___BRDebug.EnterMethod()
		Dim configuration As HardwareConfiguration = mConfig
		___BRDebug.ExitMethod()
		Return configuration
	End Function
	Private Sub UpdateThread()
		___BRDebug.EnterMethod(DebugMode.Maximum)
		Dim eventsNow As List(Of HardwareEvent) = Nothing
		Dim timeChecked As Boolean
		' One dictionary is reused and cleared on each pass that produced events.
		Dim eventCountList As New Dictionary(Of String, Double)
		While mbActive
			Try
				' The mutex covers both the hardware pass and the client update; the Finally
				' releases it even if either throws.
				mMutex.WaitOne() ' get access to hardware exclusively (to prevent client changing our data while looping through devices)
				Try
					If mbActive Then
						eventsNow = UpdateHardware()
					End If
					If mbActive Then
						UpdateClients(eventsNow)
					End If
				Finally
					mMutex.ReleaseMutex()
				End Try
				' Only input transitions are counted. For example, two Clear-to-Set input events
				' plus one output event give setCount 2, clearCount 0 and totalCount 2.
				If eventsNow.Count <> 0 Then
					Dim setCount As Double = 0
					Dim clearCount As Double = 0
					eventCountList.Clear()
					For Each ev In eventsNow
						If ev.LineType = HardwareLineTypeEnum.Input Then
							If ev.NewState = HardwareLineStateEnum.Set AndAlso ev.PreviousState = HardwareLineStateEnum.Clear Then
								setCount += 1
							ElseIf ev.NewState = HardwareLineStateEnum.Clear AndAlso ev.PreviousState = HardwareLineStateEnum.Set Then
								clearCount += 1
							End If
						End If
					Next
					eventCountList.Add("setCount", setCount)
					eventCountList.Add("clearCount", clearCount)
					eventCountList.Add("totalCount", setCount + clearCount)
					Me.MetricsWatcher.TrackEvent("InputLinesChanged", Nothing, eventCountList)
				End If
				' The pause between passes is the configured latency, in milliseconds.
				If mbActive Then Thread.Sleep(mLatency)
				' The timeChecked latch makes CheckClientsAlive run at most once during any second
				' divisible by ten, even though a 50 ms latency gives many passes in that second.
				If Now.Second Mod 10 = 0 Then
					If timeChecked = False Then
						CheckClientsAlive()
						timeChecked = True
					End If
				Else
					timeChecked = False
				End If
			Catch ex As Exception
				___BRDebug.Append("Error in UpdateThread: " & ex.Message, DebugMode.Normal, DebugIndent.None)
				' Sleeping after an error keeps a persistent failure from spinning the loop.
				If mbActive Then Thread.Sleep(mLatency)
			End Try
		End While
		If eventsNow Is Nothing = False Then eventsNow.Clear()
		' Signals whoever is waiting for the thread to finish stopping.
		mStoppedEvent.Set()
		___BRDebug.ExitMethod(DebugMode.Maximum)
	End Sub
	Private Function UpdateHardware() As List(Of HardwareEvent)
		Dim eventsNow As New List(Of HardwareEvent)
		Try
			Dim flashing As Boolean
			Dim currentTime As Date = Now
			Dim number As Integer = currentTime.Millisecond
			' This gives two flash phases per second: on for milliseconds 0–249 and 500–750, off
			' otherwise. For example, 600 gives True and 300 gives False.
			If number < 250 OrElse (number >= 500 AndAlso number <= 750) Then
				flashing = True
			Else
				flashing = False
			End If
			' read input lines first then write output lines
			For Each device In mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled AndAlso d.Type <> 0)
				If mbActive = False Then Exit For
				device.FlashingNowOn = flashing
				' Pulses from the previous pass are turned off before new inputs are read.
				device.TurnOffPulses()
				Select Case device.Type
					Case HardwareDeviceTypeEnum.RS232
						device.ReadInputs()
					Case HardwareDeviceTypeEnum.Joystick
						device.ReadInputs()
					Case HardwareDeviceTypeEnum.AdvantechDAQNavi
						' When DAQ is off, Continue For also skips GetEvents, so those devices
						' contribute no events.
						If mDaqEnabled = False Then Continue For
						device.ReadInputs()
					Case HardwareDeviceTypeEnum.BmcmUsbPio
						device.ReadInputs()
					Case HardwareDeviceTypeEnum.KMTronic
						device.ReadInputs()
					Case HardwareDeviceTypeEnum.XKeys
						device.ReadInputs()
				End Select
				eventsNow.AddRange(device.GetEvents)
			Next
			If eventsNow.Count > 0 Then
				' The patch bay sees only the events gathered from this input pass.
				DoPatchBay(eventsNow)
			End If
			' After a complete input pass the list is emptied, so the caller gets events collected
			' during the output pass.
			eventsNow.Clear()
			For Each device In mConfig.Devices.Where(Function(d) d IsNot Nothing AndAlso d.Availability = AvailabilityEnum.Enabled AndAlso d.Type <> 0)
				If mbActive = False Then Exit For
				device.WriteOutputs()
				eventsNow.AddRange(device.GetEvents)
				' Line states are reset after their events are taken, so the next pass reports
				' only new changes.
				device.ResetInputLineStates()
				device.ResetOutputLineStates()
			Next
		Catch ex As Exception
			' The error is logged only at Maximum detail, and whatever events were gathered before
			' the failure are returned.
			___BRDebug.Append("Error updating hardware: " & ex.Message, DebugMode.Maximum, DebugIndent.None)
		End Try
		Return eventsNow
	End Function
End Class
