''' <summary>
''' Number of degrees of freedom that a spring element's loops cover (BaneMatrix.BTYPE): a CBUSH
''' between two nodes has six at each end.
''' </summary>
Public Enum EL_TYPE As Byte
    CBUSH = 12
End Enum
