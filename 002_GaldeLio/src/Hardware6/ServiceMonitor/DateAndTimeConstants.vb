' Declares the layouts for date and time text, and a bit-flag set naming which time parts to trim.
Option Strict On
Option Explicit On

Namespace Hardware6.ServiceMonitor
  Public Enum DateFormatEnum
    dfYYYYMMDD
    dfYYYYMMDDHHMMSS
    dfYYYYMMDDHHMMSSFFF
    dfHHMMSS
    dfYYYYMMDDHHMM
    dfHHMM
  End Enum
  <Flags()>
  Public Enum TrimTimeParts
    Milliseconds = &H10
    Hundredths = &H1
    Secs = &H2
    Mins = &H4
    Hours = &H8
    MinsSecs = &H6
    MinsSecsHundredths = &H7
    HoursMins = &HC
    HoursMinsSecs = &HE
    HoursMinsSecsHundredths = &HF
    ''' <summary>
    ''' Milliseconds (&amp;H10) is a separate bit from Hundredths, so this is Hours 8 + Mins 4 +
    ''' Secs 2 + 16 = &amp;H1E.
    ''' </summary>
    HoursMinsSecsMilliseconds = &H1E
    ''' <summary>
    ''' Every L member is its unprefixed mask plus this bit, for example &amp;H100C = &amp;H1000 +
    ''' HoursMins.
    ''' </summary>
    LeadingZeroes = &H1000
    LHundredths = &H1001
    LSecs = &H1002
    LMinsSecs = &H1006
    LMinsSecsHundredths = &H1007
    LHoursMins = &H100C
    LHoursMinsSecs = &H100E
    LHoursMinsSecsHundredths = &H100F
    LHoursMinsSecsMilliseconds = &H101E
  End Enum
End Namespace
