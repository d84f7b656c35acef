' Declares a choice of date/time text layouts and a bit-flag set of time parts, which callers
' combine with Or and test with And to pick time components plus a leading-zero option.
Option Explicit On

Namespace Hardware6.HardwareConfig
   ''' <summary>
   ''' Members take implicit values 0 through 5 in declaration order, so reordering them changes any
   ''' stored or compared number.
   ''' </summary>
   Public Enum DateFormatEnum
      dfYYYYMMDD
      dfYYYYMMDDHHMMSS
      dfYYYYMMDDHHMMSSFFF
      dfHHMMSS
      dfYYYYMMDDHHMM
      dfHHMM
   End Enum

   <Flags()>
   Public Enum TrimTimeParts As Integer
      ''' <summary>
      ''' Milliseconds is declared first but takes bit 16; Hundredths, Secs, Mins and Hours hold
      ''' bits 1, 2, 4 and 8.
      ''' </summary>
      Milliseconds = &H10
      Hundredths = &H1
      Secs = &H2
      Mins = &H4
      Hours = &H8
      MinsSecs = TrimTimeParts.Mins Or TrimTimeParts.Secs
      MinsSecsHundredths = TrimTimeParts.Mins Or TrimTimeParts.Secs Or TrimTimeParts.Hundredths
      HoursMins = TrimTimeParts.Hours Or TrimTimeParts.Mins
      HoursMinsSecs = TrimTimeParts.Hours Or TrimTimeParts.Mins Or TrimTimeParts.Secs
      HoursMinsSecsHundredths = TrimTimeParts.Hours Or TrimTimeParts.Mins Or TrimTimeParts.Secs Or TrimTimeParts.Hundredths
      ''' <summary>
      ''' Example: Hours 8 Or Mins 4 Or Secs 2 Or Milliseconds 16 gives 30.
      ''' </summary>
      HoursMinsSecsMilliseconds = TrimTimeParts.Hours Or TrimTimeParts.Mins Or TrimTimeParts.Secs Or TrimTimeParts.Milliseconds
      ''' <summary>
      ''' At 4096 this bit overlaps no part bit, so each L member equals its base plus 4096, e.g.
      ''' LHoursMinsSecs is 4110.
      ''' </summary>
      LeadingZeroes = &H1000
      LHundredths = TrimTimeParts.LeadingZeroes Or TrimTimeParts.Hundredths
      LSecs = TrimTimeParts.LeadingZeroes Or TrimTimeParts.Secs
      LMinsSecs = TrimTimeParts.LeadingZeroes Or TrimTimeParts.MinsSecs
      LMinsSecsHundredths = TrimTimeParts.LeadingZeroes Or TrimTimeParts.MinsSecsHundredths
      LHoursMins = TrimTimeParts.LeadingZeroes Or TrimTimeParts.HoursMins
      LHoursMinsSecs = TrimTimeParts.LeadingZeroes Or TrimTimeParts.HoursMinsSecs
      LHoursMinsSecsHundredths = TrimTimeParts.LeadingZeroes Or TrimTimeParts.HoursMinsSecsHundredths
      LHoursMinsSecsMilliseconds = TrimTimeParts.LeadingZeroes Or TrimTimeParts.HoursMinsSecsMilliseconds
   End Enum

End Namespace
