' Holds the patch bay's links and converts them to and from XML. LoadFromXElement rebuilds Links
' from link elements, and ToXElement writes Links back out under the same element names. The load
' checks each link's device and line references against the supplied devices, but only to choose
' its log message. Loading clears Links first, so a load replaces the existing links and never
' merges with them.
Imports System.Runtime.Serialization
Imports System.Xml.Linq
Imports GaldeLio.Common5

<DataContract()>
Public Class PatchBay

    ''' <summary>
    ''' Filled by LoadFromXElement and read by ToXElement; every parsed link is kept, including
    ''' links that failed validation.
    ''' </summary>
    <DataMember()>
    Public Property Links As New List(Of PatchBayLink)

    ''' <summary>
    ''' Returns True only after every link node has been walked; a Nothing element leaves Links
    ''' empty and returns False, and any exception is logged, returns False and keeps the links
    ''' added before it.
    ''' </summary>
    Public Function LoadFromXElement(ByVal element As XElement, devices As List(Of DeviceBase)) As Boolean
        EnterMethod()
        Dim success As Boolean = False
        Try

            ' Cleared before the null check, so even a call that returns False empties the
            ' existing links.
            Me.Links.Clear()
            If element Is Nothing Then Exit Function
            Dim newLinks As New List(Of PatchBayLink)
            ' Descendants matches at any depth, so link elements are found under a links element
            ' nested anywhere inside element.
            Dim linksNodes = element.Descendants(XName.Get("links")).Descendants(XName.Get("link"))
            If linksNodes IsNot Nothing Then

                For Each node In linksNodes
                    Dim link As New PatchBayLink

                    Dim theDevice1 As DeviceBase = Nothing
                    Dim theDevice2 As DeviceBase = Nothing
                    Dim theLine1 As Line = Nothing
                    Dim theLine2 As Line = Nothing

                    Dim directionNode = node.Descendants(XName.Get("direction")).ElementAtOrDefault(0)
                    Dim newDirection As PatchBayLink.DirectionEnum
                    ' ToXElement writes Direction as its integer value; Val reads that number
                    ' back, and when parsing fails the link keeps its default Direction.
                    If directionNode IsNot Nothing AndAlso [Enum].TryParse(Val(directionNode.Value), newDirection) Then
                        link.Direction = newDirection
                    End If

                    ' A missing element leaves the reference as the new link set it, while text
                    ' with no leading number gives 0 through Val.
                    directionNode = node.Descendants(XName.Get("device1")).ElementAtOrDefault(0)
                    If directionNode IsNot Nothing Then
                        link.Device1Reference = Val(directionNode.Value)
                    End If
                    directionNode = node.Descendants(XName.Get("line1")).ElementAtOrDefault(0)
                    If directionNode IsNot Nothing Then
                        link.Line1Reference = Val(directionNode.Value)
                    End If
                    directionNode = node.Descendants(XName.Get("device2")).ElementAtOrDefault(0)
                    If directionNode IsNot Nothing Then
                        link.Device2Reference = Val(directionNode.Value)
                    End If
                    directionNode = node.Descendants(XName.Get("line2")).ElementAtOrDefault(0)
                    If directionNode IsNot Nothing Then
                        link.Line2Reference = Val(directionNode.Value)
                    End If

                    ' Missing activation settings fall back to Always for the type and -1 for the
                    ' device and the line.
                    link.ActivationType = XmlFn.ReadSettingFromXml(node, "activationType", PatchBayLink.ActivationTypeEnum.Always)
                    link.ActivationDeviceIndex = XmlFn.ReadSettingFromXml(node, "activationDevice", -1)
                    link.ActivationLineNumber = XmlFn.ReadSettingFromXml(node, "activationLine", -1)

                    ' The first device whose DeviceReference matches wins, and Nothing entries are
                    ' skipped; with no match the line lookup below is skipped and the line stays
                    ' Nothing.
                    theDevice1 = devices.Where(Function(dev) dev IsNot Nothing AndAlso dev.DeviceReference = link.Device1Reference).FirstOrDefault
                    theDevice2 = devices.Where(Function(dev) dev IsNot Nothing AndAlso dev.DeviceReference = link.Device2Reference).FirstOrDefault

                    If theDevice1 IsNot Nothing Then theLine1 = theDevice1.Lines.Where(Function(l) l.LineIndex = link.Line1Reference).FirstOrDefault
                    If theDevice2 IsNot Nothing Then theLine2 = theDevice2.Lines.Where(Function(l) l.LineIndex = link.Line2Reference).FirstOrDefault

                    ' Validation only picks the log message; the link is added to Links either
                    ' way, so ToXElement writes it back.
                    If link.IsValid(theDevice1, theLine1, theDevice2, theLine2) Then
                        Dim message = $"Added Patch Bay link {theDevice1.Description} {theLine1.Description} " &
                             $" to {theDevice2.Description} {theLine2.Description} ({link.Direction.ToString})"
                        Append(message)
                    Else
                        Dim message = $"Failed to add Patch Bay link {link.Device1Reference} to {link.Device2Reference}"
                        Append(message)
                    End If
                    Me.Links.Add(link)
                Next node
            End If
            success = True
        Catch ex As Exception
            AppendException(___BRDebug.DebugMode, ex)
        Finally
            ExitMethod()
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Direction goes through CInt so that LoadFromXElement can read it back as a number with Val.
    ''' </summary>
    Public Function ToXElement() As XElement
        Dim node As New XElement(XName.Get("patchBay"))
        With node
            .Add(New XElement(XName.Get("links"),
                              Me.Links.Select(Function(c) New XElement(XName.Get("link"),
                                   New XElement(XName.Get("device1"), c.Device1Reference),
                                   New XElement(XName.Get("line1"), c.Line1Reference),
                                   New XElement(XName.Get("device2"), c.Device2Reference),
                                   New XElement(XName.Get("line2"), c.Line2Reference),
                                   New XElement(XName.Get("direction"), CInt(c.Direction)),
                                   New XElement(XName.Get("activationType"), c.ActivationType),
                                   New XElement(XName.Get("activationDevice"), c.ActivationDeviceIndex),
                                   New XElement(XName.Get("activationLine"), c.ActivationLineNumber)))))
        End With
        Return node
    End Function

End Class
