' Stand-in for the BR switcher's SwitcherApi library, which no registry serves: only the
' switcher types that BRSwitcherDevice names.
Namespace SwitcherApi
    Public Enum SwitcherType
        Channelx8 = 0
    End Enum
End Namespace
