''' <summary>
''' Declares enumerations for debug indentation steps, debug verbosity levels, string-check kinds,
''' bit flags choosing time parts, and date-time layouts.
''' </summary>
Friend Enum DebugIndent
    None = 0
    Indent = 1
    Outdent = 2
    ResetIndent = 3
End Enum
Public Enum DebugMode
    Off = 0
    ''' <summary>
    ''' Serious errors are logged whenever logging is on.
    ''' </summary>
    Serious = 1
    Normal = 5
    Maximum = 10
    AdHocDisable = 1000
End Enum
Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum
<Flags()>
Public Enum TrimTimeParts
    ''' <summary>
    ''' Each time part has its own bit, and composites OR them, e.g. MinsSecs &amp;H6 = Secs &amp;H2
    ''' Or Mins &amp;H4.
    ''' </summary>
    [Milliseconds] = &H10
    [Hundredths] = &H1
    [Secs] = &H2
    [Mins] = &H4
    [Hours] = &H8
    [MinsSecs] = &H6
    [MinsSecsHundredths] = &H7
    [HoursMins] = &HC
    [HoursMinsSecs] = &HE
    [HoursMinsSecsHundredths] = &HF
    ''' <summary>
    ''' Milliseconds takes the place of Hundredths: &amp;H1E = &amp;H10 Or &amp;HE.
    ''' </summary>
    [HoursMinsSecsMilliseconds] = &H1E
    ''' <summary>
    ''' L-prefixed members add this bit, e.g. LMinsSecs &amp;H1006 = &amp;H1000 Or &amp;H6.
    ''' </summary>
    [LeadingZeroes] = &H1000
    [LHundredths] = &H1001
    [LSecs] = &H1002
    [LMinsSecs] = &H1006
    [LMinsSecsHundredths] = &H1007
    [LHoursMins] = &H100C
    [LHoursMinsSecs] = &H100E
    [LHoursMinsSecsHundredths] = &H100F
    [LHoursMinsSecsMilliseconds] = &H101E
End Enum
Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
    dfDDMMYYYYHHMMSS
End Enum
