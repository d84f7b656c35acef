' Defines three availability states, numbered implicitly 0, 1, 2 in declaration order.
Option Strict On
Option Explicit On
Option Infer Off

Public Enum AvailabilityEnum
  Disabled
  Enabled
  Missing
End Enum
