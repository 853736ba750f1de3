''' <summary>
''' ELM.CalSet fills GN from S(0), CM from S(1) and GM from S(2) onward.
''' </summary>
Public Class RBE2
    Public GN As Integer  '節点番号
    Public CM As String
    Public GM As New List(Of Integer)

End Class
