''' <summary>
''' Bush element data: nodes GN, plus GV or coordinates X1–X3.
''' </summary>
Public Class CBUSH
    Public GN() As Integer
    Public GV As Integer
    Public X1 As Double
    Public X2 As Double
    Public X3 As Double
End Class
