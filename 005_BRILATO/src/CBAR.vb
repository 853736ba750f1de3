''' <summary>
''' Bar element data from ELM.CalSet: an integer GV or coordinates X1–X3, digit codes PA and PB, six
''' end offsets, and SDisp.
''' </summary>
Public Class CBAR
    '要素と座標

    Public GV As Integer
    Public X1 As Double
    Public X2 As Double
    Public X3 As Double
    Public PA, PB As Integer
    Public ExI, EyI, EzI, ExJ, EyJ, EzJ As Single
    Public SDisp(12) As Double
    Public M As Double
    ''' <summary>
    ''' True when a digit of PA (i = 1) or PB (i = 2) equals J, e.g. PA = 126 with J = 2; a zero
    ''' code or any other i gives False.
    ''' </summary>
    Public Function Kaigyo(ByVal i, ByVal J) As Boolean
        Dim PRO As String, K As Integer
        Kaigyo = False

        If i = 1 Then
            If PA = 0 Then Exit Function
            PRO = CStr(PA)
        ElseIf i = 2 Then
            If PB = 0 Then Exit Function
            PRO = CStr(PB)
        Else
            Exit Function
        End If

        For K = 1 To Len(PRO)
            If Mid(PRO, K, 1) <> " " Then
                If CInt(Mid(PRO, K, 1)) = J Then Kaigyo = True : Exit For
            End If
        Next K

    End Function



End Class
