''' <summary>
''' Reads an analysis-control XML element into an analysis type, a title, a list of linear load
''' cases and an optional nonlinear control object. Each 線形解析 child yields one StCase. Its 荷重番号 and
''' 倍率 values go into two separate lists in document order, so they pair up by position. When no
''' linear case is read, a single creep case is built instead (structure 1, case 1, load 1 at factor
''' 1). NoCONT is then replaced by a new CalcCont flagged DEFOLTO, which discards any nonlinear
''' control read earlier.
''' </summary>
Public Class AnaCont
    Public StCase As List(Of StCase) = New List(Of StCase)
    Public AnaTYPE As String
    Public TITLE As String
    '
    Public NoCONT As CalcCont

    Public Sub XMLtoDATA(ByVal DAT As XElement)
        For Each STRESS As XElement In DAT.Elements
            Select Case STRESS.Name
                Case "解析タイプ"
                    AnaTYPE = STRESS.Value

                Case "タイトル"
                    TITLE = STRESS.Value

                Case "線形解析"
                    Dim WST As StCase = New StCase
                    For Each LINER As XElement In STRESS.Elements
                        Select Case LINER.Name
                            Case "構造番号"
                                WST.ST_NO = LINER.Value
                            Case "拘束番号"
                                WST.SPC_NO = LINER.Value
                            Case "CASE"
                                For Each CASECONT As XElement In LINER.Elements
                                    Select Case CASECONT.Name
                                        Case "CASE番号"
                                            WST.CASENO = CASECONT.Value
                                        Case "タイトル"
                                            WST.TITLE = CASECONT.Value
                                        Case "荷重番号"
                                            WST.LOADNO.Add(CASECONT.Value)
                                        Case "倍率"
                                            WST.LOADBai.Add(CASECONT.Value)
                                    End Select
                                Next
                        End Select
                    Next
                    ' The case is added even when it had no CASE child, leaving its case number
                    ' and title at their defaults.
                    StCase.Add(WST)

                Case "非線形解析"
                    NoCONT = New CalcCont : NoCONT.XMLREAD(STRESS)

            End Select
        Next
        If StCase.Count = 0 Then
            '
            '　　解析データの指示事項がなければ
            '　　クリープ解析の定義
            StCase.Clear()
            Dim WST As StCase = New StCase
            WST.ST_NO = 1 : WST.CASENO = 1 : WST.TITLE = "クリープ解析"
            WST.LOADNO.Add(1) : WST.LOADBai.Add(1)
            StCase.Add(WST)
            '
            NoCONT = New CalcCont : NoCONT.DEFOLTO = True
        End If
    End Sub

End Class
