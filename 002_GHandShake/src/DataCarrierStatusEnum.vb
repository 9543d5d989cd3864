''' <summary>
''' Unknown is listed first, so it is 0, the default for an unset variable.
''' </summary>
Public Enum DataCarrierStatusEnum
    Unknown
    Blocked
    NotBlocked
End Enum
