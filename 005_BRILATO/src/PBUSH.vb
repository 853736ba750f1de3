''' <summary>
''' Bush property record: number, title and six values K1–K6.
''' </summary>
Public Class PBUSH
    Public PRO_NO As Integer
    Public TITLE As String
    Public K1 As Double
    Public K2 As Double
    Public K3 As Double
    Public K4 As Double
    Public K5 As Double
    Public K6 As Double

End Class
