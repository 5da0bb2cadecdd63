' Shared option sets for string checks, date layouts and time trimming; TrimTimeParts values are
' bit flags that combine.
Option Explicit On


Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum

Public Enum DateFormatEnum
    dfYYYYMMDD = 0
    dfYYYYMMDDHHMMSS = 1
    dfYYYYMMDDHHMMSSFFF = 2
    dfHHMMSS = 3
    dfYYYYMMDDHHMM = 4
    dfHHMM = 5
    dfDDMMYYYYHHMMSS = 6
End Enum

''' <summary>
''' Bits: Hundredths 1, Secs 2, Mins 4, Hours 8, Milliseconds 16, LeadingZeroes 4096.
''' </summary>
<Flags()>
Public Enum TrimTimeParts
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = 6
    MinsSecsHundredths = 7
    HoursMins = 12
    HoursMinsSecs = 14
    HoursMinsSecsHundredths = 15
    HoursMinsSecsMilliseconds = 30
    LeadingZeroes = 4096
    LHundredths = 4097
    LSecs = 4098
    LMinsSecs = 4102
    LMinsSecsHundredths = 4103
    LHoursMins = 4108
    LHoursMinsSecs = 4110
    LHoursMinsSecsHundredths = 4111
    ''' <summary>
    ''' 4126 = 4096 + 16 + 8 + 4 + 2, so leading zeroes plus hours, minutes, seconds and
    ''' milliseconds.
    ''' </summary>
    LHoursMinsSecsMilliseconds = 4126
End Enum
