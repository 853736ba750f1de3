''' <summary>
''' Rectangular coordinate system given by three points in basic coordinates: A the origin, B on
''' the local z axis and C in the local x-z plane. Calc fills T(1..3,1..3) with its rows the local
''' x, y and z unit vectors, so T takes basic to local and its transpose takes local back.
''' </summary>
Public Class CORD2R
    Public CID_NO As Integer
    Public A1 As Double
    Public A2 As Double
    Public A3 As Double
    Public B1 As Double
    Public B2 As Double
    Public B3 As Double
    Public C1 As Double
    Public C2 As Double
    Public C3 As Double

    Public T(3, 3) As Double

    Sub Calc()
        Dim EZ() As Double = UNIT({0, B1 - A1, B2 - A2, B3 - A3})
        Dim AC() As Double = {0, C1 - A1, C2 - A2, C3 - A3}
        Dim EY() As Double = UNIT(CROSS(EZ, AC))
        Dim EX() As Double = CROSS(EY, EZ)
        Dim I As Integer

        For I = 1 To 3
            T(1, I) = EX(I)
            T(2, I) = EY(I)
            T(3, I) = EZ(I)
        Next
    End Sub

    Private Function CROSS(ByVal U() As Double, ByVal V() As Double) As Double()
        Return {0, U(2) * V(3) - U(3) * V(2), U(3) * V(1) - U(1) * V(3), U(1) * V(2) - U(2) * V(1)}
    End Function

    Private Function UNIT(ByVal U() As Double) As Double()
        Dim L As Double = Math.Sqrt(U(1) ^ 2 + U(2) ^ 2 + U(3) ^ 2)
        Return {0, U(1) / L, U(2) / L, U(3) / L}
    End Function
End Class
