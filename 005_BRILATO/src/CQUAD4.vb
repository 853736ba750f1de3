''' <summary>
''' Quad element data: coordinates X1–X3, SDisp indices 0–24, BZ indices 0–4.
''' </summary>
Public Class CQUAD4
    '要素と座標

    Public X1 As Double
    Public X2 As Double
    Public X3 As Double

    Public SDisp(24) As Double

    Public BZ(4) As Double


End Class
