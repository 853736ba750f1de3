' Drives one linear solve plus the input and output around it. RUN007 numbers the equations and
' applies supports, RBE2 links, prescribed displacements and loads. It then forms the residual F −
' R from current element displacements, assembles the system through KK, reads the increments
' back, updates nodal and element displacements and recomputes R. NODT keeps one TotalNodeFD per
' numbered entry, and its BC decides whether the entry's value comes from KK.VECTOR (BC 0) or from
' DU. BC 2 entries are tied to NP other entries P0 with weights DB, and forces, residuals and
' stiffness are folded onto those entries. All load setters share the field dLoad as the current
' case factor.
Partial Public Class LI_STR
    Public STRS As STR
    Public SPCX1 As SPCX
    Public LOADS As List(Of LOAD)
    ''' <summary>
    ''' MASS, CMAT and MCMAT_NO together hold the dynamic matrices of the last element KMATM
    ''' handled; CMAT is fixed at 24 × 24, so such an element may have at most 24 entries.
    ''' </summary>
    Public MASS(,) As Double
    Public CMAT(24, 24) As Double
    Public CA As StCase
    Public NODT As ZentaiMATClass = New ZentaiMATClass
    Public KK As TOMSKY = New TOMSKY
    ''' <summary>
    ''' Factor of the case entry being applied; each load setter overwrites it per entry.
    ''' </summary>
    Public dLoad As Double
    Public CONT As CalcCont
    Private _MCMAT_NO As Integer
    ''' <summary>
    ''' Element number that MASS and CMAT belong to, or −1 when KMATM computed none for its last
    ''' element.
    ''' </summary>
    Public Property MCMAT_NO() As Integer
        Get
            Return _MCMAT_NO
        End Get
        Set(ByVal value As Integer)
            _MCMAT_NO = value
        End Set
    End Property
    ''' <summary>
    ''' Step1 = 1 rebuilds numbering, supports, RBE2 links and the KK profile; any other value
    ''' reuses those from an earlier call. Load setters run before MPC_F_CALC so every force is
    ''' folded onto P0 entries, and CALC_EU1 runs before the first CALC_RR so prescribed values
    ''' enter the residual. KK.VECTOR holds F − R for CALC2 and KK.BCSKY, is read back by
    ''' MPC_DU_CALC and CALC_EU2, and is cleared only at the end.
    ''' </summary>
    Sub RUN007(Optional Step1 As Integer = 1)
        Dim TFU As TotalNodeFD
        Dim DELTA1 As Double
        CONT = New CalcCont
        SyokiGouseiSet()
        If Step1 = 1 Then
            INDCALC()
            BCCALC()
            RBE2CALC()
            NODT.SyuKuSyouINDX()
            CALC12()
        End If
        NODT.TFUF0Set()
        SPCDSET()
        FORCESET()
        TEMPRBSET()
        DBEAMSET()
        GRAVSET()
        MPC_F_CALC()
        CALC_EU1()
        CALC_RR(0)
        ' DELTA1 receives the sum of squares of F − R.
        CALC_V(DELTA1)

        ' CALC2 calls KMATM with j = 0, storing the TEU.T1 and TEU.T2 that CALC_EU2 passes to
        ' HMAT_SET.
        CALC2()
        KK.BCSKY()

        MPC_DU_CALC()
        TDISP()
        CALC_EU2()
        ' This second pass recomputes R from the updated element displacements; OUT1 and OUTX
        ' print that R as reactions.
        CALC_RR(0)

        KK.VClear()
    End Sub
    ''' <summary>
    ''' Registers every component of every entry of EL.GN through NODT.INDESET, in ElmNaRaBi order;
    ''' CONM2 and RBE2 elements register none of theirs. NODT.ReDimTFU then sizes the per-entry
    ''' store.
    ''' </summary>
    Sub INDCALC()
        NODT.NMATMAX = 0
        NODT.MATIND.Clear()
        NODT.CMATIND.Clear()
        Dim EL As ELM
        Dim I, J, II As Integer
        For Each I In STRS.ElmNaRaBi
            EL = STRS.ELM(I)
            If EL.ETYPE = "CONM2" Or EL.ETYPE = "RBE2" Then
                'ここはなし。
            Else
                For J = 1 To EL.GN.Count
                    For II = 1 To EL.IFREE
                        NODT.INDESET(EL.GN(J - 1), II)
                    Next
                Next
            End If
        Next
        NODT.ReDimTFU()
    End Sub
    ''' <summary>
    ''' Each character of SPC1.C1 is a component digit applied to every entry of SPC1.GN. Example:
    ''' C1 = 123 with GN {5, 6} makes six calls, (5,1) (5,2) (5,3) (6,1) (6,2) (6,3).
    ''' </summary>
    Sub BCCALC()
        NODT.BCMAX = 0
        Dim I, J As Integer
        For Each SPC1 As SPC In SPCX1.SPC
            For Each J In SPC1.GN
                For I = 1 To SPC1.C1.Length
                    NODT.BCSET(J, CInt(SPC1.C1.Substring(I - 1, 1)))
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' For each RBE2, its single RBE2.GN is paired with every entry of RBE2.GM, and both GRID
    ''' objects go to RBE2MPCSET with the ids.
    ''' </summary>
    Sub RBE2CALC()
        NODT.MPCMAX = 0

        For Each EL As ELM In STRS.ELM_Hash.Values
            If EL.ETYPE.ToUpper() = "RBE2" Then
                'ここは特殊処理

                Dim I1 As Integer = EL.RBE2.GN
                Dim G1 As GRID = STRS(I1)
                For Each I2 In EL.RBE2.GM
                    Dim G2 As GRID = STRS(I2)
                    NODT.RBE2MPCSET(I1, I2, G1, G2)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' KK.NODE is the number of numbered entries minus BCMAX and MPCMAX. KNO lists, per element,
    ''' the ISK of free entries and, for BC 2 entries, of each P0 entry; BC 1 entries are left out.
    ''' CALC2 expands BC 2 entries the same way, so its KK.MATSET pairs match those registered here
    ''' before KK.SKAD. Example: 12 entries with one BC 2 entry of NP 2 give 13 KNO values.
    ''' </summary>
    Sub CALC12()
        Dim I, J, II, JJ As Integer
        Dim TFU As TotalNodeFD
        Dim KNO(64) As Integer
        KK.NODE = NODT.NMATMAX - NODT.BCMAX - NODT.MPCMAX
        For Each EL1 In STRS.ElmNaRaBi
            Dim EL As ELM = STRS.ELM(EL1)
            I = 0
            For II = 1 To EL.GN.Count
                For JJ = 1 To EL.IFREE
                    TFU = NODT.NOD_TFU(EL.GN(II - 1), JJ)
                    If TFU.BC = 0 Then
                        I += 1
                        KNO(I) = TFU.ISK
                    ElseIf TFU.BC = 2 Then
                        For KSK As Integer = 1 To TFU.NP
                            I += 1
                            KNO(I) = NODT.TFU(TFU.P0(KSK)).ISK
                        Next
                    End If
                Next
            Next
            ' Free DOF and the masters of dependent DOF reach KNO, at most 64 per element as in
            ' CALC2. Only pairs with JJ ≥ II are registered; INDSET orders each pair itself.
            For II = 1 To I
                For JJ = II To I
                    KK.INDSET(KNO(II), KNO(JJ))
                Next
            Next

        Next
        KK.SKAD()
    End Sub
    ''' <summary>
    ''' For each case entry I, dLoad becomes LOADBai(I − 1) and only the first LOAD whose LOAD_NO
    ''' equals LOADNO(I − 1) is used; FORCESET, DBEAMSET, TEMPRBSET and GRAVSET follow the same
    ''' pattern. Example: LOADNO {10, 20} with LOADBai {1.0, 0.5} applies load 10 in full and load
    ''' 20 at half; an entry with no match adds nothing.
    ''' </summary>
    Sub SPCDSET()
        Dim I, J, K As Integer
        Dim SPCD As SPCD
        For I = 1 To CA.LOADNO.Count
            dLoad = CA.LOADBai(I - 1)
            For Each LOAD1 In LOADS
                If LOAD1.LOAD_NO = CA.LOADNO(I - 1) Then
                    For Each SPCD In LOAD1.SPCD_Hash.Values
                        ' Each character of C1 becomes a component through CIntCA and gets D1 ×
                        ' dLoad.
                        For Each C1 As Char In SPCD.C1
                            NODT.SPCD_SET(SPCD.G_NO, CIntCA(C1), SPCD.D1 * dLoad)
                        Next
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Scaled force and moment vectors are first rotated by LZHENKA into the grid's coordinate
    ''' system when its CD is above 2, then passed to FSET_Force or FSET_Moment.
    ''' </summary>
    Sub FORCESET()
        Dim I As Integer
        Dim Ax(3) As Double
        Dim FORCE As FORCE
        Dim MOMENT As MOMENT
        For I = 1 To CA.LOADNO.Count
            dLoad = CA.LOADBai(I - 1)
            For Each LOAD1 In LOADS
                If LOAD1.LOAD_NO = CA.LOADNO(I - 1) Then
                    For Each FORCE In LOAD1.FORCE_Hash.Values
                        Ax(1) = dLoad * FORCE.N1
                        Ax(2) = dLoad * FORCE.N2
                        Ax(3) = dLoad * FORCE.N3
                        LZHENKA(0, FORCE.G_NO, Ax(1), Ax(2), Ax(3))
                        NODT.FSET_Force(FORCE.G_NO, Ax(1), Ax(2), Ax(3))
                    Next
                    For Each MOMENT In LOAD1.MOMENT_Hash.Values
                        Ax(1) = dLoad * MOMENT.N1
                        Ax(2) = dLoad * MOMENT.N2
                        Ax(3) = dLoad * MOMENT.N3
                        LZHENKA(0, MOMENT.G_NO, Ax(1), Ax(2), Ax(3))
                        NODT.FSET_Moment(MOMENT.G_NO, Ax(1), Ax(2), Ax(3))
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' With II = 0 returns T · A, otherwise the transpose product, in place through the ByRef
    ''' arguments; a grid whose CD is 2 or less returns the values untouched. Example: T rows (0, 1,
    ''' 0), (−1, 0, 0), (0, 0, 1) and A = (1, 0, 0) give (0, −1, 0) for II = 0 and (0, 1, 0)
    ''' otherwise.
    ''' </summary>
    Sub LZHENKA(ByVal II As Integer, ByVal G1 As Integer, ByRef A1 As Double, ByRef A2 As Double, ByRef A3 As Double)
        Dim I, J As Integer
        Dim d As CORD2R
        Dim AA(3) As Double
        Dim BB(3) As Double
        Dim gg As GRID = STRS(G1)
        If gg.CD <= 2 Then
            Exit Sub
        End If
        ' The inputs are copied first because every output needs all three inputs, so A1..A3 may
        ' be overwritten only at the end.
        AA(1) = A1
        AA(2) = A2
        AA(3) = A3
        d = STRS.CORD2R(gg.CD)
        For I = 1 To 3
            BB(I) = 0.0
            For J = 1 To 3
                If II = 0 Then
                    'DISPLACEMENT,FORCE,MOMENTはBASICからLOCALへ
                    BB(I) = BB(I) + d.T(I, J) * AA(J)
                Else
                    'REACTION FORCEはLOCALからBASICへ
                    BB(I) = BB(I) + d.T(J, I) * AA(J)
                End If
            Next
        Next
        A1 = BB(1)
        A2 = BB(2)
        A3 = BB(3)

    End Sub
    ''' <summary>
    ''' Same rotation as LZHENKA, except that G1 itself is compared with 2 and used as the CORD2R
    ''' key instead of a grid's CD.
    ''' </summary>
    Sub LZHENKA2(ByVal II As Integer, ByVal G1 As Integer, ByRef A1 As Double, ByRef A2 As Double, ByRef A3 As Double)
        Dim I, J As Integer
        Dim d As CORD2R
        Dim AA(3) As Double
        Dim BB(3) As Double

        If G1 <= 2 Then
            Exit Sub
        End If
        AA(1) = A1
        AA(2) = A2
        AA(3) = A3
        d = STRS.CORD2R(G1)
        For I = 1 To 3
            BB(I) = 0.0
            For J = 1 To 3
                If II = 0 Then
                    'DISPLACEMENT,FORCE,MOMENTはBASICからLOCALへ
                    BB(I) = BB(I) + d.T(I, J) * AA(J)
                Else
                    'REACTION FORCEはLOCALからBASICへ
                    BB(I) = BB(I) + d.T(J, I) * AA(J)
                End If
            Next
        Next
        A1 = BB(1)
        A2 = BB(2)
        A3 = BB(3)
    End Sub
    ''' <summary>
    ''' DBEAMSET subtracts the scaled DBEAM from SDisp; DBEAMclear resets it where each solve
    ''' starts over. Other element types only show a message.
    ''' </summary>
    Sub DBEAMSET()
        Dim I, J, K As Integer
        Dim DBEAM As DBEAM
        For I = 1 To CA.LOADNO.Count
            dLoad = CA.LOADBai(I - 1)
            For Each LOAD1 In LOADS
                If LOAD1.LOAD_NO = CA.LOADNO(I - 1) Then
                    ' Values accumulate over DBEAM entries, case entries and repeated RUN007
                    ' calls, since RUN007 does not call DBEAMclear; DBEAM(J) is read 1-based, 12
                    ' values for a CBAR and 24 for a CQUAD4.
                    For Each DBEAM In LOAD1.DBEAM_Hash.Values
                        Dim EL As ELM = STRS.ELM(DBEAM.E_NO)
                        If EL.ETYPE = "CBAR" Then
                            For J = 1 To 12
                                EL.CBAR.SDisp(J) = EL.CBAR.SDisp(J) - DBEAM(J) * dLoad
                            Next
                        ElseIf EL.ETYPE = "CQUAD4" Then
                            For J = 1 To 24
                                EL.CQUAD4.SDisp(J) = EL.CQUAD4.SDisp(J) - DBEAM(J) * dLoad
                            Next
                        Else
                            MsgBox(EL.ETYPE & "ここタイプは、初期変位未対応")
                        End If
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Zeros SDisp only for CBAR and CQUAD4 elements; other types are passed over.
    ''' </summary>
    Sub DBEAMclear()
        Dim EL As ELM
        Dim J1, J2 As Integer

        For Each EL In STRS.ELM_Hash.Values
            If EL.ETYPE = "CBAR" Then
                For J2 = 1 To 12
                    EL.CBAR.SDisp(J2) = 0.0
                Next
            ElseIf EL.ETYPE = "CQUAD4" Then
                For J2 = 1 To 24
                    EL.CQUAD4.SDisp(J2) = 0.0
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Turns TEMPPRB records into SDisp values. For CREEP_ELM elements they are added to SDisp; for
    ''' others they replace those entries, so the last record for an element wins. The QUAD4Class
    ''' object QD is reused, with CalcXCYCTT recomputing XC and YC for each shell.
    ''' </summary>
    Sub TEMPRBSET()
        Dim I, J, K As Integer
        Dim QD As New QUAD4Class
        For I = 1 To CA.LOADNO.Count
            dLoad = CA.LOADBai(I - 1)
            For Each LO In LOADS
                If LO.LOAD_NO = CA.LOADNO(I - 1) Then
                    For Each TEMPPRB As TEMPPRB In LO.TEMPPRB_Hash.Values
                        Dim EL As ELM = STRS.ELM(TEMPPRB.E_NO)
                        If EL.CREEP_ELM Then
                            If EL.ETYPE = "CBAR" Then
                                Dim pba As PBAR = STRS.PBAR(EL.PRO_NO)
                                Dim mat As MAT1 = STRS.MAT1(pba.MAT_NO)
                                Dim WY As Double = LSPAN(EL.GN(0), EL.GN(1))
                                ' Half the axial value goes to each end with opposite signs.
                                ' Example: ALF = 1E−5, TA = TB = 20, WY = 4, dLoad = 1 give 4E−4
                                ' at entry 1 and −4E−4 at entry 7, together ALF × 20 × WY. Entries
                                ' 5/11 and 6/12 use TP1 and TP2 the same way.
                                EL.CBAR.SDisp(1) = EL.CBAR.SDisp(1) + mat.ALF * (TEMPPRB.TA + TEMPPRB.TB) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(7) = EL.CBAR.SDisp(7) - mat.ALF * (TEMPPRB.TA + TEMPPRB.TB) / 2.0 * WY / 2.0 * dLoad

                                EL.CBAR.SDisp(5) = EL.CBAR.SDisp(5) + mat.ALF * (TEMPPRB.TP1A + TEMPPRB.TP1B) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(11) = EL.CBAR.SDisp(11) - mat.ALF * (TEMPPRB.TP1A + TEMPPRB.TP1B) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(6) = EL.CBAR.SDisp(6) + mat.ALF * (TEMPPRB.TP2A + TEMPPRB.TP2B) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(12) = EL.CBAR.SDisp(12) - mat.ALF * (TEMPPRB.TP2A + TEMPPRB.TP2B) / 2.0 * WY / 2.0 * dLoad
                            ElseIf EL.ETYPE = "CQUAD4" Then
                                Dim ps As PSHELL = STRS.PSHELL(EL.PRO_NO)
                                Dim mat As MAT1 = STRS.MAT1(ps.MAT_NO)
                                QD.NOD1 = STRS(EL.GN(0))
                                QD.NOD2 = STRS(EL.GN(1))
                                QD.NOD3 = STRS(EL.GN(2))
                                QD.NOD4 = STRS(EL.GN(3))
                                QD.CalcXCYCTT()
                                Dim XCG, YCG As Double
                                XCG = 0.0
                                YCG = 0.0
                                ' The centre is the mean of the four corner XC and YC; each
                                ' corner's first two entries, six apart per corner, get −ALF × TA
                                ' × dLoad times its offset. Example: x offset 0.5, ALF = 1E−5, TA
                                ' = 10, dLoad = 1 give −5E−5.
                                For II = 1 To 4
                                    XCG += QD.XC(II) / 4.0
                                    YCG += QD.YC(II) / 4.0
                                Next

                                For II = 0 To 3
                                    EL.CQUAD4.SDisp(II * 6 + 1) = EL.CQUAD4.SDisp(II * 6 + 1) - mat.ALF * TEMPPRB.TA * dLoad * (QD.XC(II + 1) - XCG)
                                    EL.CQUAD4.SDisp(II * 6 + 2) = EL.CQUAD4.SDisp(II * 6 + 2) - mat.ALF * TEMPPRB.TA * dLoad * (QD.YC(II + 1) - YCG)
                                Next
                            End If
                        Else
                            If EL.ETYPE = "CBAR" Then
                                Dim pba As PBAR = STRS.PBAR(EL.PRO_NO)
                                Dim mat As MAT1 = STRS.MAT1(pba.MAT_NO)
                                Dim WY As Double = LSPAN(EL.GN(0), EL.GN(1))
                                EL.CBAR.SDisp(1) = mat.ALF * (TEMPPRB.TA + TEMPPRB.TB) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(7) = -EL.CBAR.SDisp(1)

                                EL.CBAR.SDisp(5) = mat.ALF * (TEMPPRB.TP1A + TEMPPRB.TP1B) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(11) = -EL.CBAR.SDisp(5)
                                EL.CBAR.SDisp(6) = mat.ALF * (TEMPPRB.TP2A + TEMPPRB.TP2B) / 2.0 * WY / 2.0 * dLoad
                                EL.CBAR.SDisp(12) = -EL.CBAR.SDisp(6)
                            ElseIf EL.ETYPE = "CQUAD4" Then
                                Dim ps As PSHELL = STRS.PSHELL(EL.PRO_NO)
                                Dim mat As MAT1 = STRS.MAT1(ps.MAT_NO)
                                QD.NOD1 = STRS(EL.GN(0))
                                QD.NOD2 = STRS(EL.GN(1))
                                QD.NOD3 = STRS(EL.GN(2))
                                QD.NOD4 = STRS(EL.GN(3))
                                QD.CalcXCYCTT()
                                Dim XCG, YCG As Double

                                XCG = 0.0
                                YCG = 0.0
                                For II = 1 To 4
                                    XCG += QD.XC(II) / 4.0
                                    YCG += QD.YC(II) / 4.0
                                Next

                                For II = 0 To 3
                                    EL.CQUAD4.SDisp(II * 6 + 1) = -mat.ALF * TEMPPRB.TA * dLoad * (QD.XC(II + 1) - XCG)
                                    EL.CQUAD4.SDisp(II * 6 + 2) = -mat.ALF * TEMPPRB.TA * dLoad * (QD.YC(II + 1) - YCG)
                                Next
                            End If
                        End If
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Straight-line distance between two grids; (0, 0, 0) and (3, 4, 0) give 5.
    ''' </summary>
    Public Function LSPAN(ByVal ID1 As Integer, ByVal ID2 As Integer) As Double
        Dim G1 As GRID = STRS(ID1)
        Dim G2 As GRID = STRS(ID2)
        LSPAN = Math.Sqrt((G1.X - G2.X) ^ 2.0 + (G1.Y - G2.Y) ^ 2.0 + (G1.Z - G2.Z) ^ 2.0)
    End Function
    ''' <summary>
    ''' For each GRAV record, every element not flagged DMY_ELM2 gets nodal forces, each rotated by
    ''' LZHENKA before FSET_Force. Bars and shells whose E is 1.0 or less get none, and element
    ''' types other than CBAR, CONM2 and CQUAD4 are passed over.
    ''' </summary>
    Sub GRAVSET()
        Dim I, J, K As Integer
        Dim AX, AY, AZ As Double
        Dim MAT As MAT1
        Dim pba As PBAR
        Dim SPAN, ET As Double
        Dim QD As New QUAD4Class
        For I = 1 To CA.LOADNO.Count
            dLoad = CA.LOADBai(I - 1)
            For Each LO In LOADS
                If LO.LOAD_NO = CA.LOADNO(I - 1) Then
                    For Each GRV As GRAV In LO.GRAV_Hash.Values
                        For Each EL As ELM In STRS.ELM_Hash.Values
                            If EL.DMY_ELM2 = True Then
                            ElseIf EL.ETYPE = "CBAR" Then
                                pba = STRS.PBAR(EL.PRO_NO)
                                MAT = STRS.MAT1(pba.MAT_NO)
                                If MAT.E > 1.0 Then
                                    SPAN = LSPAN(EL.GN(0), EL.GN(1))
                                    ' The product MiTuDo × A × SPAN × N is split equally between
                                    ' the two ends. Example: MiTuDo = 7.85, A = 0.01, SPAN = 2, N3
                                    ' = −9.8, dLoad = 1 give −0.7693 at each end in Z.
                                    AX = dLoad * MAT.MiTuDo * pba.A * SPAN * GRV.N1 / 2.0
                                    AY = dLoad * MAT.MiTuDo * pba.A * SPAN * GRV.N2 / 2.0
                                    AZ = dLoad * MAT.MiTuDo * pba.A * SPAN * GRV.N3 / 2.0
                                    LZHENKA(0, EL.GN(0), AX, AY, AZ)
                                    NODT.FSET_Force(EL.GN(0), AX, AY, AZ)
                                    AX = dLoad * MAT.MiTuDo * pba.A * SPAN * GRV.N1 / 2.0
                                    AY = dLoad * MAT.MiTuDo * pba.A * SPAN * GRV.N2 / 2.0
                                    AZ = dLoad * MAT.MiTuDo * pba.A * SPAN * GRV.N3 / 2.0
                                    LZHENKA(0, EL.GN(1), AX, AY, AZ)
                                    NODT.FSET_Force(EL.GN(1), AX, AY, AZ)
                                End If
                            ElseIf EL.ETYPE = "CONM2" Then
                                ' A CONM2 gets its mass times the GRAV vector at its first entry.
                                AX = dLoad * GRV.N1 * EL.CONM2.M
                                AY = dLoad * GRV.N2 * EL.CONM2.M
                                AZ = dLoad * GRV.N3 * EL.CONM2.M
                                LZHENKA(0, EL.GN(0), AX, AY, AZ)
                                NODT.FSET_Force(EL.GN(0), AX, AY, AZ)
                            ElseIf EL.ETYPE = "CQUAD4" Then
                                Dim ps As PSHELL = STRS.PSHELL(EL.PRO_NO)
                                MAT = STRS.MAT1(ps.MAT_NO)
                                If MAT.E > 1.0 Then
                                    QD.NOD1 = STRS(EL.GN(0))
                                    QD.NOD2 = STRS(EL.GN(1))
                                    QD.NOD3 = STRS(EL.GN(2))
                                    QD.NOD4 = STRS(EL.GN(3))
                                    QD.THICK = ps.T
                                    QD.CalcG()

                                    ' Each shell corner gets MiTuDo × BZ(K) × N, with BZ filled by
                                    ' CalcG after THICK and the four corner grids are set.
                                    For K = 1 To 4

                                        AX = dLoad * MAT.MiTuDo * QD.BZ(K) * GRV.N1
                                        AY = dLoad * MAT.MiTuDo * QD.BZ(K) * GRV.N2
                                        AZ = dLoad * MAT.MiTuDo * QD.BZ(K) * GRV.N3
                                        LZHENKA(0, EL.GN(K - 1), AX, AY, AZ)
                                        NODT.FSET_Force(EL.GN(K - 1), AX, AY, AZ)
                                    Next
                                End If
                            End If

                        Next
                    Next
                    Exit For
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Adds DB(J) × F of every BC 2 entry onto each of its P0 entries, leaving that entry's own F
    ''' as it was. Example: DB (0.5, 0.5) and F = 10 add 5 to each. CALC_V later reads F only from
    ''' BC 0 entries, so forces at BC 2 entries count only through this step.
    ''' </summary>
    Sub MPC_F_CALC()
        Dim I, J As Integer
        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC = 2 Then
                For J = 1 To NODT.TFU(I).NP
                    NODT.TFU(NODT.TFU(I).P0(J)).F = NODT.TFU(NODT.TFU(I).P0(J)).F + NODT.TFU(I).DB(J) * NODT.TFU(I).F
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Rebuilds R from zero (R0Set) and, for every element except RBE2 and DMY_ELM2, adds K · (U +
    ''' SDisp + Up). ANS1 starts from the entry's current R before R_SET, so elements sharing an
    ''' entry add up. MPC_R_CALC then folds R of BC 2 entries onto their P0 entries.
    ''' </summary>
    Sub CALC_RR(ByVal iDoukai As Integer)
        Dim I, J, II, J1, J2 As Integer
        Dim TFU As TotalNodeFD
        Dim TEU As TotalElmFD
        Dim KMAT(,) As Double

        Dim NE, ND, ID As Integer
        Dim DT As Double
        Dim DD(), ANS1, Ba, Ca1 As Double

        NODT.R0Set()
        For Each EL As ELM In STRS.ELM_Hash.Values
            'RBE2はとばす
            If EL.ETYPE = "RBE2" Then
            ElseIf EL.DMY_ELM2 Then
            Else
                ' KMATM is called here also because it reloads MASS, CMAT and MCMAT_NO for this
                ' element; the MCMAT_NO test below tells whether that happened.
                KMAT = KMATM(EL, 2)
                TEU = EL.TEU
                NE = EL.GN.Count * EL.IFREE
                If EL.ETYPE = "CBAR" Then
                    DD = EL.CBAR.SDisp
                ElseIf EL.ETYPE = "CQUAD4" Then
                    DD = EL.CQUAD4.SDisp
                Else
                    ' Types without SDisp use a zero vector of NE + 1 entries.
                    ReDim DD(NE)
                End If
                ID = 0
                For I = 1 To EL.GN.Count
                    J1 = EL.GN(I - 1)
                    For J = 1 To EL.IFREE
                        ANS1 = NODT.NOD_TFU(J1, J).R
                        ID = ID + 1
                        For J2 = 1 To NE
                            ANS1 = ANS1 + KMAT(ID, J2) * (TEU.U(J2) + DD(J2) + TEU.Up(J2))
                            '質量　＊　U''(10/27)
                            If MCMAT_NO = EL.E_NO Then
                                ' With iDoukai = 1 the dynamic terms use 1/(BetaR × dT²) and
                                ' Delta/(BetaR × dT). Example: BetaR = 0.25, dT = 0.01, Delta =
                                ' 0.5 give Ba = 40000 and Ca1 = 200.
                                If iDoukai = 1 Then
                                    Ba = 1.0 / (CONT.BetaR * CONT.dT ^ 2)
                                    Ca1 = CONT.Delta / (CONT.BetaR * CONT.dT)
                                    ANS1 = ANS1 + Ba * MASS(ID, J2) * TEU.UZOBN(J2) + Ca1 * CMAT(ID, J2) * TEU.UZOBN(J2)
                                Else
                                    ' Outside an iDoukai = 1 pass UZOBN is zeroed, so CALC_EU2
                                    ' afterwards accumulates a fresh increment into it.
                                    TEU.UZOBN(J2) = 0.0
                                End If
                            End If
                        Next
                        NODT.R_SET(J1, J, ANS1)
                    Next
                Next
            End If
        Next
        MPC_R_CALC()
    End Sub
    ''' <summary>
    ''' For CREEP_ELM elements whose StepNO is at or below ISTEP, sets Ue = U + SDisp and appends
    ''' TEU.Ue to STEPUe; all other elements are left alone.
    ''' </summary>
    Sub ELM_DISPADD(ByVal ISTEP As Integer)
        Dim I, J, II, J1, J2 As Integer
        Dim TFU As TotalNodeFD
        Dim TEU As TotalElmFD
        Dim KMAT(,) As Double

        Dim NE, ND, ID As Integer
        Dim DT As Double
        Dim DD() As Double
        For Each EL As ELM In STRS.ELM_Hash.Values
            If EL.CREEP_ELM Then
                If EL.StepNO <= ISTEP Then
                    NE = EL.GN.Count * EL.IFREE
                    If EL.ETYPE = "CBAR" Then
                        DD = EL.CBAR.SDisp
                    ElseIf EL.ETYPE = "CQUAD4" Then
                        DD = EL.CQUAD4.SDisp
                    Else
                        ReDim DD(NE)
                    End If
                    TEU = EL.TEU
                    For J = 1 To NE
                        TEU.Ue(J) = TEU.U(J) + DD(J)
                    Next
                    TEU.STEPUe.Add(TEU.Ue)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds one DBEAM node per element holding E_NO and attributes U1..UNE with U + SDisp, NE =
    ''' GN.Count × IFREE; no DMY flag is checked, so every element is written.
    ''' </summary>
    Public Function ELM_DISP() As XElement
        Dim I, J As Integer
        Dim Ax As XElement
        Dim TEU As TotalElmFD
        Dim NE, ND, ID As Integer
        Dim DD As Double
        Dim DD1() As Double
        Dim xe1 As XElement
        Dim EL As ELM
        Dim xroot As New XElement("初期変位", "")
        For Each EL In STRS.ELM_Hash.Values
            NE = EL.GN.Count * EL.IFREE
            If EL.ETYPE = "CBAR" Then
                DD1 = EL.CBAR.SDisp
            ElseIf EL.ETYPE = "CQUAD4" Then
                DD1 = EL.CQUAD4.SDisp
            Else
                ReDim DD1(NE)
            End If

            xe1 = New XElement("DBEAM", "")
            TEU = EL.TEU
            xe1.Add(New XAttribute("E_NO", EL.E_NO))
            For J = 1 To NE
                DD = TEU.U(J) + DD1(J)

                xe1.Add(New XAttribute("U" & J.ToString(), DD))
            Next
            xroot.Add(xe1)
        Next
        ELM_DISP = xroot
    End Function
    ''' <summary>
    ''' Calls ReDimU and ReDimK on every element's TEU.
    ''' </summary>
    Public Sub EMclear()
        Dim EL As ELM
        For Each EL In STRS.ELM_Hash.Values
            EL.TEU.ReDimU()
            EL.TEU.ReDimK()
        Next
    End Sub
    ''' <summary>
    ''' Passes to FSET_Force1, per element row, the load from earlier velocity Ud and acceleration
    ''' Udd: MASS · (dT·Ud + ½dT²·Udd)/(BetaR·dT²) + CMAT · ((Delta/BetaR)·Ud + (Delta/(2·BetaR) −
    ''' 1)·dT·Udd) − (MASS·Udd + CMAT·Ud). Rows of elements without matching MCMAT_NO pass 0. A MASS
    ''' that is Nothing means KMATM never produced one, so it returns at once.
    ''' </summary>
    Sub KANSEIRYOKU()
        Dim TEU As TotalElmFD
        Dim I, J, K, ISK, JJ, NE, II As Integer
        Dim KMAT(,) As Double
        Dim ANS1, DT, FT, AT, BT As Double
        If IsNothing(MASS) Then
            Exit Sub
        End If
        Dim EL As ELM
        For Each EL In STRS.ELM_Hash.Values
            KMAT = KMATM(EL, 2)
            TEU = EL.TEU
            NE = EL.GN.Count * EL.IFREE

            I = 0
            For II = 1 To EL.GN.Count
                For K = 1 To EL.IFREE
                    Dim J1 As Integer = EL.GN(II - 1)
                    I = I + 1
                    ANS1 = 0.0
                    For J = 1 To NE
                        If MCMAT_NO = EL.E_NO Then
                            DT = CONT.dT
                            FT = CONT.Delta

                            'BT(NEWMARK-β)
                            BT = CONT.BetaR
                            ' Example: dT = 0.01, BetaR = 0.25, MASS = 1, CMAT = 0, Ud = 1, Udd =
                            ' 0 give 0.01 / 2.5E−5 = 400.
                            ANS1 = ANS1 + MASS(I, J) * (DT * TEU.Ud(J) + 0.5 * DT ^ 2.0 * TEU.Udd(J)) / (BT * DT ^ 2.0) _
                                    + CMAT(I, J) * ((FT / BT) * TEU.Ud(J) + (FT / (2.0 * BT) - 1.0) * DT * TEU.Udd(J))
                            ANS1 -= MASS(I, J) * TEU.Udd(J) + CMAT(I, J) * TEU.Ud(J)

                        End If

                    Next
                    NODT.FSET_Force1(J1, K, ANS1)
                Next
            Next
        Next

    End Sub
    ''' <summary>
    ''' Mirror of MPC_F_CALC for R: each BC 2 entry's R times DB is added to its P0 entries, so
    ''' CALC_V sees their share at free entries.
    ''' </summary>
    Sub MPC_R_CALC()
        Dim I, J As Integer
        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC = 2 Then
                For J = 1 To NODT.TFU(I).NP
                    NODT.TFU(NODT.TFU(I).P0(J)).R = NODT.TFU(NODT.TFU(I).P0(J)).R + NODT.TFU(I).DB(J) * NODT.TFU(I).R
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes F − R of every BC 0 entry into KK.VECTOR at its ISK and returns the sum of squares in
    ''' DELTA1; residuals 3 and 4 give 25.
    ''' </summary>
    Sub CALC_V(ByRef DELTA1 As Double)
        Dim I, J, ISK As Integer
        DELTA1 = 0.0
        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC = 0 Then
                ISK = NODT.TFU(I).ISK
                KK.VECTOR(ISK) = NODT.TFU(I).F - NODT.TFU(I).R
                DELTA1 = DELTA1 + KK.VECTOR(ISK) * KK.VECTOR(ISK)
            End If
        Next
    End Sub
    ''' <summary>
    ''' After KK.EClear, adds every element not flagged DMY_ELM2 into KK. Local row IFREE·(I − 1) +
    ''' J (IFREE 6, I = 2, J = 3 gives 9) maps to its ISK with weight 1 when BC is 0, or to each P0
    ''' entry with weight DB when BC is 2; BC 1 entries are left out. KMATM runs with j = 0, so T1
    ''' and T2 are stored.
    ''' </summary>
    Sub CALC2()
        Dim EL As ELM
        Dim I, J, K, II, JJ, NE, DF As Integer
        Dim BB(64), DB(64), AX(64) As Double
        Dim II1(64), JJ1(64), KSK As Integer
        Dim TFU, TFU1 As TotalNodeFD
        Dim KMAT(,) As Double
        Dim A As Double
        Dim Ax0 As Double
        Dim MM As MPCMAT = New MPCMAT

        KK.EClear()

        For Each EL In STRS.ELM_Hash.Values
            If EL.DMY_ELM2 = True Then
                Continue For
            End If
            JJ = 0
            KSK = 0
            KMAT = KMATM(EL, 0)
            For I = 1 To EL.GN.Count
                For J = 1 To EL.IFREE
                    TFU = NODT.NOD_TFU(EL.GN(I - 1), J)
                    If TFU.BC = 0 Then
                        JJ = JJ + 1
                        II1(JJ) = TFU.ISK
                        JJ1(JJ) = EL.IFREE * (I - 1) + J
                        DB(JJ) = 1.0
                    ElseIf TFU.BC = 2 Then
                        'MPC
                        For KSK = 1 To TFU.NP
                            JJ = JJ + 1
                            TFU1 = NODT.TFU(TFU.P0(KSK))
                            II1(JJ) = TFU1.ISK
                            JJ1(JJ) = EL.IFREE * (I - 1) + J
                            DB(JJ) = TFU.DB(KSK)
                        Next
                    End If
                Next
            Next
            ' KSK stays 0 only if no BC 2 entry was met. Otherwise MPCMAT is reset and given every
            ' (local row, ISK, weight) triple plus KMAT, and after CALCMAT its JJMAX, IINEW and
            ' JJNEW replace the lists used below.
            If KSK <> 0 Then
                MM.IIMAX = 0
                MM.JJMAX = 0
                Array.Clear(MM.BMAT, 0, MM.BMAT.Length)
                For K = 1 To JJ
                    MM.BMAKE(JJ1(K), II1(K), DB(K))
                Next
                MM.MAT1 = KMAT
                MM.CALCMAT()
                JJ = MM.JJMAX
                For K = 1 To JJ
                    JJ1(K) = MM.IINEW(K)
                    II1(K) = MM.JJNEW(K)
                Next
            End If

            ' Only pairs with KSK ≥ K go to MATSET. When MCMAT_NO matches, MASS and CMAT are added
            ' to the same pair scaled by 1/(BetaR·dT²) and Delta/(BetaR·dT), the same factors
            ' CALC_RR uses.
            For K = 1 To JJ
                For KSK = K To JJ
                    A = 1.0
                    KK.MATSET(II1(K), II1(KSK), A * KMAT(JJ1(K), JJ1(KSK)))
                    If MCMAT_NO = EL.E_NO Then
                        Ax0 = 1.0 / (CONT.BetaR * CONT.dT ^ 2) * A
                        KK.MATSET(II1(K), II1(KSK), Ax0 * MASS(JJ1(K), JJ1(KSK)))
                        Ax0 = CONT.Delta / (CONT.BetaR * CONT.dT)
                        KK.MATSET(II1(K), II1(KSK), Ax0 * CMAT(JJ1(K), JJ1(KSK)))
                    End If
                Next
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reads increments from KK.VECTOR for BC 0 entries first, then sets each BC 2 entry's DU to
    ''' the sum of DB × DU over its P0 entries, so those DU are already updated. Example: DB (0.5,
    ''' 0.5) with increments 2 and 4 give 3.
    ''' </summary>
    Sub MPC_DU_CALC()
        Dim I, J, ISK As Integer
        Dim x As Double
        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC = 0 Then
                ISK = NODT.TFU(I).ISK
                NODT.TFU(I).DU = KK.VECTOR(ISK)
            End If
        Next

        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC = 2 Then
                x = 0.0
                For J = 1 To NODT.TFU(I).NP
                    x = x + NODT.TFU(I).DB(J) * NODT.TFU(NODT.TFU(I).P0(J)).DU
                Next
                NODT.TFU(I).DU = x
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds DU into U for every entry whose BC is not 1.
    ''' </summary>
    Sub TDISP()
        Dim I As Integer
        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC <> 1 Then
                NODT.TFU(I).U = NODT.TFU(I).U + NODT.TFU(I).DU
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns U to UN for the same entries that TDISP updates.
    ''' </summary>
    Sub TDISP_YaRiNaOSi()
        Dim I As Integer
        For I = 1 To NODT.NMATMAX
            If NODT.TFU(I).BC <> 1 Then
                NODT.TFU(I).U = NODT.TFU(I).UN
            End If
        Next
    End Sub
    ''' <summary>
    ''' Writes one comma-separated row per CBAR or CBUSH element not flagged DMY_ELM: its number,
    ''' then its GN.Count × IFREE values of TEU.U. SW puts the line break before every row except
    ''' the first.
    ''' </summary>
    Sub OUT_DBEAM(ByVal OFree As Integer)
        Dim TFU As TotalNodeFD
        Dim TFUU(), AX(,) As Double
        Dim I, J, JM, JMC, SW As Integer
        Dim M As ELM
        PrintLine(OFree, " 梁部材系変位 ," & STRS.B_NU.ToString())
        JMC = 0
        PrintLine(OFree, "要素番号      ,     Xi   ,       Yi   ,        Zi   ,       Cxi   ,        Cyi  ,       Czi   ,        Xj   ,        Yj   ,        Zj   ,       Cxj   ,        Cyj  ,       Czj")
        SW = 0
        For Each M In STRS.ELM_Hash.Values
            If M.DMY_ELM = True Then
                Continue For
            ElseIf M.ETYPE = "CBAR" Or M.ETYPE = "CBUSH" Then
                J = M.GN.Count * M.IFREE
                For I = 1 To J
                    If I <> 1 Then
                        Print(OFree, ",", M.TEU.U(I).ToString("0.0000E+00"))
                    Else
                        If SW <> 0 Then
                            WriteLine(OFree)
                        End If
                        JMC = M.E_NO
                        Print(OFree, Format(JMC, " 0"), ",")
                        Print(OFree, M.TEU.U(I).ToString("0.0000E+00"))
                    End If

                Next
                SW = 1
            End If

        Next
        WriteLine(OFree)
        WriteLine(OFree)
    End Sub
    ''' <summary>
    ''' Writes displacements, velocities and accelerations in dynamic runs, then R, and finally bar
    ''' forces from ForceMNSm. A node row starts whenever CMATIND(I − 1).No changes, so entries of
    ''' one number must be consecutive in CMATIND. The header count is NMATMAX / 6.
    ''' </summary>
    Public Sub OUT1(ByVal OFree As Integer)
        Dim TFU As TotalNodeFD
        Dim MATINDX As MATINDX
        Dim MX As Integer
        Dim I, J, JMC, SW As Integer
        Dim EL As ELM
        PrintLine(OFree, " 変位 ," & (NODT.NMATMAX / 6.0).ToString())
        JMC = 0
        PrintLine(OFree, "格点番号      ,     T1   ,       T2   ,        T3   ,        C1   ,        C2   ,        C3")
        For I = 1 To NODT.NMATMAX
            MATINDX = NODT.CMATIND(I - 1)
            If JMC = MATINDX.No Then
                Print(OFree, ",", Format(NODT.TFU(I).U, "0.0000E+00"))
            Else
                If I <> 1 Then
                    WriteLine(OFree)
                End If
                JMC = MATINDX.No
                Print(OFree, Format(JMC, " ##0"), ",")
                Print(OFree, Format(NODT.TFU(I).U, "0.0000E+00"))
            End If
        Next
        WriteLine(OFree)
        If CONT.DynRUN = 1 Then
            PrintLine(OFree, " 速度 ," & (NODT.NMATMAX / 6.0).ToString())
            JMC = 0
            PrintLine(OFree, "格点番号      ,     T1'  ,       T2'  ,        T3'  ,        C1'  ,        C2'  ,        C3'")
            For I = 1 To NODT.NMATMAX
                MATINDX = NODT.CMATIND(I - 1)
                If JMC = MATINDX.No Then
                    Print(OFree, ",", Format(NODT.TFU(I).Ud, "0.0000E+00"))
                Else
                    If I <> 1 Then
                        WriteLine(OFree)
                    End If
                    JMC = MATINDX.No
                    Print(OFree, Format(JMC, " ##0"), ",")
                    Print(OFree, Format(NODT.TFU(I).Ud, "0.0000E+00"))
                End If
            Next
            WriteLine(OFree)

            PrintLine(OFree, " 加速度 ," & (NODT.NMATMAX / 6.0).ToString())
            JMC = 0
            PrintLine(OFree, "格点番号      ,   T1''  ,     T2''  ,      T3''  ,       C1''  ,       C2''  ,      C3''")
            For I = 1 To NODT.NMATMAX
                MATINDX = NODT.CMATIND(I - 1)
                If JMC = MATINDX.No Then
                    Print(OFree, ",", Format(NODT.TFU(I).Udd, "0.0000E+00"))
                Else
                    If I <> 1 Then
                        WriteLine(OFree)
                    End If
                    JMC = MATINDX.No
                    Print(OFree, Format(JMC, " ##0"), ",")
                    Print(OFree, Format(NODT.TFU(I).Udd, "0.0000E+00"))
                End If
            Next
            WriteLine(OFree)
        End If
        PrintLine(OFree, " 反力 ," & (NODT.NMATMAX / 6.0).ToString())
        JMC = 0
        PrintLine(OFree, "格点番号      ,     F1   ,       F2   ,        F3   ,        M1   ,        M2   ,        M3")
        For I = 1 To NODT.NMATMAX
            MATINDX = NODT.CMATIND(I - 1)
            If JMC = MATINDX.No Then
                Print(OFree, ",", Format(NODT.TFU(I).R, "0.0000E+00"))
            Else
                If I <> 1 Then
                    WriteLine(OFree)
                End If
                JMC = MATINDX.No
                Print(OFree, Format(JMC, " 0"), ",")
                Print(OFree, Format(NODT.TFU(I).R, "0.0000E+00"))
            End If
        Next
        WriteLine(OFree)


        PrintLine(OFree, " 梁断面力 ," & STRS.B_NU.ToString())
        JMC = 0
        PrintLine(OFree, "要素番号      ,     Xi   ,       Yi   ,        Zi   ,       Mxi   ,        Myi  ,       Mzi   ,        Xj   ,        Yj   ,        Zj   ,       Mxj   ,        Myj  ,       Mzj")
        SW = 0
        For Each EL In STRS.ELM_Hash.Values
            Dim AX(), BX() As Double
            If EL.DMY_ELM = True Then
                Continue For
            End If
            If EL.ETYPE = "CBAR" Or EL.ETYPE = "CBUSH" Then
                J = EL.GN.Count * EL.IFREE
                BX = ForceMNSm(EL)
                For I = 0 To J - 1
                    If I <> 0 Then
                        Print(OFree, ",", BX(I + 1).ToString("0.0000E+00"))
                    Else
                        If SW <> 0 Then
                            WriteLine(OFree)
                        End If
                        JMC = EL.E_NO
                        Print(OFree, Format(JMC, " 0"), ",")
                        Print(OFree, BX(I + 1).ToString("0.0000E+00"))
                    End If
                Next
                SW = 1
            End If

        Next
        WriteLine(OFree)
        WriteLine(OFree)

    End Sub
    ''' <summary>
    ''' Each run of consecutive entries with the same No becomes one element named from MES, with NO
    ''' and attributes named from DS in order. AX and MX carry over between sections, and the
    ''' element still open when a section ends is added right after its loop.
    ''' </summary>
    Sub OUTX(ByRef XOUT1 As XElement)
        Dim TFU As TotalNodeFD
        Dim MATINDX As MATINDX
        Dim MX As Integer
        Dim I, J, JMC As Integer
        Dim DS() As String = {"T1", "T2", "T3", "C1", "C2", "C3"}
        Dim MES() As String = {"変位", "速度", "加速度", "反力", "梁断面力", "シェル断面力"}
        Dim COMP As Integer
        Dim EL As ELM


        Dim AX As XElement = New XElement("初期")
        COMP = 0
        JMC = 0
        For I = 1 To NODT.NMATMAX
            MATINDX = NODT.CMATIND(I - 1)
            If JMC = MATINDX.No Then
                MX += 1
                AX.SetAttributeValue(DS(MX), NODT.TFU(I).U)
            Else
                If I <> 1 Then
                    XOUT1.Add(AX)
                End If
                JMC = MATINDX.No
                AX = New XElement(MES(COMP))
                AX.SetAttributeValue("NO", JMC)
                MX = 0
                AX.SetAttributeValue(DS(MX), NODT.TFU(I).U)
            End If
        Next
        XOUT1.Add(AX)
        If CONT.DynRUN = 1 Then
            COMP = 1

            JMC = 0
            For I = 1 To NODT.NMATMAX
                MATINDX = NODT.CMATIND(I - 1)
                If JMC = MATINDX.No Then
                    MX += 1
                    AX.SetAttributeValue(DS(MX), NODT.TFU(I).Ud)
                Else
                    If I <> 1 Then
                        XOUT1.Add(AX)
                    End If
                    JMC = MATINDX.No
                    AX = New XElement(MES(COMP))
                    AX.SetAttributeValue("NO", JMC)
                    MX = 0
                    AX.SetAttributeValue(DS(MX), NODT.TFU(I).Ud)
                End If
            Next
            XOUT1.Add(AX)
            COMP = 2

            JMC = 0

            For I = 1 To NODT.NMATMAX
                MATINDX = NODT.CMATIND(I - 1)
                If JMC = MATINDX.No Then
                    MX += 1
                    AX.SetAttributeValue(DS(MX), NODT.TFU(I).Udd)
                Else
                    If I <> 1 Then
                        XOUT1.Add(AX)
                    End If
                    JMC = MATINDX.No
                    AX = New XElement(MES(COMP))
                    AX.SetAttributeValue("NO", JMC)
                    MX = 0
                    AX.SetAttributeValue(DS(MX), NODT.TFU(I).Udd)
                End If
            Next
            XOUT1.Add(AX)
        End If
        DS = {"F1", "F2", "F3", "M1", "M2", "M3"}
        COMP = 3
        JMC = 0
        For I = 1 To NODT.NMATMAX
            MATINDX = NODT.CMATIND(I - 1)
            If JMC = MATINDX.No Then
                MX += 1
                AX.SetAttributeValue(DS(MX), NODT.TFU(I).R)
            Else
                If I <> 1 Then
                    XOUT1.Add(AX)
                End If
                JMC = MATINDX.No
                AX = New XElement(MES(COMP))
                AX.SetAttributeValue("NO", JMC)
                MX = 0
                AX.SetAttributeValue(DS(MX), NODT.TFU(I).R)
            End If
        Next
        XOUT1.Add(AX)


        ' Bars get Xi..Mzj from ForceMNSm plus, for CBAR, A, Y1, Z1, I1, I2 and E. Shells get 24
        ' values named from DS1, side lengths L1..L4 around the corners in order, T, and E1 and
        ' E2; for ITYPE other than 0 both take G11.
        DS = {"Xi", "Yi", "Zi", "Mxi", "Myi", "Mzi", "Xj", "Yj", "Zj", "Mxj", "Myj", "Mzj"}
        Dim DS1() As String = {"X1", "Y1", "Z1", "Mx1", "My1", "Mz1",
                               "X2", "Y2", "Z2", "Mx2", "My2", "Mz2",
                               "X3", "Y3", "Z3", "Mx3", "My3", "Mz3",
                               "X4", "Y4", "Z4", "Mx4", "My4", "Mz4"
                               }
        JMC = 0
        For Each EL In STRS.ELM_Hash.Values
            If EL.DMY_ELM = True Then
                Continue For
            End If
            If EL.ETYPE = "CBAR" Or EL.ETYPE = "CBUSH" Then
                COMP = 4
                Dim AX1(), BX() As Double
                J = EL.GN.Count * EL.IFREE
                AX1 = ForceMNSm(EL)
                For I = 0 To J - 1

                    If I <> 0 Then
                        AX.SetAttributeValue(DS(I), AX1(I + 1))
                    Else
                        JMC = EL.E_NO
                        AX = New XElement(MES(COMP))
                        AX.SetAttributeValue("NO", JMC)
                        AX.SetAttributeValue(DS(I), AX1(I + 1))
                    End If

                Next
                If EL.ETYPE = "CBAR" Then
                    Dim sx As Double = STRS.PBAR(EL.PRO_NO).A
                    Dim iy As Double = STRS.PBAR(EL.PRO_NO).Y1
                    Dim iz As Double = STRS.PBAR(EL.PRO_NO).Z1
                    AX.SetAttributeValue("A", sx)
                    AX.SetAttributeValue("Y1", iy)
                    AX.SetAttributeValue("Z1", iz)
                    Dim Ix As Double = STRS.PBAR(EL.PRO_NO).I1
                    AX.SetAttributeValue("I1", Ix)
                    Dim Iyy As Double = STRS.PBAR(EL.PRO_NO).I2
                    AX.SetAttributeValue("I2", Iyy)
                    Dim E As Double = STRS.MAT1(STRS.PBAR(EL.PRO_NO).MAT_NO).E
                    AX.SetAttributeValue("E", E)
                End If
                XOUT1.Add(AX)
            ElseIf EL.ETYPE = "CQUAD4" Then
                COMP = 5
                Dim AX1(), BX() As Double
                J = EL.GN.Count * EL.IFREE
                AX1 = ForceMNSm(EL)
                For I = 0 To J - 1

                    If I <> 0 Then
                        AX.SetAttributeValue(DS1(I), AX1(I + 1))
                    Else
                        JMC = EL.E_NO
                        AX = New XElement(MES(COMP))
                        AX.SetAttributeValue("NO", JMC)
                        AX.SetAttributeValue(DS1(I), AX1(I + 1))
                    End If

                Next

                Dim g1 As GRID = STRS(EL.GN(0))
                Dim g2 As GRID = STRS(EL.GN(1))
                Dim g3 As GRID = STRS(EL.GN(2))
                Dim g4 As GRID = STRS(EL.GN(3))


                AX.SetAttributeValue("L1", Module2.SpanL(g1, g2))
                AX.SetAttributeValue("L2", Module2.SpanL(g2, g3))
                AX.SetAttributeValue("L3", Module2.SpanL(g3, g4))
                AX.SetAttributeValue("L4", Module2.SpanL(g4, g1))


                Dim T As Double = STRS.PSHELL(EL.PRO_NO).T
                AX.SetAttributeValue("T", T)
                Dim mtrr As MAT1 = STRS.MAT1(STRS.PSHELL(EL.PRO_NO).MAT_NO)
                Dim E1, E2 As Double
                If mtrr.ITYPE = 0 Then
                    E1 = mtrr.E
                    E2 = E1
                Else
                    E1 = mtrr.G11
                    E2 = mtrr.G11
                End If

                AX.SetAttributeValue("E1", E1)
                AX.SetAttributeValue("E2", E2)
                XOUT1.Add(AX)
            End If
        Next


    End Sub
    ''' <summary>
    ''' Returns K · (U + SDisp + Up), the stiffness part CALC_RR forms, without mass terms and
    ''' without touching R. Calling KMATM with j = 1 leaves TEU.T1 and TEU.T2 as they are. The
    ''' result is 1-based with room for 24 entries.
    ''' </summary>
    Public Function ForceMNSm(ByVal M As ELM) As Double()
        Dim KMAT(,) As Double
        Dim BBV(24) As Double
        Dim DD() As Double
        Dim I, J, JS, K As Integer
        Dim TEU As TotalElmFD
        KMAT = KMATM(M, 1)
        JS = M.GN.Count * M.IFREE
        If M.ETYPE = "CBAR" Then
            DD = M.CBAR.SDisp
        ElseIf M.ETYPE = "CQUAD4" Then
            DD = M.CQUAD4.SDisp
        Else
            ReDim DD(JS)
        End If
        TEU = M.TEU
        For I = 1 To JS
            BBV(I) = 0.0
            For J = 1 To JS
                BBV(I) = BBV(I) + KMAT(I, J) * (TEU.U(J) + DD(J) + TEU.Up(J))
            Next
        Next
        ForceMNSm = BBV
    End Function
    ''' <summary>
    ''' Copies K1..K6 of each CBUSH's PBUSH into TEU.K, which KMATM's CBUSH branch reads, and into
    ''' TEU.K0; RUN007 calls this first so the springs are set before any KMATM call.
    ''' </summary>
    Sub SyokiGouseiSet()
        Dim PB As PBUSH
        Dim I, J As Integer
        For Each EL As ELM In STRS.ELM_Hash.Values
            If EL.ETYPE = "CBUSH" Then
                PB = STRS.PBUSH(EL.PRO_NO)
                EL.TEU.K(1) = PB.K1
                EL.TEU.K(1) = PB.K1
                EL.TEU.K(2) = PB.K2
                EL.TEU.K(3) = PB.K3
                EL.TEU.K(4) = PB.K4
                EL.TEU.K(5) = PB.K5
                EL.TEU.K(6) = PB.K6
                EL.TEU.K0(1) = PB.K1
                EL.TEU.K0(2) = PB.K2
                EL.TEU.K0(3) = PB.K3
                EL.TEU.K0(4) = PB.K4
                EL.TEU.K0(5) = PB.K5
                EL.TEU.K0(6) = PB.K6
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the case identifiers followed by one node per CMATIND entry holding its U, with NO
    ''' and FN attributes.
    ''' </summary>
    Function UVCXML(ByVal CA As StCase) As XElement
        UVCXML = New XElement("UVCXML")
        UVCXML.Add(New XElement("ケース番号", CA.CASENO))
        UVCXML.Add(New XElement("タイトル", CA.TITLE))
        UVCXML.Add(New XElement("構造番号", CA.ST_NO))
        UVCXML.Add(New XElement("境界番号", CA.SPC_NO))
        Dim JJ As XElement

        For Each M As MATINDX In NODT.CMATIND
            JJ = New XElement("変位", NODT.NOD_TFU(M.No, M.FN).U)
            JJ.Add(New XAttribute("NO", M.No))
            JJ.Add(New XAttribute("FN", M.FN))
            UVCXML.Add(JJ)
        Next

    End Function
    ''' <summary>
    ''' Current increment of one entry by the same rule as CALC_EU: KK.VECTOR for BC 0, DU
    ''' otherwise.
    ''' </summary>
    Function NOD_VECTOR(ByVal ID As Integer, ByVal FD As Integer) As Double
        Dim TFU As TotalNodeFD = NODT.NOD_TFU(ID, FD)
        Dim ISK As Integer
        If TFU.BC = 0 Then
            ISK = TFU.ISK
            NOD_VECTOR = KK.VECTOR(ISK)
        Else
            NOD_VECTOR = TFU.DU
        End If

    End Function
    ''' <summary>
    ''' Among BC 0 entries of component FD, returns the signed KK.VECTOR value of largest magnitude
    ''' and sets ID to its No. The strict comparison keeps the first of equal magnitudes; if no
    ''' magnitude exceeds 0, the result is 0 and ID keeps its input.
    ''' </summary>
    Function NOD_VECTOR_max(ByRef ID As Integer, ByVal FD As Integer) As Double
        Dim MATINDX As MATINDX
        Dim I, ISK As Integer
        Dim MAX As Double = 0.0
        For I = 1 To NODT.NMATMAX
            MATINDX = NODT.CMATIND(I - 1)

            If NODT.TFU(I).BC = 0 And MATINDX.FN = FD Then
                ISK = NODT.TFU(I).ISK
                If MAX < Math.Abs(KK.VECTOR(ISK)) Then
                    MAX = Math.Abs(KK.VECTOR(ISK))
                    NOD_VECTOR_max = KK.VECTOR(ISK)
                    ID = MATINDX.No
                End If
            End If
        Next

    End Function
    ''' <summary>
    ''' Codes 1 to 3 return nodal U, and 51 to 53 return the R of component OUTPUTNO − 50. Codes
    ''' 3001 to 3006 return bar end forces 1 to 6 (end i), 3011 to 3016 forces 7 to 12 (end j). Any
    ''' other code returns zeros.
    ''' </summary>
    Function OUTPLOT(ByVal OUTPUTNO As Long, ByVal BANGOU() As Long) As Double()
        Dim NB As Integer = BANGOU.Count()
        Dim MATINDX As MATINDX
        Dim I, II, J, NP As Integer
        Dim DD() As Double
        Dim ANS() As Double
        Dim EL As ELM
        Dim DDT() As Double
        ' One result per BANGOU entry; every value stays 0 unless a case below fills it.
        ReDim ANS(NB - 1)
        Select Case OUTPUTNO
            Case 1, 2, 3
                For I = 0 To NB - 1
                    MATINDX.No = BANGOU(I)
                    MATINDX.FN = OUTPUTNO
                    ' NODT.MATIND maps the (No, FN) pair to the TFU index.
                    NP = NODT.MATIND(MATINDX)
                    ANS(I) = NODT.TFU(NP).U
                Next
            Case 51, 52, 53    ''''節点力'''
                For I = 0 To NB - 1
                    MATINDX.No = BANGOU(I)
                    MATINDX.FN = OUTPUTNO - 50
                    NP = NODT.MATIND(MATINDX)
                    ANS(I) = NODT.TFU(NP).R
                Next
            Case 3001 To 3006, 3011 To 3016     ''''梁７要素力'''
                For I = 0 To NB - 1
                    EL = STRS.ELM(BANGOU(I))
                    DDT = ForceMNSm(EL)
                    ' Example: 3003 reads DDT(3), and 3013 reads DDT(3013 − 3004) = DDT(9).
                    If OUTPUTNO < 3010 Then
                        ANS(I) = DDT(OUTPUTNO - 3000)
                    Else
                        ANS(I) = DDT(OUTPUTNO - 3004)
                    End If

                Next
        End Select
        OUTPLOT = ANS
    End Function
End Class
