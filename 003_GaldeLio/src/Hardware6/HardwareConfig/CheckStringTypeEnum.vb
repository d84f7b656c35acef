' Enumerates kinds of string check, numbered 1 through 5 because Numbers starts at 1.
Namespace Hardware6.HardwareConfig
   Public Enum CheckStringTypeEnum
      Numbers = 1
      AlphaNumeric
      UCaseAlphabet
      AlphabetAndSpace
      NumbersAndSpace
   End Enum
End Namespace
