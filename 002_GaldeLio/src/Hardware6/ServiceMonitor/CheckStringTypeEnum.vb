' Enumerates the character classes a string check may accept, coded 1 through 5.
Option Strict On
Option Explicit On

Namespace Hardware6.ServiceMonitor
  Public Enum CheckStringTypeEnum
    Numbers = &H1
    AlphaNumeric = &H2
    UCaseAlphabet = &H3
    AlphabetAndSpace = &H4
    NumbersAndSpace = &H5
  End Enum
End Namespace
