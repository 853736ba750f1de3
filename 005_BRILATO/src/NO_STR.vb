' Runs a step-by-step time-history solution of the model held in STR1 and writes results as it
' goes. RUN01 advances time by CONT.dT for MAXCALC steps and calls DASETUCALC for each step. It
' then writes either text through a file number or one XML file per step, and appends a row to
' each PLOT text file. DASETUCALC rebuilds loads through dForceSET and iterates until the residual
' norm falls below SYUSOKU1 or MAXSYU passes are done, optionally steering the time increment so a
' node value hits a target. It finishes by updating rates (UNSET), spring offsets (IDoUKohka) and
' the stored axial forces (NFSET1) that the next step reads. The setup calls run only on step 1,
' so steps must start at 1.
Imports System.IO

Public Class NO_STR


    ''' <summary>
    ''' When set, each PLOT child defines one plot file. Nothing skips plotting entirely.
    ''' </summary>
    Public XMLDATA As XElement
    Public STR1 As New LI_STR
    ''' <summary>
    ''' Number of times the snap target has been halved. It survives across steps, so the next step
    ''' starts from DLL_SNAP divided by 2^ICOTYOU.
    ''' </summary>
    Private ICOTYOU As Integer = 0
    ''' <summary>
    ''' Iteration count of the previous converged step mod 10. A value from 1 to 5 lets ICOTYOU drop
    ''' by one at the next snap step.
    ''' </summary>
    Private ICOTYOUj As Integer = 0

    ''' <summary>
    ''' OFree is a file number for PrintLine output. -99 selects one XML snapshot per output step
    ''' instead.
    ''' </summary>
    Public Sub RUN01(ByVal OFree As Integer)
        STR1.SyokiGouseiSet()

        Dim ITime As Double
        ' With DLOAD0 = 1 the first step lands at time 0, otherwise at dT; e.g. dT = 0.01 gives 0,
        ' 0.01, … or 0.01, 0.02, ….
        If STR1.CONT.DLOAD0 = 1 Then
            ITime = -STR1.CONT.dT
        Else
            ITime = 0
        End If
        For I As Integer = 1 To STR1.CONT.MAXCALC
            ITime += STR1.CONT.dT
            ' A negative DynStart leaves DynRUN as already set. Otherwise dynamic terms switch on
            ' only once time passes DynStart.
            If STR1.CONT.DynStart >= 0 Then
                If ITime > STR1.CONT.DynStart Then STR1.CONT.DynRUN = 1 Else STR1.CONT.DynRUN = 0
            End If

            ' ITime is passed ByRef and may be moved by snap control, so later steps accumulate
            ' from the adjusted time.
            DASETUCALC(I, ITime)


            If I Mod STR1.CONT.PICH_OUT = 0 Or I >= STR1.CONT.Start_Stage_DB And I <= STR1.CONT.End_Stage_DB Then
                If (OFree <> -99) Then
                    PrintLine(OFree, " Time:" & ITime.ToString)
                    STR1.OUT1(OFree)
                Else

                    Dim X1 As New XElement("非線形解析")
                    X1.Add(New XElement("TIME", ITime))
                    STR1.OUTX(X1)

                    ' The step number replaces "OUT.xml" in the main output name, e.g. step 25
                    ' gives S000025.xml.
                    X1.Save(LANDATOR_Main.XOutFileName.ToString.Replace("OUT.xml", "S" & I.ToString("000000").Trim & ".xml"))
                End If

            End If

            If XMLDATA Is Nothing = False Then
                Dim Pname As String
                For Each xx As XElement In XMLDATA.Elements
                    If xx.Name = "PLOT" Then
                        Dim Pnum, icm As Integer
                        Dim node1 As Long
                        Dim Pyobi As Double()
                        Dim pNode() As Long
                        Dim NODE_Count As Integer

                        ' Each of these takes the text of the first matching child and converts it
                        ' implicitly.
                        Pnum = xx.Elements("PLOT番号").Value
                        node1 = xx.Elements("OUTPUT").Value

                        ' pNode holds one entry per 番号 child, in document order, and is passed to
                        ' OUTPLOT with node1.
                        NODE_Count = xx.Elements("番号").Count
                        ReDim pNode(NODE_Count - 1)
                        For icm = 0 To NODE_Count - 1
                            pNode(icm) = xx.Elements("番号")(icm).Value
                        Next

                        ' Step 1 creates or overwrites the file with a header. Later steps append
                        ' one row of time followed by the OUTPLOT values.
                        If I > 1 Then
                            ' Pnum 3, for example, turns "\OUT.xml" into "_PLOT03.txt".
                            Pname = LANDATOR_Main.XOutFileName.ToString.Replace("\OUT.xml", "_PLOT" & Pnum.ToString("00").Trim & ".txt")

                            ' The file is opened in append mode and closed again each step, so it
                            ' holds every row written so far.
                            Dim v As New StreamWriter(Pname, True, System.Text.Encoding.GetEncoding("Shift_JIS"))

                            Pyobi = STR1.OUTPLOT(node1, pNode)
                            v.Write("{0}", ITime)
                            For Each ch1 In Pyobi
                                v.Write(",{0}", ch1)
                            Next
                            v.WriteLine()
                            v.Close()
                        Else
                            Dim watas As Single
                            Dim kakos As Single
                            Dim jikus As Single
                            Dim taityu As String
                            Dim Xnm As String
                            Dim Xunit As String
                            Dim xs, xd, xp As Single
                            Dim xmoji As String
                            Dim ys, yd, yp As Single
                            Dim ywatas, ykakos, yjikus As Single
                            Dim yunit As String
                            taityu = xx.Elements("タイトル").Value
                            Xnm = xx.Elements("X軸名").Value
                            Xunit = xx.Elements("Y軸名").Value

                            ' The three 画像横 values, and likewise the other repeated children
                            ' below, are taken by position in document order.
                            xp = xx.Elements("画像横")(0).Value
                            xs = xx.Elements("画像横")(1).Value
                            xd = xx.Elements("画像横")(2).Value

                            yp = xx.Elements("画像縦")(0).Value
                            ys = xx.Elements("画像縦")(1).Value
                            yd = xx.Elements("画像縦")(2).Value

                            watas = xx.Elements("横軸メモリ")(0).Value
                            kakos = xx.Elements("横軸メモリ")(1).Value
                            jikus = xx.Elements("横軸メモリ")(2).Value
                            xmoji = xx.Elements("横軸メモリ")(3).Value

                            ywatas = xx.Elements("縦軸メモリ")(0).Value
                            ykakos = xx.Elements("縦軸メモリ")(1).Value
                            yjikus = xx.Elements("縦軸メモリ")(2).Value
                            yunit = xx.Elements("縦軸メモリ")(3).Value
                            Pname = LANDATOR_Main.XOutFileName.ToString.Replace("\OUT.xml", "_PLOT" & Pnum.ToString("00").Trim & ".txt")

                            ' False overwrites any existing file, so a new run starts the plot
                            ' afresh.
                            Dim v As New StreamWriter(Pname, False, System.Text.Encoding.GetEncoding("Shift_JIS"))

                            ' Header rows are: series count, title, axis names, two rows of three
                            ' image values, then two rows of four axis-scale values.
                            v.WriteLine("{0}", NODE_Count)
                            v.WriteLine(taityu)
                            v.WriteLine("{0},{1}", Xnm, Xunit)
                            v.WriteLine("{0},{1},{2}", xp, xs, xd)
                            v.WriteLine("{0},{1},{2}", yp, ys, yd)

                            v.WriteLine("{0},{1},{2},{3}", watas, kakos, jikus, xmoji)
                            v.WriteLine("{0},{1},{2},{3}", ywatas, ykakos, yjikus, yunit)
                            ' With several series, the header adds MAXCALC and the count, one line
                            ' per 線種, and a "time,…" heading built from データ名. A single series
                            ' writes only MAXCALC.
                            If NODE_Count > 1 Then
                                v.WriteLine("{0},{1}", STR1.CONT.MAXCALC, NODE_Count)
                                For Each ch1 As XElement In xx.Elements("線種")
                                    v.WriteLine("{0}", ch1.Value)
                                Next

                                v.Write("time")
                                For Each ch1 As XElement In xx.Elements("データ名")
                                    v.Write(",{0}", ch1.Value)

                                Next
                                v.WriteLine()
                            Else
                                v.WriteLine("{0}", STR1.CONT.MAXCALC)
                            End If

                            ' The first data row is written at step 1 as well, right after the
                            ' header.
                            Pyobi = STR1.OUTPLOT(node1, pNode)
                            v.Write("{0}", ITime)
                            For Each ch1 In Pyobi
                                v.Write(",{0}", ch1)
                            Next
                            v.WriteLine()
                            v.Close()
                        End If


                    End If
                Next
            End If

        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the full load vector for time ITime. It runs once per step and again each time snap
    ''' control moves the time.
    ''' </summary>
    Public Sub dForceSET(ByVal ITime As Double)

        STR1.NODT.TFUF0Set()
        For I As Integer = 1 To STR1.CA.LOADNO.Count '荷重マトリクスＰ（荷重ベクトル）
            Dim lnx As Integer
            Dim LNO As Integer
            LNO = STR1.CA.LOADNO.Item(I - 1)

            ' Each load's factor is the value at ITime of the function mapped from its load case.
            ' When lnx is negative, LOADBai keeps its previous value.
            lnx = STR1.CONT.LCase.IndexOf(LNO)

            '非数の対策
            lnx = STR1.CONT.LoadFuncNO(lnx)
            Dim HH = From p In STR1.CONT.BANEFUNC Where p.ID = lnx Select p
            If lnx >= 0 Then
                STR1.CA.LOADBai(I - 1) = HH(0).Yout(ITime)
            End If
        Next

        ' The contributions are cleared and reassembled in a fixed order, and MPC_F_CALC runs
        ' last, after all of them are set.
        STR1.DBEAMclear()
        STR1.SPCDSET()

        STR1.FORCESET() '荷重マトリクスＰ（荷重ベクトル）	
        STR1.TEMPRBSET() '熱荷重

        STR1.DBEAMSET()
        STR1.GRAVSET()

        STR1.MPC_F_CALC()
    End Sub
    ''' <summary>
    ''' Solves one time step. ITime is ByRef because snap control can shift it, and RUN01 keeps the
    ''' shifted value.
    ''' </summary>
    Public Sub DASETUCALC(ByVal IStep As Integer, ByRef ITime As Double)
        ' One-time setup whose results stay in STR1 for every later step.
        If (IStep = 1) Then
            STR1.INDCALC() ''次段でCACULを呼び出している
            STR1.BCCALC()
            STR1.RBE2CALC()
            STR1.NODT.SyuKuSyouINDX()
            STR1.CALC12()

        End If

        STR1.NODT.TFUDU0Set()

        STR1.KK.VClear()


        dForceSET(ITime)


        ' Both branches apply the SPCSPCT prescribed motions. Only dynamic runs add NUtoEUatSET
        ' here and KANSEIRYOKU below.
        If STR1.CONT.DynRUN = 1 Then
            If STR1.CONT.SPCSPCT.Count >= 1 Then
                SPC_SPCT_SET(ITime)
            End If
            STR1.NUtoEUatSET()
        Else

            If STR1.CONT.SPCSPCT.Count >= 1 Then
                SPC_SPCT_SET(ITime)
            End If
        End If
        STR1.CALC_EU1()
        STR1.CALC_RR(0)                'Rを求める

        If STR1.CONT.DynRUN = 1 Then STR1.KANSEIRYOKU()

        Dim QNOT As Double
        STR1.CALC_V(QNOT)               'Ｑｘ（ｋ）をＱｘ(ｋ-1)
        'V ←R
        ' V ←R-Q
        'Q←R
        'V←-BcV
        ' BcV←0
        STR1.CALC2()

        STR1.KK.BCSKY()
        Dim KDT As Double
        Dim SURYO As Double
        SURYO = 0
        ' Movex keeps the step's starting time so a halved retry can restart from it.
        Dim Movex As Double = ITime
        Dim DT1 As Double
        Dim SKEI, SKEI0 As Double

        Dim LNODE1 As Integer
        ' Snap control is active when NOD_SNAP > 0 and time is past TIME_SNAP. Setting TIME_SNAP
        ' to -999990 keeps the condition true for any later time.
        If STR1.CONT.NOD_SNAP > 0 And ITime > STR1.CONT.TIME_SNAP Then
            LNODE1 = STR1.CONT.NOD_SNAP
            ' With 99999, KDT takes DT1's sign. For example, DLL_SNAP = 0.02 with ICOTYOU = 2
            ' gives ±0.005, matching DT1.
            If STR1.CONT.NOD_SNAP = 99999 Then
                DT1 = STR1.NOD_VECTOR_max(LNODE1, STR1.CONT.Fre_SNAP)
                ' A fast previous convergence (1 to 5 passes) lowers the halving count by one,
                ' clamped at zero.
                If ICOTYOUj < 6 And ICOTYOUj <> 0 Then ICOTYOU -= 1
                If ICOTYOU < 0 Then ICOTYOU = 0
                If STR1.CONT.DLL_SNAP * DT1 > 0 Then
                    KDT = STR1.CONT.DLL_SNAP / (2 ^ ICOTYOU)
                Else
                    KDT = -STR1.CONT.DLL_SNAP / (2 ^ ICOTYOU)
                End If

            Else
                KDT = STR1.CONT.DLL_SNAP
                DT1 = STR1.NOD_VECTOR(LNODE1, STR1.CONT.Fre_SNAP)

            End If
            STR1.KK.VBK_SET()
            ' Under snap control the convergence tolerance is capped at SYU_SNAP, and the cap
            ' persists.
            If STR1.CONT.SYUSOKU1 > STR1.CONT.SYU_SNAP Then STR1.CONT.SYUSOKU1 = STR1.CONT.SYU_SNAP
            SKEI0 = DT1
            SKEI = 0
            ' SURYO scales the stored vector so the node value reaches KDT; e.g. KDT = 0.005 and
            ' DT1 = 0.004 give 0.25, and time advances 0.25·dT. A zero DT1 yields an infinite or
            ' NaN scale.
            SURYO = (KDT - SKEI0 - SKEI) / DT1

            ITime = ITime + SURYO * STR1.CONT.dT

            dForceSET(ITime)
            STR1.KK.VpAxVBK(SURYO)

            SKEI0 = STR1.NOD_VECTOR(LNODE1, STR1.CONT.Fre_SNAP)
            STR1.CONT.TIME_SNAP = 0
            STR1.CALC_EU2_KAKUNOU(0)

        End If
        Dim SYUSOKU As Double

        ' Each pass updates displacements, element strains, nonlinear stiffnesses and, when
        ' LageDISP = 1, the node coordinates, then recomputes the residual.
        For ISYUSOKU As Integer = 1 To STR1.CONT.MAXSYU
            STR1.MPC_DU_CALC()
            STR1.TDISP()

            STR1.CALC_EU2()
            ZairyouHisenkei(ITime, STR1.CONT)
            If STR1.CONT.LageDISP = 1 Then LaDISP_Set()
            STR1.CALC_RR(1)
            STR1.CALC_V(SYUSOKU)
            ' The square root of CALC_V's output is the norm compared with SYUSOKU1.
            SYUSOKU = Math.Sqrt(SYUSOKU)

            ' A NaN or infinite norm shows a message and ends the whole process through End.
            If Double.IsNaN(SYUSOKU) Then
                MsgBox("　非数が発生しましたので　計算を終了します")
                End
            End If

            If Double.IsInfinity(SYUSOKU) Then
                MsgBox("　数の無限大が発生しましたので　計算を終了します")
                End
            End If


            ' The loop exits on convergence or at MAXSYU, and a result at MAXSYU is accepted
            ' either way. For example, 13 passes store ICOTYOUj = 3, and 10 or more passes keep
            ' snap active for the next step.
            If (SYUSOKU < STR1.CONT.SYUSOKU1 Or ISYUSOKU >= STR1.CONT.MAXSYU) Then
                Console.WriteLine(ICOTYOU.ToString.Trim)

                Console.WriteLine("回数：" & IStep.ToString & " 　Δ:" & SYUSOKU.ToString("#.######") & " : " & LANDATOR_Main.SoftVer)
                If ISYUSOKU >= 10 Then STR1.CONT.TIME_SNAP = -999990
                ICOTYOUj = ISYUSOKU Mod 10

                Exit For

            End If
            Console.Write(ICOTYOU.ToString.Trim)
            STR1.KK.KoTaIDaINyu()


            STR1.MPC_DU_CALC()
            ' Within an iteration, every tenth pass or a negative time halves KDT and restarts
            ' from Movex. Otherwise a correction pushes the node value toward KDT.
            If STR1.CONT.NOD_SNAP > 0 And ITime > STR1.CONT.TIME_SNAP Then 'ダイナミックスナップ
                STR1.CONT.TIME_SNAP = -999990

                If (ISYUSOKU Mod 10 = 0 Or ITime < 0) Then
                    ICOTYOU += 1
                    ' For example, KDT 0.005 becomes 0.0025 and ICOTYOU rises by one, so following
                    ' steps also start from the smaller target.
                    KDT = KDT / 2
                    SKEI0 = DT1
                    SKEI = 0
                    SURYO = (KDT - SKEI0 - SKEI) / DT1

                    ITime = Movex + SURYO * STR1.CONT.dT

                    dForceSET(ITime)
                    STR1.KK.VpAxVBK_YARINAOSI(SURYO)

                    SKEI0 = STR1.NOD_VECTOR(LNODE1, STR1.CONT.Fre_SNAP)
                    STR1.TDISP_YaRiNaOSi()
                    STR1.CALC_EU2_KAKUNOU(1)

                Else

                    ' SKEI is this pass's node change and SKEI0 the accumulated change, so SURYO
                    ' is the fraction of DT1 still missing from KDT.
                    SKEI = STR1.NOD_VECTOR(LNODE1, STR1.CONT.Fre_SNAP)
                    SURYO = (KDT - SKEI0 - SKEI) / DT1
                    ITime = ITime + SURYO * STR1.CONT.dT

                    dForceSET(ITime)

                    STR1.KK.VpAxVBK(SURYO)

                    SKEI0 = SKEI0 + STR1.NOD_VECTOR(LNODE1, STR1.CONT.Fre_SNAP)

                End If
            End If

        Next

        ' The state updates run only after the iteration loop ends, using the final displacements.
        UNSET(STR1.CONT.BetaR, STR1.CONT.Delta, STR1.CONT.dT)

        IDoUKohka(STR1.CONT)
        NFSET1(STR1.CONT)
        Console.WriteLine("Time:" & ITime.ToString & " :" & CStr(Now))
    End Sub
#Region " 時刻歴計算時の増分ループを抜けた後の処理"
    ''' <summary>
    ''' Applies the incremental Newmark update to each free entry. With DT = 0.01, BetaR = 0.25,
    ''' Delta = 0.5, zero Ud and Udd, and a displacement increment of 1e-5, the acceleration rises
    ''' by 0.4 and the velocity by 0.002.
    ''' </summary>
    Public Sub UNSET(ByVal BetaR As Double, ByVal Delta As Double, ByVal DT As Double)
        Dim a As Double
        Dim newudd, newud As Double

        For cnt As Integer = 1 To STR1.NODT.NMATMAX
            ' Entries with BC = 1 are skipped entirely. In static runs the free entries only have
            ' UN set to U.
            If STR1.NODT.TFU(cnt).BC <> 1 Then
                a = STR1.NODT.TFU(cnt).U - STR1.NODT.TFU(cnt).UN
                STR1.NODT.TFU(cnt).UN = STR1.NODT.TFU(cnt).U

                If STR1.CONT.DynRUN = 1 Then

                    newudd = (a - DT * STR1.NODT.TFU(cnt).Ud - 0.5 * DT ^ 2 * STR1.NODT.TFU(cnt).Udd) / (BetaR * DT ^ 2)
                    newud = (STR1.NODT.TFU(cnt).Udd + Delta * newudd) * DT
                    STR1.NODT.TFU(cnt).Ud = STR1.NODT.TFU(cnt).Ud + newud
                    STR1.NODT.TFU(cnt).Udd = STR1.NODT.TFU(cnt).Udd + newudd
                End If
            End If
        Next
    End Sub
#End Region


    ''' <summary>
    ''' Recomputes each CBUSH/CBAR component stiffness from the relative displacement X2 = U(INO+6)
    ''' − U(INO). FUNCNO is read at indices 1 to 6, so the table must have at least 7 entries.
    ''' </summary>
    Public Sub ZairyouHisenkei(ByVal ITIME As Double, ByVal C1 As CalcCont)

        Dim INO As Integer
        Dim FO As ELM
        Dim ICAL As Integer
        Dim FUNCNO() As Integer
        Dim J As Integer
        Dim X2, X3, DX, Ydash As Double
        For Each FO In STR1.STRS.ELM_Hash.Values
            If FO.ETYPE = "CBUSH" Or FO.ETYPE = "CBAR" Then  '' '非線形バネ・弾塑性要素

                If C1.PBUSH_Has.ContainsKey(FO.PRO_NO) Then
                    FUNCNO = CType(C1.PBUSH_Has.Item(FO.PRO_NO), Integer())
                    FO.TEU.KeqK0()
                    For INO = 1 To 6
                        If FUNCNO(INO) > 0 Then
                            ICAL = -1
                            For J = 1 To C1.BANEFUNC.Count
                                ' No early exit, so the last BANEFUNC with a matching ID wins.
                                If C1.BANEFUNC.Item(J - 1).ID = FUNCNO(INO) Then ICAL = J - 1
                            Next

                            If ICAL > -1 Then
                                X2 = FO.TEU.U(INO + 6) - FO.TEU.U(INO)

                                ' Only CBUSH stiffnesses change. CBAR elements get just the KeqK0
                                ' call.
                                If FO.ETYPE = "CBUSH" Then
                                    If C1.NFUNC_Has.ContainsKey(FUNCNO(INO)) Then
                                        ' When an NFUNC entry exists it sets K from the stored
                                        ' force NNN, and the NP = 5 branch then uses that K.
                                        FO.TEU.K(INO) = C1.NHendou(FUNCNO(INO), CType(C1.NFUNC_Has(FUNCNO(INO)), XElement), FO.TEU.NNN)
                                    End If
                                    ' The part of X2 not carried elastically becomes Up, split
                                    ' half to each end. For example, X2 = 0.01, Ydash = 50 and K =
                                    ' 10000 give DX = 0.005 and Up values of ±0.0025.
                                    If C1.BANEFUNC.Item(ICAL).NP = 5 Then '' lezi
                                        Ydash = C1.BANEFUNC.Item(ICAL).Yout(X2 - FO.TEU.X0(INO)) + FO.TEU.Y0(INO)
                                        DX = X2 - Ydash / FO.TEU.K(INO)
                                        FO.TEU.Up(INO) = +DX / 2
                                        FO.TEU.Up(INO + 6) = -DX / 2
                                    Else
                                        ' The secant stiffness Yout(X2)/X2 uses a floor X3 for
                                        ' near-zero displacement. X2 = 0 evaluates
                                        ' Yout(1e-20)/1e-20, or 1e-10 when IHOK = 6.
                                        If (C1.BANEFUNC.Item(ICAL).IHOK = 6) Then
                                            X3 = 1.0E-10
                                        Else
                                            X3 = 1.0E-20
                                        End If
                                        If Math.Abs(X2) > X3 Then
                                            FO.TEU.K(INO) = C1.BANEFUNC.Item(ICAL).Yout(X2) / X2
                                        Else
                                            FO.TEU.K(INO) = C1.BANEFUNC.Item(ICAL).Yout(X3) / X3
                                        End If
                                    End If
                                End If


                            End If
                        End If

                    Next
                End If

                ' Time functions multiply each CBUSH component K by its function value at ITIME.
                If C1.TimeFUNC_Has.ContainsKey(FO.PRO_NO) Then
                    FUNCNO = CType(C1.TimeFUNC_Has.Item(FO.PRO_NO), Integer())
                    FO.TEU.KeqK0()
                    For INO = 1 To 6
                        If FUNCNO(INO) > 0 Then
                            ICAL = -1
                            For J = 1 To C1.BANEFUNC.Count
                                If C1.BANEFUNC.Item(J - 1).ID = FUNCNO(INO) Then ICAL = J - 1
                            Next

                            If ICAL > -1 Then
                                If FO.ETYPE = "CBUSH" Then
                                    FO.TEU.K(INO) = FO.TEU.K(INO) * C1.BANEFUNC.Item(ICAL).Yout(ITIME)
                                End If
                            End If
                        End If

                    Next
                End If
            End If
        Next


    End Sub

    ''' <summary>
    ''' After a step, moves the NP = 5 spring origin (X0, Y0) when the offset displacement leaves
    ''' the X(2)..X(4) range.
    ''' </summary>
    Public Sub IDoUKohka(ByVal C1 As CalcCont)
        Dim INO As Integer
        Dim FO As ELM
        Dim ICAL As Integer
        Dim FUNCNO() As Integer
        Dim J As Integer
        Dim X2, X3, DX, Ydash As Double
        For Each FO In STR1.STRS.ELM_Hash.Values
            If FO.ETYPE = "CBUSH" Or FO.ETYPE = "CBAR" Then  '' '非線形バネ・弾塑性要素

                If C1.PBUSH_Has.ContainsKey(FO.PRO_NO) Then
                    FUNCNO = CType(C1.PBUSH_Has.Item(FO.PRO_NO), Integer())
                    For INO = 1 To 6
                        If FUNCNO(INO) > 0 Then
                            ICAL = -1
                            For J = 1 To C1.BANEFUNC.Count
                                If C1.BANEFUNC.Item(J - 1).ID = FUNCNO(INO) Then ICAL = J - 1
                            Next
                            If ICAL > -1 Then
                                X2 = FO.TEU.U(INO + 6) - FO.TEU.U(INO)

                                If FO.ETYPE = "CBUSH" Then

                                    If C1.BANEFUNC.Item(ICAL).NP = 5 Then '' lezi

                                        X3 = X2 - FO.TEU.X0(INO)

                                        ' For example, with X(4) = 0.01 and X3 = 0.015, X0 grows
                                        ' by 0.005 and Y0 by Yout(0.015) − Y(4). Inside the range
                                        ' nothing changes.
                                        If X3 > C1.BANEFUNC.Item(ICAL).X(4) Then
                                            DX = X3 - C1.BANEFUNC.Item(ICAL).X(4)
                                            Ydash = C1.BANEFUNC.Item(ICAL).Yout(X3) - C1.BANEFUNC.Item(ICAL).Y(4)
                                        ElseIf X3 < C1.BANEFUNC.Item(ICAL).X(2) Then
                                            DX = X3 - C1.BANEFUNC.Item(ICAL).X(2)
                                            Ydash = C1.BANEFUNC.Item(ICAL).Yout(X3) - C1.BANEFUNC.Item(ICAL).Y(2)
                                        Else
                                            DX = 0
                                            Ydash = 0
                                        End If
                                        FO.TEU.X0(INO) = FO.TEU.X0(INO) + DX
                                        FO.TEU.Y0(INO) = FO.TEU.Y0(INO) + Ydash
                                    End If
                                End If


                            End If
                        End If

                    Next
                End If

            End If
        Next


    End Sub
    ''' <summary>
    ''' Stores the negated ForceMNSm value at index 1 in NNN for each CBUSH, but only when NFUNC
    ''' functions exist. NHendou reads it in the next step.
    ''' </summary>
    Public Sub NFSET1(ByVal C1 As CalcCont)

        Dim S1() As Double
        If C1.NFUNC_Has.Count > 0 Then
            For Each FO As ELM In STR1.STRS.ELM_Hash.Values
                If FO.ETYPE = "CBUSH" Then  '' '非線形バネ・弾塑性要素
                    S1 = STR1.ForceMNSm(FO)
                    FO.TEU.NNN = -S1(1)

                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Moves every grid to its reference position plus the current U for directions FN 1 to 3. Each
    ''' call rebuilds from X0/Y0/Z0, so repeated calls do not accumulate.
    ''' </summary>
    Public Sub LaDISP_Set()
        Dim MT As MATINDX
        Dim IMAT As Integer
        For Each GG As GRID In STR1.STRS.GRID_Hash.Values
            MT.No = GG.G_NO
            MT.FN = 1
            IMAT = CInt(STR1.NODT.MATIND.Item(MT))
            GG.X = GG.X0 + STR1.NODT.TFU(IMAT).U

            MT.FN = 2
            IMAT = CInt(STR1.NODT.MATIND.Item(MT))
            GG.Y = GG.Y0 + STR1.NODT.TFU(IMAT).U

            MT.FN = 3
            IMAT = CInt(STR1.NODT.MATIND.Item(MT))
            GG.Z = GG.Z0 + STR1.NODT.TFU(IMAT).U

        Next
    End Sub

    ''' <summary>
    ''' Evaluates the three functions at ITIME and sets them as the prescribed value and the two
    ''' rate values. NOD and FRE are read at the same index, so they must have equal lengths.
    ''' </summary>
    Public Sub SPC_SPCT_SET(ByVal ITIME As Double)
        Dim SPC As SPCSpectrum
        Dim VU, VUd, VUdd As Double

        For Each SPC In STR1.CONT.SPCSPCT
            VU = SPC.FU.Yout(ITIME)
            VUd = SPC.FUd.Yout(ITIME)
            VUdd = SPC.FUdd.Yout(ITIME)

            For I As Integer = 1 To SPC.NOD.Count
                STR1.NODT.SPCD_SET(SPC.NOD.Item(I - 1), SPC.FRE.Item(I - 1), VU)
                STR1.NODT.INT_V_SET(SPC.NOD.Item(I - 1), SPC.FRE.Item(I - 1), VUd)
                STR1.NODT.INT_Vd_SET(SPC.NOD.Item(I - 1), SPC.FRE.Item(I - 1), VUdd)
            Next
        Next


    End Sub

End Class
