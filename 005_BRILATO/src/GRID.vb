''' <summary>
''' Node record: number G_NO, current coordinates X, Y, Z, and copies X0–Z0 that X0eqX overwrites
''' from them.
''' </summary>
Public Class GRID
    Public G_NO As Integer
    Public CP As Integer
    Public X As Double
    Public Y As Double
    Public Z As Double
    Public PS As String
    Public CD As Integer

    '### 追加（節点への荷重載荷時のみ使用するもの）####
    Public X0 As Double
    Public Y0 As Double
    Public Z0 As Double


    Sub X0eqX()
        X0 = X
        Y0 = Y
        Z0 = Z
    End Sub
End Class
