''' <summary>
''' Builds a new 構造物形状 tree holding only the PBAR_RC and PSHELL_RC properties, renamed to PBAR and
''' PSHELL, under PROPERTY, and the 汎用 elements that use them, under 要素. For each such property,
''' every 汎用 element is scanned for the old number, and both property and element numbers are
''' shifted.
''' </summary>
Public Class STR_TRANS

    '鉄筋コンクリートは設計対象としない。鉄筋コンクリートを鋼として扱う
    '旧IDに50000000を足し合わせる

    Public Function RCANASET(ByVal DAT1 As XElement) As XElement
        Dim LBNDDAT As XElement
        Dim LBNDPBAR As XElement
        Dim LBNDELM As XElement
        ' Keeps the old number, so the inner scan still matches elements after the property's own
        ' attribute is overwritten.
        Dim PROPNOGO As Integer
        Dim PBAR As XElement

        LBNDDAT = <構造物形状></構造物形状>
        LBNDPBAR = <PROPERTY></PROPERTY>
        LBNDELM = <要素></要素>
        '2要素は運動の簡単化のため鉄筋コンクリート｀CBEAM,CHEXAとも未対応とする

        For Each PBAR In DAT1.<PROPERTY>.Elements()
            If PBAR.Name = "PBAR_RC" Then
                ' The name and number are changed on DAT1 itself before Add copies the parented
                ' element, so the input tree is changed too.
                PBAR.Name = "PBAR"
                ' PRO_NO and E_NO must parse as integers, or the conversion throws.
                PROPNOGO = PBAR.@PRO_NO
                PBAR.@PRO_NO = (PROPNOGO + 50000000).ToString
                LBNDPBAR.Add(PBAR)
                For Each PEL In DAT1.<要素>.<汎用>
                    If PEL.@PRO_NO = PROPNOGO Then
                        PEL.@PRO_NO = (PROPNOGO + 50000000).ToString
                        ' For example, PRO_NO 12 becomes 50000012 and E_NO 7 becomes 50000007.
                        PEL.@E_NO = (CType(PEL.@E_NO, Integer) + 50000000).ToString
                        LBNDELM.Add(PEL)
                    End If
                Next

            ElseIf PBAR.Name = "PSHELL_RC" Then
                PBAR.Name = "PSHELL"
                PROPNOGO = PBAR.@PRO_NO
                PBAR.@PRO_NO = (PROPNOGO + 50000000).ToString
                LBNDPBAR.Add(PBAR)
                ' Same handling as the PBAR branch, for shell properties.
                For Each PEL In DAT1.<要素>.<汎用>
                    If PEL.@PRO_NO = PROPNOGO Then
                        PEL.@PRO_NO = (PROPNOGO + 50000000).ToString
                        PEL.@E_NO = (CType(PEL.@E_NO, Integer) + 50000000).ToString
                        LBNDELM.Add(PEL)
                    End If
                Next
            End If
        Next
        LBNDDAT.Add(LBNDPBAR)

        LBNDDAT.Add(LBNDELM)

        RCANASET = LBNDDAT

    End Function
End Class
