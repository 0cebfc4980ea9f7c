''' <summary>
''' Lists four game choices; members take implicit values 0 to 3 in declaration order.
''' </summary>
Public Enum Game
    DMZ
    MW3
    BO6
    BO7
End Enum
