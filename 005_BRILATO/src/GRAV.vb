''' <summary>
''' Gravity record: CID_NO and three components N1–N3.
''' </summary>
Public Class GRAV
    Public CID_NO As Integer
    Public N1 As Double
    Public N2 As Double
    Public N3 As Double

End Class
