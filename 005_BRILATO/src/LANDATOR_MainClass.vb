''' <summary>
''' Runs the analyses described in XBASE. RUN01 first sorts the root's children by name into
''' structure, boundary, load and control lists, and copies PLOT children under PLOTXML. Each
''' structure element is read twice, the second time after STR_TRANS.RCANASET transforms it. It then
''' handles the controls in file order: linear cases through LI_STR, creep stages through CR_STR and
''' nonlinear cases through NO_STR.
''' </summary>
Public Class LANDATOR_MainClass
    Public XBASE As XDocument
    Public PLOTXML As XElement
    Public CDATXML As XElement


    ''' <summary>
    ''' -99 means no print unit, so each linear case is saved as its own XML file. Any other value
    ''' is a file number for PrintLine, and the nonlinear run receives it as is.
    ''' </summary>
    Public IOUT As Integer = -99
    Public IOUT_DBEAM As Integer = -99

    Sub RUN01()

        Dim STR1 As STR
        Dim STR2 As STR_TRANS
        Dim SDEF As SPCX, LDEF As LOAD, CDEF As AnaCont
        Dim STP As StCase
        Dim ACONT1 As AnaCont
        Dim XX As XElement, XR As XElement


        Dim STR_S As New List(Of STR)
        Dim SPC_S As New List(Of SPCX)
        Dim LOAD_S As New List(Of LOAD)
        Dim KEIKA_S As New List(Of AnaCont)

        For Each XX In XBASE.Root.Elements
            If XX.Name = "構造物形状" Then
                STR1 = New STR
                STR1.XMLtoDATA(XX)    ' STR_NOを返す！！
                STR2 = New STR_TRANS
                XR = STR2.RCANASET(XX)
                STR1.XMLtoDATA(XR)
                STR_S.Add(STR1)

            ElseIf XX.Name = "境界条件" Then
                '作業用方法を使用する【STR_NOは使用されていない】
                SDEF = New SPCX
                SDEF.XMLtoDATA(XX)
                SPC_S.Add(SDEF)
            ElseIf XX.Name = "荷重" Then
                LDEF = New LOAD
                LDEF.XMLtoDATA(XX)
                LOAD_S.Add(LDEF)

            ElseIf XX.Name = "解析コントロール" Then
                CDEF = New AnaCont
                CDEF.XMLtoDATA(XX)
                KEIKA_S.Add(CDEF)
                ' The creep branch takes its own control element again, by its place in the file.
                CDATXML = XX
            ElseIf XX.Name = "PLOT" Then
                ' PLOT children are copied under one ROOT made on first use; PLOTXML stays Nothing
                ' when the file has none.
                If PLOTXML Is Nothing Then PLOTXML = <ROOT></ROOT>
                PLOTXML.Add(New XElement(XX))
            End If

        Next


        ' Not reset between analysis controls, so case numbering runs on across all linear
        ' controls; each control's LISTR reaches up to its last number.
        Dim LICOUNT As Integer = 0


        For Each ACONT1 In KEIKA_S
            If ACONT1.AnaTYPE = "線形解析" Then
                ' Indices run from 0 to LICOUNT + case count, and only the slots from the old
                ' LICOUNT + 1 up get filled. E.g. a first control with 3 cases fills 1–3 of
                ' LISTR(0..3), and a second with 2 fills 4–5 of LISTR(0..5).
                Dim LISTR(LICOUNT + ACONT1.StCase.Count) As LI_STR
                For Each STP In ACONT1.StCase
                    LICOUNT = LICOUNT + 1
                    LISTR(LICOUNT) = New LI_STR

                    LISTR(LICOUNT).LOADS = LOAD_S
                    For Each STR1X In STR_S
                        ' Takes the first structure whose STR_NO equals the case's ST_NO. With no
                        ' match STRS stays unset and the clears are skipped.
                        If STR1X.STR_NO = STP.ST_NO Then
                            LISTR(LICOUNT).STRS = STR1X
                            LISTR(LICOUNT).EMclear()
                            LISTR(LICOUNT).DBEAMclear()
                            Exit For
                        End If
                    Next
                    For Each SPC1X In SPC_S
                        If SPC1X.SPC_NO = STP.SPC_NO Then
                            LISTR(LICOUNT).SPCX1 = SPC1X
                            Exit For
                        End If
                    Next

                    LISTR(LICOUNT).CA = STP

                    LISTR(LICOUNT).RUN007(1)

                    If IOUT <> -99 Then
                        PrintLine(IOUT, " Time:" & 1R)

                        LISTR(LICOUNT).OUT1(IOUT)

                    Else
                        Dim OUT11 As XElement = New XElement("線形解析")
                        LISTR(LICOUNT).OUTX(OUT11)
                        ' Replaces "OUT.xml" in the main output name with S and the six-digit case
                        ' number, e.g. S000004.xml for case 4. A name without "OUT.xml" is used
                        ' unchanged for every case.
                        OUT11.Save(LANDATOR_Main.XOutFileName.ToString.Replace("OUT.xml", "S" & LICOUNT.ToString("000000").Trim & ".xml"))

                    End If

                    If IOUT_DBEAM <> -99 Then
                        PrintLine(IOUT_DBEAM, " Time:" & 1R)

                        LISTR(LICOUNT).OUT_DBEAM(IOUT_DBEAM)

                    End If


                Next

            ElseIf ACONT1.AnaTYPE = "クリープ解析" Then
                Dim STC As XElement
                Dim MATNO As Integer

                System.Console.WriteLine(SoftVerCreep)

                Dim CRSTR1 As New CR_STR
                CDATXML = XBASE.Root.Elements("解析コントロール")(KEIKA_S.IndexOf(ACONT1))
                ' Only the first structure and the control's first case are used, so both lists
                ' must be non-empty.
                CRSTR1.STR1.STRS = STR_S(0)
                CRSTR1.STR1.LOADS = LOAD_S
                CRSTR1.STR1.CA = ACONT1.StCase(0)
                CRSTR1.XMLDATA = CDATXML
                CRSTR1.STR1.CONT = ACONT1.NoCONT

                SUNIT = CInt(CDATXML.<クリープ解析>.<SUNIT>.Value)
                Dim SPEC1 = CType(CDATXML.<クリープ解析>.<コンクリート材料>.<算出式>.Value, Integer)

                ' DTimeI starts at 1E10 for each listed material. It is replaced by a stage's 経過日
                ' for each material number listed there, and a material in several stages keeps
                ' the last one.
                For Each STC In CDATXML.<クリープ解析>.<コンクリート材料>.<環境条件>
                    MATNO = CType(STC.@MAT_NO, Integer)

                    CRSTR1.STR1.STRS.MAT1(MATNO).ConFunc.SPEC1 = SPEC1
                    CRSTR1.STR1.STRS.MAT1(MATNO).ConFunc.SETXML(STC)
                    CRSTR1.STR1.STRS.MAT1(MATNO).ConFunc.SUNIT = SUNIT
                    CRSTR1.STR1.STRS.MAT1(MATNO).CREEP_ELM = True
                    CRSTR1.STR1.STRS.MAT1(MATNO).DTimeI = 10000000000.0
                Next
                Dim STC1 As XElement
                Dim SGNI As Integer, MATNOI As Integer
                For Each STC1 In CDATXML.<クリープ解析>.<解析ステージ>
                    SGNI = STC1.<材料番号>.Count
                    For i As Integer = 0 To SGNI - 1
                        MATNOI = CType(STC1.<材料番号>(i).Value, Integer)
                        CRSTR1.STR1.STRS.MAT1(MATNOI).DTimeI = CType(STC1.@経過日, Double)
                        CRSTR1.STR1.STRS.MAT1(MATNOI).STNO = CType(STC1.@ST_NO, Double)
                    Next
                Next


                CRSTR1.RC_STAG()


                Call CRSTR1.MATOUT(CDATXML)


                ' Stage i - 1 runs from its 経過日 to stage i's, in steps of its 増分日; the last stage
                ' is only an end point. E.g. stages at days 0, 28 and 90 give runs 0→28 and 28→90,
                ' and a single stage gives no run.
                Dim KES_NO = CDATXML.<クリープ解析>.<解析ステージ>.Count
                Dim STC2 = CDATXML.<クリープ解析>.<解析ステージ>(KES_NO - 1)
                Dim STC3 As XElement
                For i As Integer = 1 To KES_NO - 1
                    STC3 = CDATXML.<クリープ解析>.<解析ステージ>(i - 1)
                    STC2 = CDATXML.<クリープ解析>.<解析ステージ>(i)
                    Console.WriteLine("架設Step" + STC3.@ST_NO.PadRight(6) + "   架設日時：" +
                                      STC3.@施工日時 + " からの計算を開始します")

                    Dim SPC1X As SPCX

                    ' A 拘束番号 that matches no SPC set keeps the previous stage's set.
                    For Each SPC1X In SPC_S
                        If SPC1X.SPC_NO = CType(STC3.@拘束番号, Double) Then
                            CRSTR1.STR1.SPCX1 = SPC1X
                            Exit For
                        End If
                    Next
                    ' This writes into ACONT1.StCase(0) itself, the same object held in CA.
                    If CRSTR1.STR1.CONT.DEFOLTO Then CRSTR1.STR1.CA.LOADNO(0) = CInt(STC3.@荷重番号)


                    ' From here LICOUNT holds a stage number, and a later linear control sizes and
                    ' numbers its cases from it.
                    LICOUNT = CInt(STC3.@ST_NO)  '### 追加分（2016.11.04）

                    CRSTR1.RC_YUKOUG(LICOUNT)

                    Dim GENTI_TIME = CType(STC3.@経過日, Double)
                    Dim NOWTIME = CType(STC2.@経過日, Double)
                    Dim ZOUBUNTIME = CType(STC3.@増分日, Double)
                    CRSTR1.RUN_CREEP(LICOUNT, GENTI_TIME, NOWTIME, ZOUBUNTIME)


                Next
                Console.WriteLine("架設Step" + STC2.@ST_NO.PadRight(6) + "    架設日時：" +
                                  STC2.@施工日時 + " まで計算が完了しました")
            ElseIf ACONT1.AnaTYPE = "非線形解析" Then

                System.Console.WriteLine(SoftVer)

                Dim NSTR1 As New NO_STR
                NSTR1.XMLDATA = PLOTXML ' DTだけにxノードを配下に戻してある
                NSTR1.STR1.CONT = ACONT1.NoCONT
                NSTR1.STR1.LOADS = LOAD_S
                ' NSTR1 is reused across cases, so a case whose structure or SPC number matches
                ' nothing keeps the previous case's object.
                For Each STP In ACONT1.StCase
                    For Each STR1X In STR_S
                        If STR1X.STR_NO = STP.ST_NO Then
                            NSTR1.STR1.STRS = STR1X
                            Exit For
                        End If
                    Next
                    For Each SPC1X In SPC_S
                        If SPC1X.SPC_NO = STP.SPC_NO Then
                            NSTR1.STR1.SPCX1 = SPC1X
                            Exit For
                        End If
                    Next

                    NSTR1.STR1.CA = STP
                    NSTR1.RUN01(IOUT)


                Next
            End If
        Next


    End Sub

End Class
