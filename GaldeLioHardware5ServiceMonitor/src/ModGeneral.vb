Imports System.Data.SqlClient
Imports System.Text
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports System.Threading

Module ModGeneral
#Region "License keys"
    ''' <summary>
    ''' Obsolete with True turns any use into a compile error. With False it only warns.
    ''' </summary>
    <Obsolete("Use XCEED_KEY43", True)>
    Friend Const XCEED_KEY As String = "<XCEED_LICENSE_KEY_36>"
    <Obsolete("Use XCEED_KEY43", True)>
    Friend Const XCEED_KEY37 As String = "<XCEED_LICENSE_KEY_37>"
    <Obsolete("Use XCEED_KEY43", False)>
    Friend Const XCEED_KEY38 As String = "<XCEED_LICENSE_KEY_38>"
    <Obsolete("Use XCEED_KEY43", True)>
    Friend Const XCEED_KEY40 As String = "<XCEED_LICENSE_KEY_40>"
    <Obsolete("Use XCEED_KEY46", False)>
    Friend Const XCEED_KEY43 As String = "<XCEED_LICENSE_KEY_43>"
    <Obsolete("Faulty, use XCEED_KEY46 or rollback to XCEED_KEY43", False)>
    Friend Const XCEED_KEY44 As String = "<XCEED_LICENSE_KEY_44>"
    <Obsolete("Use XCEED_KEY46", False)>
    Friend Const XCEED_KEY45 As String = "<XCEED_LICENSE_KEY_45>"
    Friend Const XCEED_KEY46 As String = "<XCEED_LICENSE_KEY_46>"
#End Region

#Region "WindowMessage"
    Public Const WM_HSCROLL As Integer = 276 ' Horizontal scroll 
#End Region
#Region "Change size to a ScaleBar Control"
    Public Const WM_USER As Integer = &H400&
    ''' <summary>
    ''' Used with WM_HSCROLL, wParam SB_LEFT scrolls to the far left.
    ''' </summary>
    Public Const SB_LEFT As Integer = 6
#End Region

#Region "Paths and registry keys"
    Public Const PATH_LEGACY_PRINOVIK_SHARED As String = "P Squared Shared"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_EMAIL As String = "P Squared Shared\Email Stub"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_AUDIOCOPIER As String = "P Squared Shared\Audio Copier"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_SUPPORTCREATOR As String = "P Squared Shared\Support File\Creator"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_TWITTER As String = "P Squared Shared\Tweeter"
    Public Const PATH_LEGACY_PRINOVIK_SHARED_FACEBOOK As String = "P Squared Shared\Facebook Poster"
    Public Const FILENAME_LEGACY_PRINOVIK_FACEBOOKPOSTER_EXE As String = "PrinoVikPoster.exe"
    Public Const PATH_GALDELIO_SHARED As String = "GaldeLio Shared"
    Public Const PATH_GALDELIO_SHARED_EMAIL As String = "GaldeLio Shared\Email Stub"
    Public Const PATH_GALDELIO_SHARED_AUDIOCOPIER As String = "GaldeLio Shared\Audio Copier"
    Public Const PATH_GALDELIO_SHARED_SUPPORTCREATOR As String = "GaldeLio Shared\Support File\Creator"
    Public Const PATH_GALDELIO_SHARED_TWITTER As String = "GaldeLio Shared\Tweeter"
    Public Const PATH_GALDELIO_SHARED_FACEBOOK As String = "GaldeLio Shared\Facebook Poster"
    Public Const FILENAME_GALDELIO_FACEBOOKPOSTER_EXE As String = "GaldeLioPoster.exe"
    Public Const APP_REG_BASE_KEY As String = "SOFTWARE\GaldeLio"
    Public Const APP_REG_SMOOTHSTREAM5_KEY As String = "SOFTWARE\GaldeLio\SmoothStream5"
    Public Const APP_REG_SMOOTHSTREAM6_KEY As String = "SOFTWARE\GaldeLio\SmoothStream6"
    Public Const APP_REG_LEGACY_BASE_KEY As String = "SOFTWARE\PrinoVik"
    ''' <summary>
    ''' Same key as APP_REG_LEGACY_BASE_KEY. The other PS_* keys sit under it.
    ''' </summary>
    Public Const APP_REG_PS_KEY As String = "SOFTWARE\PrinoVik"
    Public Const APP_REG_PS_SUPPORT_KEY As String = "SOFTWARE\PrinoVik\Support"
    Public Const APP_REG_PS_UTILS_KEY As String = "SOFTWARE\PrinoVik\Utils"
    Public Const APP_REG_PS_DIRECTORY_KEY As String = "SOFTWARE\PrinoVik\Directory"
    Public Const APP_REG_PS_LICENSE_BASEKEY As String = "SOFTWARE\PrinoVik\Licenses"
    Public Const APP_REG_PS_SUPPORTBLOCK As String = "SupportBlockKey"
    Public Const APP_REG_PS_SUPPORTBLOCK_VALUE As Integer = 2369413
#End Region

#Region "Classes"
    ''' <summary>
    ''' These values are indexes passed one at a time to GetWindowLong, not bits to combine.
    ''' </summary>
    <Flags> Public Enum GetWindowLongFlagsEnum
        GWL_STYLE = -16
        GWL_EXSTYLE = -20
        GWL_WNDPROC = -4
        GWL_HINSTANCE = (-6)
        GWL_HWNDPARENT = (-8)
        GWL_ID = (-12)
        GWL_USERDATA = (-21)
    End Enum

    Public Class NativeConstants
#Region "windowStyleContants for ListView"
        Public Const TVM_SETEXTENDEDSTYLE As Integer = &H112C
        Public Const TVM_GETEXTENDEDSTYLE As Integer = &H112D

        Public Const TVS_EX_DOUBLEBUFFER As Integer = 4

#End Region
#Region "Windows Width"
        Public Const WS_MAXIMIZEBOX As Integer = &H10000
        Public Const WS_MINIMIZEBOX As Integer = &H20000
#End Region
#Region "Widnows Error"
        ''' <summary>
        ''' HRESULT form (0x8007xxxx) of Win32 errors 112 and 39, as read from Exception.HResult
        ''' after an IO failure.
        ''' </summary>
        Public Const ERROR_DISK_FULL As Integer = -2147024784
        Public Const ERROR_HANDLE_DISK_FULL As Integer = -2147024857
#End Region
    End Class

    '''<summary>
    ''' Native Win32 calls that needed defining
    ''' </summary>
    Public Class NativeMethods
        '''<summary>
        ''' Native Windows method for getting window styles
        ''' </summary>    
        Declare Function GetWindowLong Lib "user32" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As GetWindowLongFlagsEnum) As Integer
        '''<summary>
        ''' Native Windows method for sending a window message
        ''' </summary>
        Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Class

#End Region
#Region "general Stuff"
    Public Function Pluralise(ByVal word As String, ByVal count As Integer) As String
        ' Only "s" is appended. Counts of 0 and negative counts give the plural.
        If count = 1 Then Return word Else Return word & "s"
    End Function

    Public Function StringLeft(ByVal this As String, ByVal count As Integer) As String
        ' A negative count throws from Substring.
        If this.Length <= count Then Return this
        Return this.Substring(0, count)
    End Function

    Public Function StringMiddle(ByVal this As String, ByVal startFrom As Integer) As String
        ' startFrom is 0-based, unlike Mid. Example: StringMiddle("abcdef", 2, 3) gives "cde".
        If startFrom >= this.Length Then Return ""
        Return this.Substring(startFrom)
    End Function

    Public Function StringMiddle(ByVal this As String, ByVal startFrom As Integer, ByVal length As Integer) As String
        If startFrom >= this.Length Then Return ""
        Return StringLeft(this.Substring(startFrom), length)
    End Function

    Public Function StringWillConvertToASCII(ByVal sourceString As String) As Boolean

        ' The ASCII encoder turns each non-ASCII character into "?", so the round trip differs.
        ' Example: "café" becomes "caf?" and the result is False. A Nothing string throws.
        Dim convert As String = System.Text.Encoding.UTF8.GetString(System.Text.Encoding.ASCII.GetBytes(sourceString))
        Return (String.Compare(sourceString, convert) = 0)

    End Function

#End Region

    Public Function AddStringSection2(ByRef sourceStringBuilder As System.Text.StringBuilder, ByVal sectionName As String, ByVal value As String, Optional ByVal separator As String = "=", Optional ByVal replaceTypographs As Boolean = False, Optional ByVal sectionSeparator As String = " ") As Boolean
        ' The builder is created when Nothing is passed, and True is always returned. This
        ' overload writes value verbatim between quotes and does not apply replaceTypographs.
        If sourceStringBuilder Is Nothing Then sourceStringBuilder = New System.Text.StringBuilder

        With sourceStringBuilder
            If .Length > 0 Then .Append(sectionSeparator)
            .Append(sectionName)
            .Append(separator)
            .Append(ControlChars.Quote)
            .Append(value)
            .Append(ControlChars.Quote)
        End With
        Return True
    End Function

    Public Function AddStringSection2(ByVal sourceString As String, ByVal sectionName As String, ByVal value As String, Optional ByVal separator As String = "=", Optional ByVal replaceTypographs As Boolean = False, Optional ByVal sectionSeparator As String = " ") As String
        If sourceString Is Nothing Then sourceString = ""
        If value Is Nothing Then value = ""

        ' Encoding here turns embedded quotes into "{22}", so GetStringSection2 still finds the
        ' closing quote. Example: adding Port and 5000 to "" gives `Port="5000"`, and then adding
        ' Host and x gives `Port="5000" Host="x"`.
        If replaceTypographs Then value = ReplaceTypographics2(value)

        Dim SB As New System.Text.StringBuilder(sourceString)

        If AddStringSection2(SB, sectionName, value, separator, replaceTypographs, sectionSeparator) Then
            Return SB.ToString
        Else
            Return ""
        End If
    End Function

    Public Function GetStringSection2(ByVal source As String, ByVal sectionName As String, Optional ByVal valueSeparator As String = "=", Optional ByVal replaceTypographs As Boolean = False, Optional ByVal sectionSeparator As String = " ", Optional ByVal UseAutoSepHandling As Boolean = True) As String
        Dim startPos As Integer = 0
        Dim section As String = ""

        '20090320: improved handling of sectionseparator
        If (UseAutoSepHandling And sectionSeparator > "" And Left(sectionSeparator, 2) <> "</") Then
            'Fix for startaddress values which used to add a sectionseparotor to beginning of every setting, after reading we had two. Now check for it being there before adding it.
            If Left(source, Len(sectionSeparator)).ToLower <> sectionSeparator.ToLower Then
                ' The leading separator keeps a name from matching the tail of a longer one. With
                ' " " added, searching for " Port=" in ` SourcePort="2" Port="1"` finds only the
                ' second setting. Separators starting with "</" are left alone.
                source = sectionSeparator & source
            End If

            'And again on the sectionName
            If Left(sectionName, Len(sectionSeparator)).ToLower <> sectionSeparator.ToLower Then
                sectionName = sectionSeparator & sectionName
            End If
        End If

        ' This is a 1-based, case-insensitive search, so "PORT=" and "port=" both match. When the
        ' name is absent, startPos stays 0 and the result is "".
        startPos = InStr(1, source, sectionName & valueSeparator, CompareMethod.Text)

        If startPos > 0 Then
            ' ParseLine skips the separator's leading spaces, then returns the 1-based position of
            ' valueSeparator through startPos. The section text it returns here is overwritten
            ' below.
            section = ParseLine(source, startPos, valueSeparator, startPos, True)

            If startPos > 0 Then
                'Trim first
                If Mid(source, startPos + 1, 1) = ControlChars.Quote Then
                    ' A quoted value is read from just after the opening quote up to the next
                    ' quote, untrimmed, so inner spaces survive. `X=""` gives "". With no closing
                    ' quote, the value runs to the end of the source.
                    section = ParseLine(source, startPos + 2, ControlChars.Quote, startPos, False, False)
                Else
                    ' An unquoted value ends at the next sectionSeparator and is trimmed.
                    ' `Path=C:\My Files` gives "C:\My", so values containing the separator must be
                    ' written quoted.
                    section = ParseLine(source, startPos + 1, sectionSeparator, startPos, True)
                End If
            End If
        End If
        If replaceTypographs Then Return RestoreTypographics2(section) Else Return section
    End Function

    ''' <summary>
    ''' Helper function to parse one param out of a textLine
    ''' </summary>
    ''' <param name="textLine">CRLF delimited lines as variable length records</param>
    ''' <param name="startPos">Starting position to parse from in lines</param>
    ''' <param name="endText">The text/char to expect at the end of the value to return, delimiter of param</param>
    ''' <param name="returnFinishPosition">[Byref] Returns the position of endText, the offset for the next call to use</param>
    ''' <param name="trimResult">Return the parsed parameter with leading and trailing spaces removed</param>
    ''' <param name="bRemoveLeadingSpaces">Should we ignore spaces until we find non-zero length chars, then search for the endText</param>
    ''' <remarks><para>
    ''' Start parsing at STARTPOS, find the first occurrence of ENDTEXT ( after STARTPOS ). Set ReturnFinishPosition as offset to pass to next parse.
    ''' Substring ( Substring ( TextLine, beginning of non space ), Up to the position found ) and return.
    ''' </para><para>
    ''' V2.0.0.3: 21Jul09: Added optional trimResult (default = true), and Service Manager timestamp handling
    ''' V2.0.0.4: 14Oct09: Removed character counting
    ''' </para></remarks>
    Public Function ParseLine(ByVal textLine As String, ByVal startPos As Integer, ByVal endText As String, ByRef returnFinishPosition As Integer, Optional ByVal trimResult As Boolean = True, Optional ByVal bRemoveLeadingSpaces As Boolean = True) As String
        Dim startParse As Integer
        Dim parseString As String

        If String.IsNullOrWhiteSpace(textLine) Then Return ""

        If startPos <= 0 Then startPos = 1

        If bRemoveLeadingSpaces Then
            startParse = 0
            Dim j As Integer = startPos
            Do While (Not (j > textLine.Length Or startParse <> 0))
                ' j is 1-based, so j - 1 turns it into a Substring index. The scan stops at the
                ' first non-whitespace character at or after startPos.
                If textLine.Substring(j - 1, 1).Trim.Length > 0 Then startParse = j
                j += 1
            Loop
        Else
            startParse = startPos
        End If


        ' The text from startPos onward is all whitespace, so there is nothing to parse.
        If startParse = 0 Then Return ""

        ' InStr is 1-based and returns 0 when endText is missing. In that case the value runs to
        ' the end of textLine. The early returns above leave returnFinishPosition at the caller's
        ' value.
        returnFinishPosition = InStr(startParse, textLine, endText, CompareMethod.Binary)

        If returnFinishPosition > 0 Then
            parseString = Mid$(textLine, startParse, returnFinishPosition - startParse)
        Else
            parseString = Mid$(textLine, startParse)
        End If

        If trimResult Then
            Return parseString.Trim
        Else
            Return parseString
        End If

    End Function

    ''' <summary>
    ''' Translate control characters to Text strings  replace typographic characters with text equivalents
    ''' </summary>
    ''' <param name="strSource"></param>
    ''' <remarks>
    ''' V1.2.0.4: 19Nov09: Added {00} for legacy scheduler issue.
    ''' 20200616 Added bracket translate to $7B and $7D to protect double translate issue
    ''' V1.2.0.7:4 20201110 Fix double bracket issue in newer versions.
    ''' </remarks>
    Public Function ReplaceTypographics2(ByVal strSource As String) As String
        If strSource Is Nothing Then Return ""

        ' Braces are parked in ChrW(1)/ChrW(4) before anything else. Otherwise the braces added by
        ' codes such as "{2C}" would be encoded again. Example: "{a,b}" gives "{7B}a{2C}b{7D}".
        ' The order must mirror RestoreTypographics2.
        Return strSource.Replace("}", ChrW(1)).Replace("{", ChrW(4)).Replace(ChrW(1), "{7D}") _
            .Replace(ChrW(4), "{7B}").Replace(",", "{2C}").Replace(vbCr, "{0D}").Replace(vbLf, "{0A}") _
            .Replace(ControlChars.Quote, "{22}").Replace(vbTab, "{09}").Replace("|", "{7C}").Replace("&", "{26}") _
            .Replace(vbNullChar, "{00}")

    End Function

    ''' <summary>
    ''' Translate text strings to Control Characters
    ''' </summary>
    ''' <remarks>V1.2.4: 19Nov09: Added {00} for legacy scheduler issue</remarks>
    Public Function RestoreTypographics2(ByVal strSource As String) As String
        If strSource Is Nothing Then Return ""

        ' Escape codes are decoded before the braces, and the braces go through ChrW(1)/ChrW(4)
        ' last. Text that held a literal "{22}" was stored as "{7B}22{7D}", so it comes back as
        ' "{22}" and not as a quote.
        Return strSource.Replace("{0D}", vbCr).Replace("{0A}", vbLf).Replace("{22}", ControlChars.Quote) _
            .Replace("{09}", vbTab).Replace("{7C}", "|").Replace("{26}", "&").Replace("{0}", vbNullChar) _
            .Replace("{00}", vbNullChar).Replace("{2C}", ",") _
            .Replace("{7D}", ChrW(1)).Replace("{7B}", ChrW(4)).Replace(ChrW(1), "}").Replace(ChrW(4), "{")

    End Function

    ''' <summary>
    ''' Makes a string "Acceptable" for SQL insert
    ''' </summary>
    ''' <param name="inString">String for inclusion in SQL statement which may contain illegal characters that need to be escaped</param>
    ''' <param name="isSqlServer">Set to true if the string will be used in SQL Server, false for MS Access etc</param>
    ''' <param name="IsLIKEquery">Wildcards should be escaped if escaping a Value in a LIKE query</param>
    Public Function EscapeSqlText(ByVal inString As String, ByVal isSqlServer As Boolean, Optional ByVal IsLIKEquery As Boolean = False) As String

        'Remove ' characters by doubling them
        inString = inString.Replace("'", "''")

        'Remove [] characters by moving them out of the way to avoid microsoft special meaning
        inString = inString.Replace("[", ChrW(1)).Replace("]", ChrW(2))

        ' % and _ are wrapped in brackets only for LIKE values: on SQL Server both, on other
        ' engines only %. An opening bracket in a LIKE value becomes [[]. Example: "50%_O'Neil" as
        ' a SQL Server LIKE value gives "50[%][_]O''Neil". A Nothing input throws.
        If isSqlServer Then
            If IsLIKEquery Then
                'SQLServer thinks [%] is a literal percent.
                inString = inString.Replace("%", "[%]")
                inString = inString.Replace("_", "[_]")
            End If
        ElseIf IsLIKEquery Then
            inString = inString.Replace("%", "[%]")
        End If

        'Put sqared brackets back in
        inString = inString.Replace(ChrW(1), If(IsLIKEquery, "[[]", "[")).Replace(ChrW(2), "]")

        Return inString
    End Function

#Region "Validate Numbers"
    Public Function LimitKeys(ByVal keyAscii As Integer, ByVal LimitTo As CheckStringTypeEnum) As Integer
        Select Case keyAscii
            ' Returning 0 discards the keypress. These keys pass whatever LimitTo is. 127 is the
            ' delete character; Keys.Delete is 46, the code of a full stop.
            Case Keys.Escape, 127, Keys.Tab, Keys.Return, Keys.Back
                'permitted anyway so far
                Return keyAscii
            Case Else
                If CheckString(Chr(keyAscii), LimitTo) Then
                    Return keyAscii
                End If
        End Select

        'Not Permitted
        Return 0
    End Function

    Public Function CheckString(ByVal check As String, ByVal OP As CheckStringTypeEnum) As Boolean
        Dim maxChar, i, charVal As Integer

        Select Case OP
            Case CheckStringTypeEnum.Numbers
                maxChar = Len(check)

                For i = 1 To maxChar
                    charVal = Asc(Mid$(check, i, 1))

                    If charVal < 48 Or charVal > 57 Then
                        'Not a numeric value
                        Return False
                    End If
                Next
            Case CheckStringTypeEnum.AlphaNumeric 'numbers and letters

                maxChar = Len(check)

                For i = 1 To maxChar
                    charVal = Asc(Mid$(check, i, 1))

                    ' Only ASCII digits, A–Z and a–z pass this test. An empty string passes every
                    ' check, and so does an OP not listed here.
                    If charVal <= 47 Or charVal >= 58 And charVal <= 64 Or charVal >= 91 And charVal <= 96 Or charVal >= 123 Then
                        'Not a alphaNumeric value
                        Return False
                    End If
                Next
            Case CheckStringTypeEnum.UCaseAlphabet
                maxChar = Len(check)

                For i = 1 To maxChar
                    charVal = Asc(Mid$(check, i, 1))

                    ' Lower-case letters a–z pass as well as A–Z. Digits fail.
                    If charVal <= 64 Or charVal >= 91 And charVal <= 96 Or charVal >= 123 Then
                        'Not an alphabetical value
                        Return False
                    End If
                Next
            Case CheckStringTypeEnum.AlphabetAndSpace
                maxChar = Len(check)

                For i = 1 To maxChar
                    charVal = Asc(Mid$(check, i, 1))

                    ' Only letters and space pass this test.
                    If charVal <= 57 And charVal <> 32 Or charVal >= 58 And charVal <= 64 Or charVal >= 91 And charVal <= 96 Or charVal >= 123 Then
                        'Not a alphaNumeric, upper  or lower case alphabetical value and Not a SPACE!
                        Return False
                    End If
                Next

            Case CheckStringTypeEnum.NumbersAndSpace
                maxChar = Len(check)

                For i = 1 To maxChar
                    charVal = Asc(Mid$(check, i, 1))

                    If (charVal < 48 Or charVal > 57) And charVal <> 32 Then
                        'Not a numeric value OR SPACE!
                        Return False
                    End If
                Next
        End Select

        Return True
    End Function
#End Region

#Region "SanitiseString"
    Public Function SanitiseString(ByVal s As String) As String
        ' \p{C} removes control, format, private-use, unassigned and surrogate characters. That
        ' includes CR, LF and tab, and both halves of an emoji's surrogate pair. A Nothing input
        ' throws.
        Return System.Text.RegularExpressions.Regex.Replace(s, "\p{C}+", String.Empty)
    End Function

#End Region
    ''' <summary>
    ''' Counts words in a string
    ''' </summary>
    ''' <param name="str">The string</param>
    ''' <returns>Word count</returns>
    Public Function GetWordCount(ByVal str As String) As Integer

        'Return 0 for a null or white space string
        If String.IsNullOrWhiteSpace(str) Then Return 0

        'Replace all line break variants with spaces
        str = str.Replace(vbCrLf, vbCr)
        str = str.Replace(vbCr, vbLf)
        ' Tabs are not turned into spaces, so "a<tab>b" counts as one word. Runs of spaces leave
        ' empty entries, which are filtered out below.
        str = str.Replace(vbLf, " ")

        'Split on spaces and compute number of non-empty values returned
        Dim aStr() As String
        aStr = str.Split(" ")
        Return aStr.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).Count
    End Function

    ''' <summary>
    ''' Searches for a commandline argument using the format name=value. The search is not case sensitive
    ''' </summary>
    ''' <param name="args"></param>
    ''' <param name="argumentPrefix">name to search</param>
    ''' <returns>Value to the right of the equals, or empty string if not found</returns>
    Public Function GetArgStringSection(ByVal args() As String, ByVal argumentPrefix As String) As String
        If args Is Nothing OrElse args.Length = 0 Then Return ""

        ' Matches "name=" at the start of an argument, ignoring case. The value is then read as an
        ' unquoted setting, so it ends at the first space unless quoted. Example: "port=5000"
        ' gives "5000".
        Dim section As String = args.FirstOrDefault(Function(s) s.StartsWith(argumentPrefix & "=", StringComparison.InvariantCultureIgnoreCase))
        If String.IsNullOrWhiteSpace(section) Then Return ""

        Return GetStringSection2(section, argumentPrefix)
    End Function

    ''' <summary>
    ''' Computes the MD5 checksum in a string in hex format
    ''' </summary>
    ''' <param name="text"></param>
    ''' <returns></returns>
    Friend Function GetMD5CheckSum(ByVal text As String) As String
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Dim inputBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(text)
            Dim hash As Byte() = md5.ComputeHash(inputBytes)
            ' Produces 32 upper-case hex digits from the UTF-8 bytes. A Nothing text throws.
            Return String.Concat(hash.Select(Function(x) x.ToString("X2")))
        End Using
    End Function

    ''' <summary>
    ''' Calculates a GUID from the given string.
    ''' </summary>
    ''' <param name="text">The text.</param>
    ''' <returns>A Guid. Returns an empty Guid on error.</returns>
    Friend Function GetGuidForString(ByVal text As String) As Guid
        ' Nothing, empty and whitespace-only text all map to Guid.Empty.
        If String.IsNullOrWhiteSpace(text) Then Return Guid.Empty
        Try
            Using m As Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
                ' Encoding.Default is the machine's ANSI code page, so non-ASCII text can give a
                ' different Guid on another machine and differs from GetMD5CheckSum. The Guid
                ' constructor reads its first three fields little-endian, so its text form is not
                ' the hash's hex in order.
                Dim h() As Byte = m.ComputeHash(System.Text.Encoding.Default.GetBytes(text))
                Return New Guid(h)
            End Using
        Catch ex As Exception
            Return Guid.Empty
        End Try
    End Function

    ''' <summary>
    ''' Opens a sql connection with a timeout
    ''' </summary>
    ''' <param name="conn">connection to open</param>
    ''' <param name="TimeOutMs">OperationTimedOut = time</param>
    ''' <param name="strOutMessage">Exception message is returned in this string</param>
    ''' <returns>True if connected in time, False if not</returns>
    Friend Function QuickOpen(conn As SqlConnection, ByRef TimeOutMs As Integer, ByRef strOutMessage As String) As Boolean
        Dim sw As New Stopwatch
        Dim blnOpen As Boolean = False
        Dim outMessage As String = ""
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              sw.Start()
                                              conn.Open()
                                              blnOpen = True
                                          Catch ex As Exception
                                              'Should be handled by the caller
                                              outMessage = ex.Message
                                          End Try
                                      End Sub)
        t.IsBackground = True
        t.Start()
        ' The stopwatch starts inside the worker thread. Until that thread runs, elapsed time
        ' reads 0 and the wait continues. A timeout of zero or less returns at once.
        Do While TimeOutMs > sw.ElapsedMilliseconds
            If t.Join(1) Then Exit Do
        Loop
        ' On timeout the worker thread is left running and may still open conn later. The result
        ' is False, and the message is "" unless Open has already thrown.
        strOutMessage = outMessage
        Return blnOpen
    End Function


    ''' <summary>
    ''' Joins the command line arguments into one string, separated by spaces
    ''' </summary>
    ''' <param name="args">The actual collection</param>
    ''' <returns>String</returns>
    Public Function CombineCommandLineArgs(ByVal args As ReadOnlyCollection(Of String)) As String
        'Service manager cant handle spaces ie D:\Document and Settings --> D:\Document_SPACE__and_SPACE_Settings.
        'This recombines args and reinstates spaces for Legacy reasons
        Dim SB As New StringBuilder("")
        With SB
            For i As Integer = 0 To args.Count - 1
                .Append(args.Item(i)).Append(" ")
            Next
        End With

        ' Drops the trailing space. Max guards an empty collection, which gives "".
        Return Left$(SB.ToString, Math.Max(SB.Length - 1, 0))
    End Function


    ''' <summary>
    ''' Awaits the Process's exit, without blocking the UI
    ''' </summary>
    ''' <param name="process">The Process</param>
    ''' <param name="cancellationToken">The CancellationToken</param>
    ''' <returns>Task</returns>
    ''' <remarks>
    ''' Requires .Net 4.5
    ''' </remarks>
    Public Function WaitForExitAsync(ByVal process As Process,
  Optional ByVal cancellationToken As CancellationToken = Nothing) As Task

        Dim tcs As New TaskCompletionSource(Of Object)

        If process.HasExited Then Return Task.CompletedTask

        process.EnableRaisingEvents = True

        ' TrySetResult, so a second Exited event does not throw.
        AddHandler process.Exited, Function(sender, args) tcs.TrySetResult(Nothing)

        If cancellationToken.CanBeCanceled Then

            ' Creates a delegate to cancel the task
            Dim cancelCallback As Action =
        Sub()
            tcs.TrySetCanceled()
        End Sub

            cancellationToken.Register(cancelCallback)

        End If

        ' Checked again after the handler is attached. An exit between the first check and
        ' EnableRaisingEvents may never raise Exited, and the returned task would then never
        ' complete.
        If process.HasExited Then Return Task.CompletedTask

        Return tcs.Task

    End Function

#Region "Enum Utils"

    ''' <summary>
    ''' Parses the Description attributes of an Enum and returns all the <see cref="Enum"/> and their Descriptions
    ''' <example>It can be used in this way:
    ''' <code>Dim lst As List(Of KeyValuePair(Of Integer, String)) = EnumToKeyValuePairs(GetType(<see cref="FmAtImportLevelEnum"/>))</code>
    ''' </example>
    ''' </summary>
    ''' <param name="enumType">The <see cref="Enum"/> Type to use</param>
    ''' <returns>A populated list.</returns>
    ''' <remarks>
    ''' The requested <see cref="Enum"/> should be flagged with `System.ComponentModel` attribute
    '''<example>A sample Enum should be defined like this
    '''<code>
    '''Public Enum MyEnum
    '''   First
    '''   Second &lt;Description("OverriddenText")&gt; 3
    '''   Third
    '''End Enum
    '''
    ''' Will return a list containing:
    ''' {(0, "First"), (3, "OverriddenText"), (4, "Third")}
    '''</code>
    '''</example>
    ''' </remarks>
    Public Function EnumToKeyValuePairs(ByVal enumType As System.Type) As List(Of KeyValuePair(Of Integer, String))
        Dim lst As New List(Of KeyValuePair(Of Integer, String))
        ' A type that is not an enum gives an empty list.
        If Not enumType.IsEnum Then Return lst

        Dim v = System.Enum.GetValues(enumType)

        For i = 0 To v.Length - 1
            lst.Add(New KeyValuePair(Of Integer, String)(v(i), EnumFunctions.GetEnumDescription(v(i))))
        Next

        Return lst
    End Function

#End Region

#Region "Date Time Handling"
    ''' <summary>
    ''' Returns a string formatted to the passed Timespan, that trims the leading zeroes from the Time string depending on the required time parts.
    ''' </summary>
    ''' <param name="currentValue">The timespan to format</param>
    ''' <param name="requiredParts">The TrimTimeParts constant</param>
    ''' <returns>The formatted string</returns>
    ''' <remarks>
    ''' This function allows you to remove the leading zeroes from a time string depending on the parts you want to display (hh:mm:ss.ff, mm:ss.ff, or ss.ff)
    ''' </remarks>
    Public Function TrimmedTime(ByVal currentValue As System.TimeSpan,
        Optional ByVal requiredParts As TrimTimeParts = TrimTimeParts.LMinsSecs) As String


        Dim format As String = ""
        Dim pad0 As Boolean = (requiredParts And TrimTimeParts.LeadingZeroes) = TrimTimeParts.LeadingZeroes

        ' The absolute value chooses the layout, because TimeSpan custom formats print no sign.
        ' The sign is added back at the end.
        Select Case Math.Abs(currentValue.TotalSeconds)
            Case Is >= 3600

                ' An hour or more always shows hours and minutes, whatever flags are set. Hours
                ' come from the hours component, so the day part of a span of 24 hours or more is
                ' not shown.
                format = If(pad0, "hh", "%h") & "\:mm"
                ' Once a larger part is shown, every following part is zero-padded. Example: 3725
                ' s with Secs gives "1:02:05".
                pad0 = True
            Case Is >= 60

                ' Example: 75 s with Mins and Secs and no LeadingZeroes gives "1:15". With Hours
                ' set it gives "0:01:15".
                format = If((requiredParts And TrimTimeParts.Hours) <> 0,
                    If(pad0, "hh", "%h") & "\:mm",
                    If(pad0, "mm", "%m"))
                pad0 = True
            Case Else
                If (requiredParts And TrimTimeParts.Hours) <> 0 Then

                    format = If(pad0, "hh", "%h")
                    pad0 = True
                End If

                If (requiredParts And TrimTimeParts.Mins) <> 0 Then

                    format =
                        If(format > "", format & "\:", "") &
                        If(pad0, "mm", "%m")
                    pad0 = True
                End If
        End Select

        If (requiredParts And TrimTimeParts.Secs) <> 0 Then

            format = format & If(format > "", "\:", "") & If(pad0, "ss", "%s")
        End If
        If (requiredParts And TrimTimeParts.Hundredths) <> 0 Then

            format = format & "\.ff"
        End If
        If (requiredParts And TrimTimeParts.Milliseconds) <> 0 Then

            format = format & "\.fff"
        End If

        'The trimmed formatted time:

        Dim trimmedText As String =
            currentValue.ToString(format, CultureInfo.CurrentUICulture)

        ' Example: -75 s gives "-1:15".
        Return If(currentValue.TotalSeconds < 0, "-" & trimmedText, trimmedText)
    End Function

    ''' <summary>
    ''' Rounds up a <see cref="DateTime"/> to the upper second increment
    ''' </summary>
    ''' <param name="value">The <see cref="DateTime"/> to round up</param>
    ''' <returns>The rounded-up <see cref="DateTime"/></returns>
    ''' <remarks>
    ''' The difference between this function and the more general <see cref="RoundUpToSecond(TimeSpan)"/>
    ''' is that it accepts <see cref="DateTime"/> values and rounds up to the nearest second
    ''' relative to the beginning of the day.
    ''' <para></para>
    ''' For example: 12:44:55.39 --> 12:44:56
    ''' </remarks>
    Public Function RoundUpToSecond(ByVal value As DateTime) As DateTime
        ' Rounding can cross midnight. 23:59:59.5 becomes 00:00:00 of the next day.
        Return value.Date + RoundUpToSecond(value.TimeOfDay)
    End Function

    ''' <summary>
    ''' Rounds up a <see cref="TimeSpan"/> to the upper second increment
    ''' </summary>
    ''' <param name="value">The <see cref="TimeSpan"/> to round up</param>
    ''' <returns>The rounded-up <see cref="TimeSpan"/></returns>
    ''' <remarks>
    ''' For example: 115:30:44.9992 --> 115:30:45
    ''' </remarks>
    Public Function RoundUpToSecond(ByVal value As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Ceiling(value.TotalSeconds))
    End Function

    ''' <summary>
    ''' Rounds up a <see cref="TimeSpan"/> to the upper millisecond increment
    ''' </summary>
    ''' <param name="value">The <see cref="TimeSpan"/> to round up</param>
    ''' <returns>The rounded-up <see cref="TimeSpan"/></returns>
    ''' <remarks>
    ''' For example: 115:30:22.99992 --> 115:30:23
    ''' </remarks>
    Public Function RoundUpToMillisecond(ByVal value As TimeSpan) As TimeSpan
        Return TimeSpan.FromMilliseconds(Math.Ceiling(value.TotalMilliseconds))
    End Function

    ''' <summary>
    ''' Rounds down a <see cref="TimeSpan"/> to the lower second increment
    ''' </summary>
    ''' <param name="value">The <see cref="TimeSpan"/> to round down</param>
    ''' <returns>The rounded-down <see cref="TimeSpan"/></returns>
    ''' <remarks>
    ''' For example: 115:30:44.9992 --> 115:30:44
    ''' </remarks>
    Public Function RoundDownToSecond(ByVal value As TimeSpan) As TimeSpan
        Return TimeSpan.FromSeconds(Math.Floor(value.TotalSeconds))
    End Function

    ''' <summary>
    ''' Returns a <see cref="TimeSpan"/> value within a range of time
    ''' </summary>
    ''' <param name="value">The <see cref="TimeSpan"/> value to be clamped.</param>
    ''' <param name="minValue">The lower bound of the range.</param>
    ''' <param name="maxValue">The upper bound of the range.</param>
    ''' <returns>
    ''' value if min &lt;= value &lt;= max; 
    ''' min if value &lt; min; 
    ''' or max if value &gt; max.
    ''' </returns>
    Public Function ToRange(ByVal value As TimeSpan, ByVal minValue As TimeSpan, ByVal maxValue As TimeSpan) As TimeSpan
        ' FromSeconds on .NET Framework rounds to the nearest millisecond, so sub-millisecond
        ' precision is lost even inside the range.
        Return TimeSpan.FromSeconds(Math.Min(Math.Max(value.TotalSeconds, minValue.TotalSeconds), maxValue.TotalSeconds))
    End Function
    ''' <summary>
    ''' Returns the max of two timespan values
    ''' </summary>
    ''' <param name="value1"></param>
    ''' <param name="value2"></param>
    ''' <returns></returns>
    Public Function Max(ByVal value1 As TimeSpan, ByVal value2 As TimeSpan) As TimeSpan
        If value1 > value2 Then Return value1 Else Return value2
    End Function
    ''' <summary>
    ''' Returns the min of two timespan values
    ''' </summary>
    ''' <param name="value1"></param>
    ''' <param name="value2"></param>
    ''' <returns></returns>
    Public Function Min(ByVal value1 As TimeSpan, ByVal value2 As TimeSpan) As TimeSpan
        If value1 < value2 Then Return value1 Else Return value2
    End Function

    Public Function IsDateNear(ByVal firstDate As System.DateTime, ByVal secondDate As System.DateTime, ByVal nearnessSeconds As Single) As Boolean
        Dim nearnessAsTime As TimeSpan = TimeSpan.FromSeconds(nearnessSeconds)
        ' Both bounds are inclusive. Adding or subtracting near DateTime.MinValue or MaxValue
        ' throws ArgumentOutOfRangeException.
        If firstDate > (secondDate + nearnessAsTime) Then
            Return False
        ElseIf firstDate < (secondDate - nearnessAsTime) Then
            Return False
        End If

        Return True
    End Function

    Public Function IsTimeNear(ByVal firstNumber As TimeSpan, ByVal secondNumber As TimeSpan, ByVal nearnessSeconds As Double) As Boolean
        Dim nearnessAsTime As TimeSpan = TimeSpan.FromSeconds(nearnessSeconds)
        If firstNumber > secondNumber + nearnessAsTime Then
            Return False
        ElseIf firstNumber < secondNumber - nearnessAsTime Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Truncates a <see cref="DateTime"/> to be a multiple in length of some time.
    ''' </summary>
    ''' <param name="dateTime">The <see cref="DateTime"/> to truncate.</param>
    ''' <param name="timeSpan">The length of <see cref="TimeSpan"/> to which to truncate.</param>
    ''' <returns>The truncated <see cref="DateTime"/>.</returns>
    Public Function Truncate(ByVal dateTime As DateTime, ByVal timeSpan As TimeSpan) As DateTime
        If timeSpan = System.TimeSpan.Zero Then
            Return dateTime
        End If
        If dateTime = System.DateTime.MinValue OrElse dateTime = System.DateTime.MaxValue Then
            ' do not do rounding if date time is min/max value, to avoid ArgumentOutOfRangeException
            Return dateTime
        End If
        ' Truncation is counted from DateTime.MinValue in ticks. For spans that divide a day
        ' evenly, the result lines up with midnight. Example: 15 minutes turns 10:07:30 into
        ' 10:00:00. AddTicks keeps the Kind.
        Return dateTime.AddTicks(-(dateTime.Ticks Mod timeSpan.Ticks))
    End Function

    Public Function IsSameHour(ByVal dt1 As DateTime, ByVal dt2 As DateTime) As Boolean
        If DateTime.Compare(dt1.Date, dt2.Date) <> 0 Then Return False
        Return dt1.Hour = dt2.Hour
    End Function


    Public Function ToFixedFormat(ByVal dt As DateTime, ByVal format As DateFormatEnum) As String
        Select Case format
            Case DateFormatEnum.dfDDMMYYYYHHMMSS
                ' In a custom format, "/" and ":" are the culture's separators, so the invariant
                ' culture is passed to keep the text the same on every machine.
                Return dt.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) ' "dd/MM/yyyy HH:mm:ss"
            Case DateFormatEnum.dfYYYYMMDD
                Return dt.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case DateFormatEnum.dfYYYYMMDDHHMMSS
                Return dt.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            Case DateFormatEnum.dfYYYYMMDDHHMMSSFFF
                Return dt.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Case DateFormatEnum.dfHHMMSS
                Return dt.ToString("HH:mm:ss", CultureInfo.InvariantCulture) '"HH:mm:ss"
            Case DateFormatEnum.dfYYYYMMDDHHMM
                Return dt.ToString("yyyy-MM-dd HH:mm", CultureInfo.InvariantCulture)
            Case DateFormatEnum.dfHHMM
                Return dt.ToString("HH:mm", CultureInfo.InvariantCulture)
            Case Else
                Return dt.ToString
        End Select

    End Function

    Public Function GetHourInWeek(ByVal currentDate As DateTime) As Integer
        ' Weekday with Monday first returns 1 to 7, so the result is 0 to 167. Example: Tuesday
        ' 03:00 gives 27.
        Return (Weekday(currentDate, FirstDayOfWeek.Monday) - 1) * 24 + currentDate.Hour
    End Function

    Public Function GetWeekNumber(ByVal currentDate As Date) As Integer
        'Figure out what sort of time current date is. We don't want to use the original as it
        'might be a local time and Windows converts to UTC crashing into the start year
        Dim currentDateUtc As DateTime = If(currentDate.Kind <> DateTimeKind.Unspecified, currentDate, DateTime.SpecifyKind(currentDate, DateTimeKind.Local))

        ' Unspecified was marked Local above, so ToLocalTime leaves it unchanged. A Utc value is
        ' first moved to the local calendar day.
        Dim currentLocalDate As DateTime = currentDateUtc.ToLocalTime
        currentLocalDate = currentLocalDate.Date

        ' OADate 0 is a Saturday, so adding 5 and dividing by 7 starts a new week every Monday.
        ' This is a running week count from the first Monday of OADate, not a week of the year.
        ' Example: Monday, OADate 2, gives 0, and the Monday at OADate 9 gives 1.
        Dim weekN As Integer = CInt(Math.Round(currentLocalDate.ToOADate() + 5) \ 7 - 1)
        Return weekN

    End Function

    Public Function GetIso8601WeekOfYear(ByVal time As DateTime) As Integer
        ' Seriously cheat.  If its Monday, Tuesday or Wedensday, then it'll 
        ' be the same week# as whatever Thursday, Friday or Saturday are,
        ' and we always get those right
        Dim day As DayOfWeek = CultureInfo.InvariantCulture.Calendar.[GetDayOfWeek](time)
        ' Calendar.GetWeekOfYear with FirstFourDayWeek differs from ISO 8601 for some days. Moving
        ' Monday to Wednesday onto the Thursday to Saturday of the same week fixes those cases.
        ' Example: a Monday 31 December whose Thursday is 3 January gets week 1, not 53.
        If ((day >= DayOfWeek.Monday) AndAlso (day <= DayOfWeek.Wednesday)) Then
            time = time.AddDays(3)
        End If

        ' Return the week of our adjusted day
        Return CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(time, CalendarWeekRule.FirstFourDayWeek, DayOfWeek.Monday)
    End Function

    Public Function StartOfWeek(ByVal dt As DateTime) As DateTime
        ' FirstDayOfWeek.System takes the first day from the system settings, so the result
        ' differs between machines.
        Return StartOfWeek(dt, FirstDayOfWeek.System)
    End Function

    Public Function StartOfWeek(ByVal dt As DateTime, ByVal startDayOfWeek As FirstDayOfWeek) As DateTime
        ' Weekday returns 1 on startDayOfWeek itself. Example: with Monday as the start, a
        ' Thursday steps back 3 days. The time is cut to midnight.
        Dim monStart As Integer = Weekday(dt, startDayOfWeek)
        Return dt.AddDays(-1 * (monStart - 1)).Date
    End Function

    Public Function ToQuarter(ByVal dt As DateTime) As Integer
        If dt.Month <= 3 Then
            Return 1
        ElseIf dt.Month <= 6 Then
            Return 2
        ElseIf dt.Month <= 9 Then
            Return 3
        Else
            Return 4
        End If
    End Function

    ''' <summary>
    ''' Determines whether a value is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As Integer, ByVal minValue As Integer, ByVal maxValue As Integer) As Boolean
        ' Both bounds are inclusive. If minValue is greater than maxValue, every value gives
        ' False.
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Determines whether a value is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As Short, ByVal minValue As Short, ByVal maxValue As Short) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function


    ''' <summary>
    ''' Determines whether a value is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As Long, ByVal minValue As Long, ByVal maxValue As Long) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Determines whether a value is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As Single, ByVal minValue As Single, ByVal maxValue As Single) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Determines whether a value is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As Double, ByVal minValue As Double, ByVal maxValue As Double) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Determines whether a TimeSpan value is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the TimeSpan value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As TimeSpan, ByVal minValue As TimeSpan, ByVal maxValue As TimeSpan) As Boolean
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Determines whether a date is in between the range of two others
    ''' </summary>
    ''' <param name="currentValue">the value to test</param>
    ''' <param name="minValue">The minimum end of the range</param>
    ''' <param name="maxValue">the maximum end of the range</param>
    ''' <returns>TRUE if minvalue &lt;= currentvalue &lt;= maxvalue, false if not </returns>
    Public Function IsInRange(ByVal currentValue As Date, ByVal minValue As Date, ByVal maxValue As Date) As Boolean
        ' DateTime comparison uses ticks only and ignores Kind, so a Utc and a Local value are
        ' compared as written.
        If currentValue < minValue Or currentValue > maxValue Then Return False
        Return True
    End Function

#End Region

    ''' <summary>
    ''' Determines whether a value is within +/- nearness of a test number
    ''' </summary>
    ''' <param name="firstNumber">test number to check for nearness</param>
    ''' <param name="secondNumber">keypoint</param>
    ''' <param name="nearness">distance +- either side</param>
    ''' <returns>TRUE if firstnumber is close to secondnumber, FALSE otherwise</returns>
    Public Function IsNumberNear(ByVal firstNumber As Integer, ByVal secondNumber As Integer, ByVal nearness As Integer) As Boolean
        ' secondNumber plus or minus nearness must fit in Integer, or VB's default overflow
        ' checking throws. A negative nearness always gives False.
        If firstNumber > secondNumber + nearness Then
            Return False
        ElseIf firstNumber < secondNumber - nearness Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Determines whether a value is within +/- nearness of a test number
    ''' </summary>
    ''' <param name="firstNumber">test number to check for nearness</param>
    ''' <param name="secondNumber">keypoint</param>
    ''' <param name="nearness">distance +- either side</param>
    ''' <returns>TRUE if firstnumber is close to secondnumber, FALSE otherwise</returns>
    Public Function IsNumberNear(ByVal firstNumber As Double, ByVal secondNumber As Double, ByVal nearness As Double) As Boolean
        If firstNumber > secondNumber + nearness Then
            Return False
        ElseIf firstNumber < secondNumber - nearness Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Determines whether a value is within +/- nearness of a test number
    ''' </summary>
    ''' <param name="firstNumber">test number to check for nearness</param>
    ''' <param name="secondNumber">keypoint</param>
    ''' <param name="nearness">distance +- either side</param>
    ''' <returns>TRUE if firstnumber is close to secondnumber, FALSE otherwise</returns>
    Public Function IsNumberNear(ByVal firstNumber As Single, ByVal secondNumber As Single, ByVal nearness As Single) As Boolean
        If firstNumber > secondNumber + nearness Then
            Return False
        ElseIf firstNumber < secondNumber - nearness Then
            Return False
        End If

        Return True
    End Function

#Region "Ensure value fits with..."
#Region "Doubles"
    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As Double, ByVal minValue As Double, ByVal maxValue As Double) As Double
        ' The upper bound is applied last, so a minValue above maxValue gives maxValue. Example:
        ' ToRange(5, 10, 3) gives 3. A NaN value stays NaN.
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
    ''' <summary>
    ''' Returns the smaller of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min value</param>
    ''' <param name="minValue">lowervalue</param>
    Public Function Min(ByVal currentValue As Double, ByVal minValue As Double) As Double
        Return Math.Min(currentValue, minValue)
    End Function
    ''' <summary>
    ''' Returns the larger of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to max value</param>
    ''' <param name="maxValue">othervalue</param>
    Public Function Max(ByVal currentValue As Double, ByVal maxValue As Double) As Double
        Return Math.Max(currentValue, maxValue)
    End Function
#End Region
#Region "Longs"
    ''' <summary>
    ''' Returns the smaller of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min value</param>
    ''' <param name="minValue">lowervalue</param>
    Public Function Min(ByVal currentValue As Long, ByVal minValue As Long) As Long
        Return Math.Min(currentValue, minValue)
    End Function
    ''' <summary>
    ''' Returns the larger of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to max value</param>
    ''' <param name="maxValue">othervalue</param>
    Public Function Max(ByVal currentValue As Long, ByVal maxValue As Long) As Long
        Return Math.Max(currentValue, maxValue)
    End Function
    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As Long, ByVal minValue As Long, ByVal maxValue As Long) As Long
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
#End Region
#Region "Integers"
    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As Integer, ByVal minValue As Integer, ByVal maxValue As Integer) As Integer
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As UShort, ByVal minValue As UShort, ByVal maxValue As UShort) As UShort
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
    ''' <summary>
    ''' Returns the smaller of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min value</param>
    ''' <param name="minValue">lowervalue</param>
    Public Function Min(ByVal currentValue As Integer, ByVal minValue As Integer) As Integer
        Return Math.Min(currentValue, minValue)
    End Function
    ''' <summary>
    ''' Returns the larger of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to max value</param>
    ''' <param name="maxValue">othervalue</param>
    Public Function Max(ByVal currentValue As Integer, ByVal maxValue As Integer) As Integer
        Return Math.Max(currentValue, maxValue)
    End Function
#End Region
#Region "Shorts"
    ''' <summary>
    ''' Returns the smaller of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min value</param>
    ''' <param name="minValue">lowervalue</param>
    Public Function Min(ByVal currentValue As Short, ByVal minValue As Short) As Short
        Return Math.Min(currentValue, minValue)
    End Function
    ''' <summary>
    ''' Returns the larger of the two values.
    ''' </summary>
    ''' <param name="currentValue">value to compare to max value</param>
    ''' <param name="maxValue">othervalue</param>
    Public Function Max(ByVal currentValue As Short, ByVal maxValue As Short) As Short
        Return Math.Max(currentValue, maxValue)
    End Function
#End Region
#Region "Decimals"
    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As Decimal, ByVal minValue As Decimal, ByVal maxValue As Decimal) As Decimal
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
#End Region
#Region "Special Shorts"
    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As Short, ByVal minValue As Short, ByVal maxValue As Short) As Short
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
#End Region

#Region "Special Singles"

    ''' <summary>
    ''' Determines if supplied value is within range (inclusive), else
    ''' coerces the value to lowerbound if below min or upperbound if above max.
    ''' </summary>
    ''' <param name="currentValue">value to compare to min/max values</param>
    ''' <param name="minValue">lowervalue</param>
    ''' <param name="maxValue">uppervalue</param>
    ''' <returns>min if value &lt;= minvalue, max if value &gt;= maxvalue, value if min&lt;=value&lt;=max</returns>
    Public Function ToRange(ByVal currentValue As Single, ByVal minValue As Single, ByVal maxValue As Single) As Single
        Return Math.Min(Math.Max(currentValue, minValue), maxValue)
    End Function
#End Region
#End Region
#Region "Randoms Stuff"
    ''' <summary>
    ''' Simple function to get a 50% true or false from [random] class
    ''' </summary>
    ''' <param name="random">The Random x variable instantiated in calling [class]</param>
    ''' <returns>True or False at 50% probability each</returns>
    Public Function GetFiftyFifty(ByVal random As Random) As Boolean
        ' Next(0, 2) returns 0 or 1.
        Return random.Next(0, 2) = 1
    End Function

    ''' <summary>
    ''' Simple function to get a one in three chance of true
    ''' </summary>
    ''' <param name="random">The Random x variable instantiated in calling [class]</param>
    ''' <returns>True with a probability of one in three</returns>
    Public Function GetOneInThree(ByVal random As Random) As Boolean
        ' Next(0, 3) returns 0, 1 or 2, and only 1 counts.
        Return random.Next(0, 3) = 1
    End Function
#End Region

#Region "List sorters"
    ''' <summary>
    ''' Returns list in a random order
    ''' </summary>
    ''' <typeparam name="T">type of TList</typeparam>
    ''' <param name="list">list of T</param>
    ''' <returns>Same list in a different order</returns>
    Public Function RandomizeList(Of T)(ByVal list As IList(Of T)) As IList(Of T)
        ' A new Random is seeded from the clock, so calls within the same tick on .NET Framework
        ' give the same order. A read-only list throws on the swap.
        Dim rand As New Random()
        Dim item As T


        Dim temp As Integer
        Dim index As Integer
        Dim upper As Integer = list.Count - 1
        For temp = 0 To upper
            ' Fisher–Yates shuffle: each slot swaps with a random slot from itself to the end, so
            ' every order is equally likely. The list is shuffled in place, and the same instance
            ' is returned.
            index = rand.Next(temp, upper + 1)
            item = list.Item(index)
            list.Item(index) = list.Item(temp)
            list.Item(temp) = item
        Next

        Return list


    End Function
#End Region

#Region "Weight Search"
    ''' <summary>
    ''' Picks one value from a selection based on weighted value being greater than the total weight * random (0-1)
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="sequence"></param>
    ''' <param name="weightSelector"></param>
    ''' <returns></returns>
    Public Function RandomElementByWeight(Of T)(ByVal sequence As IEnumerable(Of T), ByVal weightSelector As Func(Of T, Single)) As T

        Dim totalWeight As Single = sequence.Sum(weightSelector)
        ' The weight we are after...
        Dim itemWeightIndex As Single = CSng(New Random().NextDouble()) * totalWeight
        Dim currentWeightIndex As Single = 0

        ' This pass enumerates the sequence a second time after Sum, so the sequence must give the
        ' same items and weights both times. Example: weights A=1 and B=3 give a total of 4 and a
        ' draw in [0,4). Running totals are 1 and 4, so A is picked for draws up to 1 (about 25%)
        ' and B otherwise.
        For Each item In From weightedItem In sequence Select New With {.Value = weightedItem, .Weight = weightSelector(weightedItem)}

            ' A draw of exactly 0 picks the first item even when its weight is 0, because 0 >= 0.
            currentWeightIndex += item.Weight

            ' If we've hit or passed the weightIndex, use this item.
            If currentWeightIndex >= itemWeightIndex Then Return item.Value
        Next
        ' Reached for an empty sequence or an all-zero total, giving the default of T.
        Return Nothing
    End Function

#End Region

#Region "Compare Strings"
    ''' <summary>
    ''' Determines whether a list contains a specific string
    ''' </summary>
    ''' <param name="source">List of strings to be checked</param>
    ''' <param name="toCheck">Value to look for in source</param>
    ''' <param name="comp">String comparison to perform (culture, trim, case sensitivity etc.)</param>
    ''' <returns>True if the input string is in the list given by the comparison</returns>
    Public Function Contains(ByVal source As List(Of String), ByVal toCheck As String, ByVal comp As StringComparison) As Boolean
        ' An empty or Nothing toCheck gives False, even when the list holds "".
        Return source IsNot Nothing AndAlso Not String.IsNullOrEmpty(toCheck) AndAlso source.Any(Function(x) String.Compare(x, toCheck, comp) = 0)
    End Function

#End Region
#Region "List Handlers"
    ''' <summary>
    ''' Converts one list of T to a list of list where each internal list has been broken into equal parts (up to given batch size)
    ''' </summary>
    ''' <typeparam name="T">type of T list parameter</typeparam>
    ''' <param name="items">enumerable list of items to be broken into list of equal sets</param>
    ''' <param name="batchSize">quantity of items in any batch except the last which may have less.</param>
    ''' <returns>list of lists</returns>
    ''' <remarks>
    ''' V1.0.0.7: 20200124: batchsize 100, items 100 would only give 1 result due to  incorrect &gt; compare instead of &gt;= 
    ''' </remarks>
    Public Function ToBatches(Of T)(ByVal items As IEnumerable(Of T), ByVal batchSize As Integer) As List(Of List(Of T))
        If batchSize <= 0 Then
            Throw New ArgumentException(String.Format("{0} must be greater than zero.", "batchSize"))
        End If
        Dim result = New List(Of List(Of T))()
        ' Count and ToList each enumerate items, so the source must be re-enumerable. An empty
        ' source gives one empty batch.
        If batchSize >= items.Count Then
            result.Add(items.ToList())
        Else
            Dim source = items.ToList()
            ' Example: 250 items in batches of 100 give Ceiling(2.5) = 3 batches of 100, 100 and
            ' 50.
            For i As Double = 1 To Math.Ceiling(source.Count() / CDbl(batchSize))
                result.Add(source.Take(batchSize).ToList())
                source = source.Skip(batchSize).ToList()
            Next
        End If
        Return result
    End Function



    ''' <summary>
    ''' Tries to figure out if something implementing Ienumerable Is Null Or Empty
    ''' </summary>
    ''' <typeparam name="T">Any List of something in Vb.Net</typeparam>
    ''' <param name="enumerable">Enumerable list</param>
    ''' <returns>True If list is not null and Any exists, else False (List Is nothing or List Is empty)</returns>
    Public Function HasItems(Of T)(ByVal enumerable As IEnumerable(Of T)) As Boolean
        Return enumerable IsNot Nothing AndAlso enumerable.Any()
    End Function
#End Region
#Region "Network Stuff"
    ''' <summary>
    ''' Compares 2 IPEndPoint's and determines whether they are the same
    ''' </summary>
    ''' <param name="ip1">the first to compare</param>
    ''' <param name="ip2">the second to compare</param>
    ''' <returns>TRUE if they are the same, false otherwise</returns>
    Public Function CompareTo(ByRef ip1 As Net.IPEndPoint, ByRef ip2 As Net.IPEndPoint) As Boolean
        If ip1 Is Nothing Or ip2 Is Nothing Then Return False
        ' When either Address is Nothing, only the ports are compared.
        If Not ip1.Address Is Nothing AndAlso Not ip2.Address Is Nothing Then
            If Not ip1.Address.Equals(ip2.Address) Then Return False
        End If
        If ip1.Port <> ip2.Port Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Calculates the BroadcastAddress with an IP address and its SubnetMask.
    ''' </summary>
    ''' <param name="address">The IP address.</param>
    ''' <param name="subnetMask">The IP subnetMask.</param>
    ''' <returns>The BroadcastAddress</returns>
    Public Function GetBroadcastAddress(ByVal address As System.Net.IPAddress, ByVal subnetMask As System.Net.IPAddress) As System.Net.IPAddress
        Dim ipAdressBytes As Byte() = address.GetAddressBytes()
        Dim subnetMaskBytes As Byte() = subnetMask.GetAddressBytes()

        ' Both byte arrays must be the same length: 4 for IPv4 and 16 for IPv6. Mixing the two
        ' throws.
        If ipAdressBytes.Length <> subnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address and subnet mask do not match.")
        End If

        Dim broadcastAddress As Byte() = New Byte(ipAdressBytes.Length - 1) {}
        For i As Integer = 0 To broadcastAddress.Length - 1
            'Convert.ToByte() avoids warning with Option Strict
            broadcastAddress(i) = Convert.ToByte((ipAdressBytes(i) Or (subnetMaskBytes(i) Xor CByte(255))))
        Next

        Return New System.Net.IPAddress(broadcastAddress)
    End Function

    ''' <summary>
    ''' Gets the network address (first IP address in given range)
    ''' </summary>
    ''' <param name="address">Some IP address</param>
    ''' <param name="subnetMask">Subnet mask</param>
    ''' <returns>Network address (First IP address of the range)</returns>
    Public Function GetNetworkAddress(ByVal address As System.Net.IPAddress, ByVal subnetMask As System.Net.IPAddress) As System.Net.IPAddress
        Dim ipAdressBytes As Byte() = address.GetAddressBytes()
        Dim subnetMaskBytes As Byte() = subnetMask.GetAddressBytes()

        If ipAdressBytes.Length <> subnetMaskBytes.Length Then
            Throw New ArgumentException("Lengths of IP address and subnet mask do not match.")
        End If

        Dim broadcastAddress As Byte() = New Byte(ipAdressBytes.Length - 1) {}
        For i As Integer = 0 To broadcastAddress.Length - 1
            'Convert.ToByte() avoids warning with Option Strict
            broadcastAddress(i) = Convert.ToByte((ipAdressBytes(i) And subnetMaskBytes(i)))
        Next

        Return New System.Net.IPAddress(broadcastAddress)
    End Function


    ''' <summary>
    ''' Check if both hosts are in same subnet
    ''' </summary>
    ''' <param name="address2">IP address</param>
    ''' <param name="address">IP address</param>
    ''' <param name="subnetMask">Subnet mask</param>
    ''' <returns>true if in same subnet</returns>
    Public Function IsInSameSubnet(ByVal address2 As System.Net.IPAddress, ByVal address As System.Net.IPAddress, ByVal subnetMask As System.Net.IPAddress) As Boolean
        Dim network1 As System.Net.IPAddress = GetNetworkAddress(address, subnetMask)
        Dim network2 As System.Net.IPAddress = GetNetworkAddress(address2, subnetMask)

        Return network1.Equals(network2)
    End Function
#End Region
#Region "To Strings"
    ''' <summary>
    ''' Converts an Integer value to its String representation using the CultureInfo.Invariant form 
    ''' </summary>
    ''' <param name="value">An Integer value.</param>
    ''' <returns>The String representation using CultureInfo.Invariant form .</returns>
    ''' <example>
    ''' <code>
    ''' Dim count As Integer = 500
    ''' Dim countAsString As String = ToInvariantString(count)
    ''' </code>
    ''' </example>
    Public Function ToInvariantString(value As Integer) As String

        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts a Long value to its String representation using the CultureInfo.Invariant form 
    ''' </summary>
    ''' <param name="value">An Long value.</param>
    ''' <returns>The String representation using CultureInfo.Invariant form .</returns>
    Public Function ToInvariantString(value As Long) As String

        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts a Single value to its String representation using the CultureInfo.Invariant form 
    ''' </summary>
    ''' <param name="value">An Single value.</param>
    ''' <returns>The String representation using CultureInfo.Invariant form .</returns>
    Public Function ToInvariantString(value As Single) As String

        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts a Short value to its String representation using the CultureInfo.Invariant form 
    ''' </summary>
    ''' <param name="value">An Shorts value.</param>
    ''' <returns>The String representation using CultureInfo.Invariant form .</returns>
    Public Function ToInvariantString(value As Short) As String

        Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Converts a Double value to its String representation using the CultureInfo.Invariant form 
    ''' </summary>
    ''' <param name="value">An Double value.</param>
    ''' <returns>The String representation using CultureInfo.Invariant form .</returns>
    Public Function ToInvariantString(value As Double) As String

        ' The default format on .NET Framework gives at most 15 significant digits, so the text
        ' may not parse back to the same Double.
        Return value.ToString(CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Converts a Decimal value to its String representation using the CultureInfo.Invariant form 
    ''' </summary>
    ''' <param name="value">An Decimal value.</param>
    ''' <returns>The String representation using CultureInfo.Invariant form .</returns>
    Public Function ToInvariantString(value As Decimal) As String

        Return value.ToString(CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Converts an Enum value.
    ''' </summary>
    ''' <param name="enumValue">An Enum value.</param>
    ''' <returns>The String representation of the underlying Integer value of the enum.</returns>
    Public Function ToInvariantString(enumValue As [Enum]) As String
        ' Convert.ToInt32 throws OverflowException for enum values outside the Integer range.
        Return Convert.ToInt32(enumValue).ToString(CultureInfo.InvariantCulture)
    End Function


    ''' <summary>
    ''' Returns a placement for long date string
    ''' </summary>
    ''' <param name="dt">Some date time</param>
    ''' <returns>string to place in output</returns>
    ''' <remarks>Used primarily for supportfile properties.list </remarks>
    Public Function ToLongDateTimeString(ByVal dt As DateTime) As String
        Return String.Format("{0} {1}", dt.ToLongDateString, dt.ToLongTimeString)
    End Function
    ''' <summary>
    ''' Returns a placement for .ToShortDateString
    ''' </summary>
    ''' <param name="dt">Some date time</param>
    ''' <returns>string to place in output</returns>
    ''' <remarks>Used primarily for supportfile properties.list </remarks>
    Public Function ToShortDateTimeString(ByVal dt As DateTime) As String
        Return String.Format("{0} {1}", dt.ToShortDateString, dt.ToShortTimeString)
    End Function

#End Region
#Region "UX Functions"
    ''' <summary>
    ''' Returns the count of working days in a date period
    ''' </summary>
    ''' <param name="startDate">The start date</param>
    ''' <param name="endDate">The end date</param>
    ''' <returns>The number of working days in the date range</returns>
    Public Function GetWorkingDays(ByVal startDate As DateTime, ByVal endDate As DateTime) As Integer

        Dim count As Integer = 0

        Dim i As DateTime = startDate

        ' Both ends are counted, and the time of day of startDate is kept. A start after the end
        ' gives 0. Example: Friday to the next Monday gives 2.
        Do Until i > endDate

            If Not (i.DayOfWeek = DayOfWeek.Saturday Or i.DayOfWeek = DayOfWeek.Sunday) Then count += 1

            i = i.AddDays(1)
        Loop

        Return count
    End Function

    '''<summary>
    ''' Converts strings like YYYY-MM-DD, HH:MI or '' into date values, supports nowday+12 for now + 12 days
    ''' </summary>
    ''' <param name="strDate">Opt: Something like YYYY-MM-DD, HH:MM:SS or '' (which gives the minimum date) or nowday(+/-)## or nowhour(+/-)##</param>
    ''' <returns>DateTime, either the specified date or time, or a time relative to now.</returns>
    ''' <remarks>
    '''20210915: Add 'T' support, strip trailing 'Z' for UTC
    ''' V1.0.4: YYYY-MM-DDTHH:MM:SS where T is a literal value, with optional Z at the end to denote UTC.
    ''' </remarks>
    Public Function ParseDate(ByVal strDate As String) As DateTime
        Dim result As DateTime
        ' A Nothing string also equals "" in VB, so both return DateTime.MinValue.
        If strDate = "" Then
            Return Nothing
        End If

        ' Text matching none of the patterns leaves the result at the current local time.
        result = Date.Now

        Dim aStr() As String
        Dim bUTC As Boolean

        ' Splitting happens before lower-casing, so only an upper-case "T" separates the date from
        ' the time. Parts are applied in order: a date part keeps the current time of day, then a
        ' time part replaces it.
        aStr = Split(strDate, "T")
        Dim i As Integer
        For i = LBound(aStr) To UBound(aStr)
            aStr(i) = LCase(Trim(aStr(i)))
            ' "Z" is only recognised at the end of the second part, for example
            ' "YYYY-MM-DDThh:mmZ". The whole result, including relative values, is then converted
            ' from UTC to local time.
            If i = 1 And Right(aStr(i), 1) = "z" Then
                bUTC = True
                aStr(i) = Left(aStr(i), Len(aStr(i)) - 1)
            End If
            If Left(aStr(i), 6) = "nowday" Then
                ' "nowday+2" is now plus two days with the current time kept. With no number, Val
                ' gives 0, which means now.
                result = Now.AddDays(Val(Mid(aStr(i), 7)))
            ElseIf Left(aStr(i), 7) = "nowhour" Then
                ' "nowhour+3" is today at the current hour plus 3, with minutes and seconds
                ' dropped. AddHours carries past 24 into the next day.
                Dim hr As Integer = Now.Hour + CInt(Val(Mid(aStr(i), 8)))
                result = result.Date.AddHours(hr)
            ElseIf aStr(i) Like "####-##-##" Then
                ' Year, month and day are read by position. An out-of-range month or day throws
                ' ArgumentOutOfRangeException.
                Dim d As New DateTime(Mid(aStr(i), 1, 4), Mid(aStr(i), 6, 2), Mid(aStr(i), 9, 2))
                result = d.Add(result.TimeOfDay)
            ElseIf aStr(i) Like "##:##:##" Or aStr(i) Like "##:##" Then
                If aStr(i) Like "##:##" Then aStr(i) = aStr(i) & ":00"
                Dim t As New TimeSpan(Mid(aStr(i), 1, 2), Mid(aStr(i), 4, 2), Mid(aStr(i), 7, 2))
                result = result.Date.Add(t)
            ElseIf i > 0 AndAlso (aStr(i) Like "##-##-##" Or aStr(i) Like "##-##") Then
                ' Hyphenated times are accepted only after the "T", because a date part also
                ' matches "##-##". Seconds are read from position 7 whichever separator was used.
                If aStr(i) Like "##-##" Then aStr(i) = aStr(i) & ":00"
                Dim t As New TimeSpan(Mid(aStr(i), 1, 2), Mid(aStr(i), 4, 2), Mid(aStr(i), 7, 2))
                result = result.Date.Add(t)
            End If
        Next

        If bUTC Then
            result = DateTime.SpecifyKind(result, DateTimeKind.Utc)
            result = result.ToLocalTime
        End If
        Return result
    End Function

#End Region

#Region "Window positions for forms"
    ''' <summary>
    ''' Writes the position and size of a form to RegistryKeyPath
    ''' </summary>
    ''' <param name="window">Form to write</param>
    ''' <param name="RegKeyPath">Whereto write the position.</param>
    ''' <returns>Boolean</returns>
    Public Function WriteWindowPosition(ByRef window As Form, ByRef RegKeyPath As String) As Boolean

        Try
            Dim regcurrentuser As Microsoft.Win32.RegistryKey
            ' Creates the key under HKEY_CURRENT_USER if it does not exist. Any failure returns
            ' False.
            regcurrentuser = My.Computer.Registry.CurrentUser.CreateSubKey(RegKeyPath)

            ' The strings are converted to 32-bit integers for the DWord kind, so negative
            ' positions on monitors left of or above the primary are stored as well.
            regcurrentuser.SetValue("Top", window.Top.ToString, Microsoft.Win32.RegistryValueKind.DWord)
            regcurrentuser.SetValue("Left", window.Left.ToString, Microsoft.Win32.RegistryValueKind.DWord)
            regcurrentuser.SetValue("Width", window.Width.ToString, Microsoft.Win32.RegistryValueKind.DWord)
            regcurrentuser.SetValue("Height", window.Height.ToString, Microsoft.Win32.RegistryValueKind.DWord)

            regcurrentuser.Close()

            Return True

        Catch ex As Exception

            Return False

        End Try


    End Function


    ''' <summary>
    ''' Reads the position and size of a form from RegistryKeyPath
    ''' </summary>
    ''' <param name="window">Form to toread</param>
    ''' <param name="RegKeyPath">Where to read the position from.</param>
    ''' <returns>Boolean</returns>
    Public Function ReadWindowPosition(ByRef window As Form, ByRef RegKeyPath As String) As Boolean

        Try
            Dim setLeft As Integer = 20
            Dim setTop As Integer = 20
            Dim setWidth As Integer = window.Width
            Dim setHeight As Integer = window.Height

            ' CreateSubKey is also used for reading, so a missing key is created empty and the
            ' defaults (20, 20, current size) apply.
            Using regCurrentUser As Microsoft.Win32.RegistryKey = My.Computer.Registry.CurrentUser.CreateSubKey(RegKeyPath)
                If Not regCurrentUser Is Nothing Then
                    With regCurrentUser
                        setLeft = Val(.GetValue("Left", 20))
                        setTop = Val(.GetValue("Top", 20))
                        setWidth = Val(.GetValue("Width", window.Width))
                        setHeight = Val(.GetValue("Height", window.Height))
                    End With
                End If
            End Using

            ' Enforce sensible values
            setTop = ToRange(setTop, 0, My.Computer.Screen.WorkingArea.Height)
            ' My.Computer.Screen is the primary screen. Positions saved on other monitors,
            ' including negative ones, are pulled onto it. If MinimumSize exceeds the working
            ' area, ToRange returns the working-area size, because the upper bound is applied
            ' last.
            setLeft = ToRange(setLeft, 0, My.Computer.Screen.WorkingArea.Width)
            setWidth = ToRange(setWidth, window.MinimumSize.Width, My.Computer.Screen.WorkingArea.Width)
            setHeight = ToRange(setHeight, window.MinimumSize.Height, My.Computer.Screen.WorkingArea.Height)
            With window
                .Top = setTop
                .Left = setLeft
                .Width = setWidth
                .Height = setHeight

            End With
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
#End Region
End Module
