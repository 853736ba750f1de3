''' <summary>
''' Bar section values. Call1 derives WY1 = Y1 / I1 and WZ1 = Z1 / I2, and a zero I1 or I2 yields
''' Infinity or NaN.
''' </summary>
Public Class PBAR
    Public PRO_NO As Integer
    Public TITLE As String
    Public MAT_NO As Integer
    Public A As Double
    Public I1 As Double
    Public I2 As Double
    Public J1 As Double
    Public Y1 As Double
    Public Z1 As Double

    Public WY1 As Double
    Public WZ1 As Double


    Sub Call1()
        WY1 = Y1 / I1
        WZ1 = Z1 / I2

    End Sub

End Class
