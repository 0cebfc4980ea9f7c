''' <summary>
''' Lists three platform choices, implicitly valued 0 to 2, so reordering changes their numbers.
''' </summary>
Public Enum Platform
    Steam
    BattleNet
    XboxGamePass
End Enum
