''' <summary>
''' Shell property record: number, title, material number and thickness T.
''' </summary>
Public Class PSHELL
    Public PRO_NO As Integer
    Public TITLE As String
    Public MAT_NO As Integer
    Public Property T As Double   '厚み
End Class
