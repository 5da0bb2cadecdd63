' Stand-in for the switcher vendor's SwitcherApi library, which no registry serves. It holds only
' the switcher type that BRSwitcherDevice names; no switcher hardware is driven.

''' <summary>
''' The kinds of switcher a BRSwitcherDevice can be.
''' </summary>
Public Enum SwitcherType
    Channelx8 = 0
End Enum
