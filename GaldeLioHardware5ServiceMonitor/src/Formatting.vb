' Declares enumerations that choose date layouts, character classes for string checks, and which
' time parts to keep, the last as combinable bit flags.
Option Strict On
Option Explicit On


Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
    dfDDMMYYYYHHMMSS
End Enum

''' <summary>
''' Numbering starts at 1, so an unset value (0) matches no member.
''' </summary>
Public Enum CheckStringTypeEnum
    Numbers = 1
    AlphaNumeric = 2
    UCaseAlphabet = 3
    AlphabetAndSpace = 4
    NumbersAndSpace = 5
End Enum

<Flags()> Public Enum TrimTimeParts
    Milliseconds = 16
    Hundredths = 1
    Secs = 2
    Mins = 4
    Hours = 8
    MinsSecs = (Secs Or Mins)
    MinsSecsHundredths = (Secs Or Mins Or Hundredths)
    HoursMins = (Mins Or Hours)
    HoursMinsSecs = (Secs Or Mins Or Hours)
    HoursMinsSecsHundredths = (MinsSecsHundredths Or Hours)
    HoursMinsSecsMilliseconds = (HoursMinsSecs Or Milliseconds)

    ' Leading zeroes
    LeadingZeroes = 4096
    ''' <summary>
    ''' Each L value is LeadingZeroes plus its base combination, so 4110 = 4096 + 14 (Secs 2, Mins
    ''' 4, Hours 8).
    ''' </summary>
    LHundredths = 4097
    LSecs = 4098
    LMinsSecs = 4102
    LMinsSecsHundredths = 4103
    LHoursMins = 4108
    LHoursMinsSecs = 4110
    LHoursMinsSecsHundredths = 4111
    LHoursMinsSecsMilliseconds = 4126
End Enum
