Option Strict Off
Imports System.Xml
Imports System.Xml.Linq
Imports System.IO
Imports System.Text

Public Class CR_STR

    Structure CTIME
        Dim DTime1 As Double
        Dim Steg1 As Integer
        Dim DStep As Double

    End Structure

    Public STR1 As New LI_STR
    Public XMLDATA As XElement
    Private DTIME As New List(Of CTIME)


    Public Sub RUN_CREEP(ByVal STNO As Integer, ByVal TIME_ST As Double, ByVal TIME_EN As Double, ByVal TSTEP As Double)
        Dim CR1 As New CreepClass1
        Dim CDAT As XElement = <ROOT></ROOT>
        Dim DTime1 As CTIME

        Dim XOUT1 As XElement
        Dim XOUT2 As XElement

        Dim ITIME As Double
        Dim ISTEP As Integer
        ISTEP = 1

        ITIME = TIME_ST - TSTEP / 2.0#
        Do
            ITIME = ITIME + TSTEP

            Console.WriteLine("Time =" + CStr(ITIME) + " 日")

            For Each MAT1 As MAT1 In STR1.STRS.MAT1_Hash.Values
                If MAT1.CREEP_ELM Then
                    If STNO >= MAT1.STNO Then
                        Dim DT As Double
                        DT = ITIME - MAT1.DTimeI
                        MAT1.EC = MAT1.ConFunc.EC(DT, TSTEP)
                    Else
                        MAT1.EC = MAT1.ConFunc.EC(-10.0#, 0.0#)
                    End If
                End If
            Next

            STR1.NODT.TFUF0Set()
            STR1.EMclear()
            STR1.DBEAMclear()

            STR1.NODT.CREEP0SET()

            DBEAMSET_EC1(STNO, ITIME, TSTEP, DTIME)
            DBEAMSETCreep1(STNO, ITIME, TSTEP, DTIME)

            Call DBEAMSET_SH(ITIME + TSTEP / 2.0#)

            Call CreepRUN(ISTEP, ITIME)

            STR1.ELM_DISPADD(STNO)

            DTime1.DTime1 = ITIME
            DTime1.Steg1 = STNO
            DTime1.DStep = TSTEP
            DTIME.Add(DTime1)

            XOUT1 = New XElement("クリープ解析", New XAttribute("ST_NO", STNO), New XAttribute("経過日数", ITIME))


            STR1.OUTX(XOUT1)
            OUTXCreep(ITIME, XOUT1)


            Dim Fn1 As String

            Fn1 = LANDATOR_Main.XOutFileName.ToString.Replace("OUT.xml", "S" + STNO.ToString("00_").Trim + ITIME.ToString("000000.00").Trim + ".xml")

            XOUT1.Save(Fn1)

            XOUT2 = New XElement("OUTFILE", New XAttribute("Time", ITIME + TSTEP / 2.0))
            XOUT2.Add(New XElement("XML", Fn1))

            FOUT.Add(XOUT2)
            FOUT.Save(LANDATOR_Main.XOutFileName.ToString.Replace("OUT.xml", "FOUT.xml"))

            ISTEP = ISTEP + 1

        Loop Until ITIME + TSTEP / 2.0# + 0.00001 >= TIME_EN

    End Sub

    Public Sub DBEAMSET_EC1(ByVal ISTEP As Integer, _
          ByVal T1 As Double, _
          ByVal TSTEP As Double, _
          ByVal DTIME As List(Of CTIME))


        Dim I As Integer
        Dim J As Integer
        Dim MATN1 As Integer
        Dim EECT, EECT2, DT2, DTSTEP As Double


        For Each ELM1 As ELM In STR1.STRS.ELM_Hash.Values

            If ELM1.CREEP_ELM Then
                If ELM1.StepNO <= ISTEP Then
                    If ELM1.ETYPE = "CBAR" Then
                        Dim CBAR1 As PBAR
                        CBAR1 = STR1.STRS.PBAR(ELM1.PRO_NO)
                        MATN1 = CBAR1.MAT_NO

                    ElseIf ELM1.ETYPE = "CQUAD4" Then
                        Dim QUAD1 As PSHELL
                        QUAD1 = STR1.STRS.PSHELL(ELM1.PRO_NO)
                        MATN1 = QUAD1.MAT_NO

                    Else
                        MsgBox(ELM1.ETYPE + "ここタイプは、初期変位未対応")
                    End If

                    Dim MAT1 As MAT1

                    MAT1 = STR1.STRS.MAT1(MATN1)

                    J = 0

                    For I = 1 To ELM1.GN.Count * ELM1.IFREE
                        ELM1.TEU.Up(I) = 0.0#
                    Next
                    For Each DTime1 As CTIME In DTIME
                        If DTime1.Steg1 >= ELM1.StepNO Then
                            DT2 = DTime1.DTime1
                            DTSTEP = DTime1.DStep
                            Dim EU11(), EU12() As Double
                            EU12 = ELM1.TEU.STEPUe(J).Clone
                            If J = 0 Then
                                EU11 = ELM1.TEU.STEPUe(J).Clone
                                Array.Clear(EU11, 0, EU11.Count)
                            Else
                                EU11 = ELM1.TEU.STEPUe(J - 1).Clone
                            End If
                            EECT2 = T1 - MAT1.DTimeI
                            EECT = DT2 - MAT1.DTimeI
                            For I = 1 To ELM1.GN.Count * ELM1.IFREE
                                ELM1.TEU.Up(I) = ELM1.TEU.Up(I) - (EU12(I) - EU11(I)) * _
                                    (1.0# - MAT1.ConFunc.EC(EECT, DTSTEP) / MAT1.ConFunc.EC(EECT2, TSTEP))
                            Next

                            J += 1

                        End If


                    Next
                End If
            End If

        Next
    End Sub
    Public Sub DBEAMSET_SH(ByVal T As Double)
        Dim MATNO As Integer
        Dim CT1 As Double
        For Each ELM1 As ELM In STR1.STRS.ELM_Hash.Values
            If ELM1.ETYPE = "CBAR" Then
                Dim CBAR1 As PBAR
                CBAR1 = STR1.STRS.PBAR(ELM1.PRO_NO)
                MATNO = CBAR1.MAT_NO
            ElseIf ELM1.ETYPE = "CQUAD4" Then
                Dim QUAD1 As PSHELL
                QUAD1 = STR1.STRS.PSHELL(ELM1.PRO_NO)
                MATNO = QUAD1.MAT_NO
            End If

            Dim MAT1 As MAT1
            MAT1 = STR1.STRS.MAT1(MATNO)
            If MAT1.CREEP_ELM Then
                CT1 = T - MAT1.DTimeI
                If CT1 > 0.0001 Then
                    If ELM1.ETYPE = "CBAR" Then
                        Dim SH1 As Double
                        SH1 = STR1.LSPAN(ELM1.GN(0), ELM1.GN(1)) * MAT1.ConFunc.SH(CT1)
                        ELM1.CBAR.SDisp(1) -= SH1 / 2.0#
                        ELM1.CBAR.SDisp(7) += SH1 / 2.0#
                    ElseIf ELM1.ETYPE = "CQUAD4" Then
                        Dim OSD1 As New QUAD4Class
                        OSD1.NOD1 = STR1.STRS(ELM1.GN(0))
                        OSD1.NOD2 = STR1.STRS(ELM1.GN(1))
                        OSD1.NOD3 = STR1.STRS(ELM1.GN(2))
                        OSD1.NOD4 = STR1.STRS(ELM1.GN(3))
                        OSD1.CalcXCYCTT()

                        Dim CXC As Double
                        Dim CYC As Double

                        CXC = 0.0#
                        CYC = 0.0#
                        For I As Integer = 1 To 4
                            CXC = CXC + OSD1.XC(I) / 4.0#
                            CYC = CYC + OSD1.YC(I) / 4.0#
                        Next
                        For I As Integer = 0 To 3
                            Dim SHX As Double
                            Dim SHY As Double
                            SHX = MAT1.ConFunc.SH(CT1) * (OSD1.XC(I + 1) - CXC)
                            SHY = MAT1.ConFunc.SH(CT1) * (OSD1.YC(I + 1) - CYC)
                            ELM1.CQUAD4.SDisp(I * 6 + 1) += SHX
                            ELM1.CQUAD4.SDisp(I * 6 + 2) += SHY

                        Next
                    End If

                End If


            End If
        Next
    End Sub

    Public Sub RC_STAG()

        Dim DM As Integer

        For Each ELM1 As ELM In STR1.STRS.ELM_Hash.Values
            If ELM1.E_NO > 50000000 Then
                Dim PRONO As Integer
                PRONO = ELM1.PRO_NO - 50000000
                If ELM1.ETYPE = "CBAR" Then
                    Dim CBAR1 As PBAR
                    CBAR1 = STR1.STRS.PBAR(PRONO)
                    DM = CBAR1.MAT_NO
                ElseIf ELM1.ETYPE = "CQUAD4" Then
                    Dim QUAD1 As PSHELL
                    QUAD1 = STR1.STRS.PSHELL(PRONO)
                    DM = QUAD1.MAT_NO
                End If

                Dim MAT1 As MAT1
                MAT1 = STR1.STRS.MAT1(DM)
                ELM1.StepNO = MAT1.STNO
                ELM1.DMY_ELM = True
                ELM1.DMY_ELM2 = True
                ELM1.CREEP_ELM = False
            Else

                Dim PRONO As Integer
                PRONO = ELM1.PRO_NO
                If ELM1.ETYPE = "CBAR" Then
                    Dim CBAR1 As PBAR
                    CBAR1 = STR1.STRS.PBAR(PRONO)
                    DM = CBAR1.MAT_NO
                ElseIf ELM1.ETYPE = "CQUAD4" Then
                    Dim QUAD1 As PSHELL
                    QUAD1 = STR1.STRS.PSHELL(PRONO)
                    DM = QUAD1.MAT_NO
                End If

                Dim MAT1 As MAT1
                MAT1 = STR1.STRS.MAT1(DM)
                ELM1.StepNO = MAT1.STNO
                ELM1.CREEP_ELM = MAT1.CREEP_ELM
            End If


        Next

    End Sub
    Public Sub RC_YUKOUG(ByVal ISTEP As Integer)

        For Each ELM1 As ELM In STR1.STRS.ELM_Hash.Values
            If ELM1.E_NO > 50000000 Then
                If ELM1.StepNO <= ISTEP Then
                    ELM1.DMY_ELM = False
                    ELM1.DMY_ELM2 = False
                End If
            End If
        Next

    End Sub


    Public Sub DBEAMSETCreep1(ByVal ISTEP As Integer, _
         ByVal T1 As Double, _
         ByVal TSTEP As Double, _
         ByVal DTIME As List(Of CTIME))


        Dim I, J As Integer
        Dim EU11(), EU12() As Double


        Dim MATN As Integer
        Dim NG As Integer


        Dim DT2, DTSTEP, EECT, EECT2 As Double

        For Each ELM1 As ELM In STR1.STRS.ELM_Hash.Values
            If ELM1.CREEP_ELM Then
                If ELM1.StepNO <= ISTEP Then
                    NG = ELM1.GN.Count * ELM1.IFREE
                    If ELM1.ETYPE = "CBAR" Then
                        Dim PBAR1 As PBAR
                        PBAR1 = STR1.STRS.PBAR(ELM1.PRO_NO)
                        MATN = PBAR1.MAT_NO

                        For I = 1 To NG
                            ELM1.CBAR.SDisp(I) = 0.0#
                        Next
                    ElseIf ELM1.ETYPE = "CQUAD4" Then
                        Dim QUAD1 As PSHELL
                        QUAD1 = STR1.STRS.PSHELL(ELM1.PRO_NO)
                        MATN = QUAD1.MAT_NO
                        For I = 1 To NG
                            ELM1.CQUAD4.SDisp(I) = 0.0#
                        Next

                    Else
                        MsgBox(ELM1.ETYPE + "ここタイプは、初期変位未対応")
                    End If

                    Dim MAT1 As MAT1

                    MAT1 = STR1.STRS.MAT1(MATN)

                    J = 0

                    For Each DTime1 As CTIME In DTIME
                        If DTime1.Steg1 >= ELM1.StepNO Then

                            DT2 = DTime1.DTime1
                            DTSTEP = DTime1.DStep

                            EU12 = ELM1.TEU.STEPUe(J).Clone
                            If J = 0 Then
                                EU11 = ELM1.TEU.STEPUe(J).Clone
                                Array.Clear(EU11, 0, EU11.Count)
                            Else
                                EU11 = ELM1.TEU.STEPUe(J - 1).Clone
                            End If
                            EECT2 = T1 - MAT1.DTimeI
                            EECT = DT2 - MAT1.DTimeI
                            If ELM1.ETYPE = "CBAR" Then
                                For I = 1 To NG
                                    ELM1.CBAR.SDisp(I) = ELM1.CBAR.SDisp(I) - (EU12(I) - EU11(I)) * _
                                         (MAT1.ConFunc.EC(EECT, 0) / _
                                         MAT1.ConFunc.EC(28.0#, 0) * _
                                         (MAT1.ConFunc.Creep(EECT2 + TSTEP / 2, EECT) - _
                                          MAT1.ConFunc.Creep(EECT + DTSTEP / 2, EECT)))
                                Next
                            ElseIf ELM1.ETYPE = "CQUAD4" Then
                                For I = 1 To NG
                                    ELM1.CQUAD4.SDisp(I) = ELM1.CQUAD4.SDisp(I) - (EU12(I) - EU11(I)) * _
                                         (MAT1.ConFunc.EC(EECT, 0) / _
                                         MAT1.ConFunc.EC(28.0#, 0) * _
                                         (MAT1.ConFunc.Creep(EECT2 + TSTEP / 2, EECT) - _
                                          MAT1.ConFunc.Creep(EECT + DTSTEP / 2, EECT)))
                                Next
                            End If 'QUADCBAR

                            J += 1

                        End If
                    Next

                End If

            End If

        Next


    End Sub

    Public Sub CreepRUN(ByVal Step1 As Integer, ByVal ITIME As Double)

        STR1.SyokiGouseiSet()


        If Step1 = 1 Then
            STR1.INDCALC()
            STR1.BCCALC()
            STR1.RBE2CALC()
            STR1.NODT.SyuKuSyouINDX()
            STR1.CALC12()
        End If


        dForceSET(ITIME)
        STR1.CALC_EU1()
        STR1.CALC_RR(0)
        Dim DTTT As Double
        STR1.CALC_V(DTTT)
        STR1.CALC2()
        STR1.KK.BCSKY()

        STR1.MPC_DU_CALC()
        STR1.TDISP()
        STR1.CALC_EU2()
        STR1.CALC_RR(0)


        STR1.KK.VClear()

    End Sub

    Private FOUT As XElement = <出力履歴></出力履歴>

    Public Sub OUTXCreep(ByVal T As Double, ByRef XOUT1 As XElement)

        Dim I4 As Integer = 0

        Dim XR1, XRS As XElement
        XRS = New XElement("OUTELM")
        XRS.SetAttributeValue("TYPE1", "BAR")
        XRS.SetAttributeValue("TITLE", "Beam EC")
        XRS.SetAttributeValue("OUTNO", "70001")

        XRS.SetAttributeValue("COMP0", "70001")
        XRS.SetAttributeValue("COMP1", "70001")

        For Each ELM As ELM In STR1.STRS.ELM_Hash.Values
            If ELM.ETYPE = "CBAR" Or ELM.ETYPE = "CBUSH" Then

                Dim PROI As Integer

                PROI = ELM.PRO_NO
                Dim PBARI As Integer

                PBARI = STR1.STRS.PBAR(PROI).MAT_NO
                Dim MATI As MAT1

                MATI = STR1.STRS.MAT1(PBARI)

                If MATI.CREEP_ELM Then
                    XR1 = New XElement("V1")
                    XR1.SetAttributeValue("ElmNO", ELM.E_NO)
                    XR1.Value = MATI.E
                    XRS.Add(XR1)
                    I4 += 1
                End If
            End If

        Next
        If I4 > 0 Then
            XOUT1.Add(XRS)
        End If

        XRS = New XElement("OUTELM")
        XRS.SetAttributeValue("TYPE1", "QUAD")
        XRS.SetAttributeValue("TITLE", "QUAD EC")
        XRS.SetAttributeValue("OUTNO", "70002")
        I4 = 0

        For Each ELM As ELM In STR1.STRS.ELM_Hash.Values

            If ELM.ETYPE = "CQUAD4" Then

                Dim PROI As Integer

                PROI = ELM.PRO_NO
                Dim PSHELLI As Integer

                PSHELLI = STR1.STRS.PSHELL(PROI).MAT_NO
                Dim MATI As MAT1

                MATI = STR1.STRS.MAT1(PSHELLI)

                If MATI.CREEP_ELM Then
                    XR1 = New XElement("V1")
                    XR1.SetAttributeValue("ElmNO", ELM.E_NO)
                    XR1.Value = MATI.E
                    XRS.Add(XR1)
                    I4 += 1
                End If

            End If

        Next

        If I4 > 0 Then
            XOUT1.Add(XRS)
        End If

    End Sub

    Public Sub MATOUT(ByVal CDATXML As XElement)

        Dim FileName As String
        Dim J As Integer

        Dim STR As Integer
        STR = CDATXML.Elements("クリープ解析").Elements("解析ステージ").Count

        For Each XELML As XElement In _
      CDATXML.Elements("クリープ解析").Elements("コンクリート材料").Elements("環境条件")
            Dim MATN As Integer
            MATN = XELML.@MAT_NO
            FileName = LANDATOR_Main.XOutFileName.ToString.Replace("OUT.xml", _
                 "CMAT" + MATN.ToString.Trim + ".csv")


            Dim MAT1 As MAT1
            MAT1 = STR1.STRS.MAT1(MATN)


            Dim TDAT As Double
            Dim KEIK, ZOU As IEnumerable(Of Integer)

            KEIK = From A In CDATXML.Elements("クリープ解析").Elements("解析ステージ") _
                       Select CType(A.@経過日, Integer)
            ZOU = From A In CDATXML.Elements("クリープ解析").Elements("解析ステージ") _
                       Select CType(A.@増分日, Integer)

            Dim ILAST As Integer
            ILAST = KEIK.Count - 1

            If MAT1.STNO < 100000 Then
                Using SW As StreamWriter = New StreamWriter _
                   (FileName, False, System.Text.Encoding.GetEncoding("Shift_JIS"))

                    SW.Write("材料番号,")
                    SW.WriteLine(MATN.ToString())
                    SW.WriteLine(" ,  ,  , , , , クリープ係数")
                    SW.Write("Step , 施工日, Ti , EC , Ti+1/2 , 収縮 , ")
                    For J = MAT1.STNO To ILAST
                        SW.Write("載荷" + CStr(KEIK(J - 1) + ZOU(J - 1) / 2.0) + "日 , ")
                    Next
                    SW.WriteLine()

                    SW.WriteLine(" ,  , 0 ,0 ,0 ,0 ,0 ")
                    For I4 As Integer = 1 To STR - 1

                        Dim XELM1, XELM2 As XElement
                        Dim STNO1 As String
                        Dim TIME1, TIME2, DTT As Double
                        Dim DTIME As Double
                        Dim EC1 As Double
                        XELM1 = CDATXML.Elements("クリープ解析").Elements("解析ステージ")(I4 - 1)
                        XELM2 = CDATXML.Elements("クリープ解析").Elements("解析ステージ")(I4)


                        STNO1 = XELM1.@ST_NO
                        TIME2 = XELM1.@経過日
                        TIME1 = XELM2.@経過日
                        DTT = XELM1.@増分日
                        If MAT1.STNO <= CType(STNO1, Integer) Then
                            DTIME = TIME2
                            Do
                                SW.Write(STNO1 + ",")
                                SW.Write(CStr(DTIME) + ",")
                                EC1 = DTIME - MAT1.DTimeI + DTT / 2
                                SW.Write(CStr(EC1) + ",")
                                SW.Write(CStr(MAT1.ConFunc.EC(EC1, 0)) + ",")
                                EC1 = DTIME - MAT1.DTimeI + DTT
                                SW.Write(CStr(EC1) + ",")
                                SW.Write(CStr(MAT1.ConFunc.SH(EC1)) + ",")

                                For J = MAT1.STNO To ILAST
                                    TDAT = (KEIK(J - 1) - MAT1.DTimeI + ZOU(J - 1) / 2.0)
                                    SW.Write(CStr(MAT1.ConFunc.Creep(EC1, TDAT)) + ",")
                                Next

                                SW.WriteLine()
                                DTIME = DTIME + DTT
                                If DTIME >= TIME1 Then
                                    Exit Do
                                End If
                            Loop

                        End If


                    Next
                End Using
            End If
        Next

    End Sub

    Public Sub dForceSET(ByVal ITime As Double)
        Dim LFK As Integer
        STR1.NODT.TFUF0Set()
        If STR1.CONT.DEFOLTO = False Then
            For I1 As Integer = 1 To STR1.CA.LOADNO.Count
                Dim I2 As Integer
                I2 = STR1.CA.LOADNO(I1 - 1)
                LFK = STR1.CONT.LCase.IndexOf(I2)
                If LFK >= 0 Then
                    LFK = STR1.CONT.LoadFuncNO(LFK)
                    Dim HOKANTIME = From F1 In STR1.CONT.BANEFUNC Where F1.ID = LFK Select F1
                    If LFK >= 0 Then
                        STR1.CA.LOADBai(I1 - 1) = HOKANTIME(0).Yout(ITime)

                    End If

                End If
            Next I1

        End If

        STR1.SPCDSET()
        STR1.FORCESET()
        STR1.TEMPRBSET()
        STR1.DBEAMSET()
        STR1.GRAVSET()
        STR1.MPC_F_CALC()

    End Sub


End Class
