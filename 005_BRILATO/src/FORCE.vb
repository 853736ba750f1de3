''' <summary>
''' Force record: G_NO and three components N1–N3.
''' </summary>
Public Class FORCE
    Public G_NO As Integer
    Public N1 As Double
    Public N2 As Double
    Public N3 As Double
End Class
