' Reads one XML element: 拘束番号 sets SPC_NO, and each SPC child becomes an SPC whose C1 comes from
' its C1_NO attribute and whose GN gets each grandchild's value as an Integer, in document order.
Imports <xmlns:jl="">

Public Class SPCX
    Public SPC As New List(Of SPC)
    Public SPC_NO As Integer
    Public Sub XMLtoDATA(ByVal DAT As XElement)
        Dim L_ As XElement
        For Each L_ In DAT.Elements()
            If L_.Name = "拘束番号" Then
                SPC_NO = CInt(L_.Value)
            ElseIf L_.Name = "SPC" Then
                Dim SD As New SPC
                SD.C1 = L_.@C1_NO
                Dim Gn As XElement
                For Each Gn In L_.Elements
                    SD.GN.Add(CInt(Gn.Value))
                Next
                ' Entries are appended, so repeated ones are all kept.
                SPC.Add(SD)
            End If
        Next

    End Sub

End Class
