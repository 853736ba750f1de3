' Builds element stiffness matrices and moves displacement increments from the global numbering
' into each element's own vectors. KMATM picks an element routine by ETYPE and returns its
' stiffness. As side effects it leaves that routine's transform in EHENKA.HMAT, fills the shared
' MASS and CMAT in dynamic runs, and tags them with MCMAT_NO. The CALC_EU variants gather one
' value per element entry into EHENKA.UG, multiply by HMAT through HxU and add the product into
' TEU.U. Each therefore needs HMAT current for the same element, either from a KMATM call just
' before or rebuilt from TEU.T1 and TEU.T2 by HMAT_SET. Those two are stored only when KMATM runs
' with j = 0.
Partial Public Class LI_STR
    ''' <summary>
    ''' One shared instance, EHENKA, is reused element by element, so its matrix and vectors
    ''' describe only the element most recently processed.
    ''' </summary>
    Public Class FU_HENKAN
        ''' <summary>
        ''' Count of active entries; every product loops 1 to NN and leaves index 0 and entries
        ''' above NN untouched, so with vectors sized 24, NN must not exceed 24.
        ''' </summary>
        Public NN As Integer
        ''' <summary>
        ''' Read 1-based; it is either an array borrowed from an element routine by KMATM or a new
        ''' one built by HMAT_SET.
        ''' </summary>
        Public HMAT(,) As Double
        Public UG(24) As Double
        Public UE(24) As Double
        Public UGd(24) As Double
        Public UEd(24) As Double
        Public UGdd(24) As Double
        Public UEdd(24) As Double
        ''' <summary>
        ''' 3 × 3 blocks, read 1-based, that HMAT_SET places on the diagonal of HMAT.
        ''' </summary>
        Public T1(,) As Double
        Public T2(,) As Double
        ''' <summary>
        ''' UE = HMAT · UG over the first NN entries. Example: NN = 2, HMAT rows (0, 1) and (−1, 0),
        ''' UG = (3, 4) give UE = (4, −3).
        ''' </summary>
        Public Sub HxU()
            Dim I, J As Integer
            For I = 1 To NN
                UE(I) = 0.0
                For J = 1 To NN
                    UE(I) = UE(I) + HMAT(I, J) * UG(J)
                Next
            Next
        End Sub
        ''' <summary>
        ''' Same product for velocities, UGd into UEd, with the same HMAT.
        ''' </summary>
        Public Sub HxUd()
            Dim I, J As Integer
            For I = 1 To NN
                UEd(I) = 0.0
                For J = 1 To NN
                    UEd(I) = UEd(I) + HMAT(I, J) * UGd(J)
                Next
            Next
        End Sub
        ''' <summary>
        ''' Same product for accelerations, UGdd into UEdd.
        ''' </summary>
        Public Sub HxUdd()
            Dim I, J As Integer
            For I = 1 To NN
                UEdd(I) = 0.0
                For J = 1 To NN
                    UEdd(I) = UEdd(I) + HMAT(I, J) * UGdd(J)
                Next
            Next
        End Sub
        ''' <summary>
        ''' ReDim without Preserve allocates a new zeroed array, so this never writes into an array
        ''' KMATM borrowed from an element routine. Diagonal blocks of 3 take T1, T1, T2, T2, then
        ''' T1 for the remaining four, and everything outside those blocks stays zero; with NN = 12
        ''' only the first four blocks exist.
        ''' </summary>
        Public Sub HMAT_SET()
            ReDim HMAT(NN, NN)
            Dim I, J As Integer
            For I = 1 To NN
                For J = 1 To NN
                    HMAT(I, J) = 0.0

                    ' Example: I = 8, J = 9 lies in the third block and takes T2(2, 3); I = 8, J =
                    ' 4 matches no block and stays 0.
                    If I <= 3 And J <= 3 Then
                        HMAT(I, J) = T1(I, J)
                    ElseIf I >= 4 And I <= 6 And J >= 4 And J <= 6 Then
                        HMAT(I, J) = T1(I - 3, J - 3)
                    ElseIf I >= 7 And I <= 9 And J >= 7 And J <= 9 Then
                        HMAT(I, J) = T2(I - 6, J - 6)
                    ElseIf I >= 10 And I <= 12 And J >= 10 And J <= 12 Then
                        HMAT(I, J) = T2(I - 9, J - 9)
                    ElseIf I >= 13 And I <= 15 And J >= 13 And J <= 15 Then
                        HMAT(I, J) = T1(I - 12, J - 12)
                    ElseIf I >= 16 And I <= 18 And J >= 16 And J <= 18 Then
                        HMAT(I, J) = T1(I - 15, J - 15)
                    ElseIf I >= 19 And I <= 21 And J >= 19 And J <= 21 Then
                        HMAT(I, J) = T1(I - 18, J - 18)
                    ElseIf I >= 22 And I <= 24 And J >= 22 And J <= 24 Then
                        HMAT(I, J) = T1(I - 21, J - 21)
                    End If
                Next
            Next
        End Sub
    End Class
    ''' <summary>
    ''' KMATM writes HMAT here, and the CALC_EU variants and NUtoEUatSET read it, so any call
    ''' between them that reaches KMATM replaces the transform.
    ''' </summary>
    Public EHENKA As FU_HENKAN = New FU_HENKAN
    ''' <summary>
    ''' Returns the stiffness for M and, through shared fields, its transform and dynamic matrices.
    ''' j is passed on as YosoGousei; with j = 0 the chosen T1 and T2 are also kept in M.TEU for
    ''' HMAT_SET. Several callers ignore the returned matrix and call this only for the side
    ''' effects.
    ''' </summary>
    Public Function KMATM(ByRef M As ELM, ByVal j As Integer) As Double(,)
        ' THxTI and TE are 7 × 7 so indices 1 to 6 are usable; they serve the CONM2, RBE2 and
        ' fallback branches.
        Dim THxTI(6, 6) As Double
        Dim VECL(6) As Double
        Dim d As CORD2R
        Dim TE(6, 6) As Double
        Dim WLL As GRID = New GRID()
        Dim B1 As BeamClas = New BeamClas()
        Dim BNP As BaneMatrix = New BaneMatrix()
        Dim MASS_OBJ As MassMatrix = New MassMatrix
        Dim QUAD4_OBJ As QUAD4Class = New QUAD4Class
        Dim T1(,) As Double
        Dim T2(,) As Double
        Dim I, JJ As Integer
        If M.ETYPE = "CBAR" Then
            B1.AIJ = STRS.PBAR(M.PRO_NO)
            B1.MAT = STRS.MAT1(B1.AIJ.MAT_NO)
            B1.BEM = M.CBAR
            B1.NodI = STRS(M.GN(0))
            B1.NodJ = STRS(M.GN(1))
            If M.CBAR.GV = 0 Then
                WLL.X = M.CBAR.X1
                WLL.Y = M.CBAR.X2
                WLL.Z = M.CBAR.X3
                B1.NodV = WLL
            Else
                B1.NodV = STRS(M.CBAR.GV)
                WLL.X = B1.NodV.X - B1.NodI.X
                WLL.Y = B1.NodV.Y - B1.NodI.Y
                WLL.Z = B1.NodV.Z - B1.NodI.Z
                B1.NodV = WLL
            End If

            B1.YosoGousei = j
            ' Both end transforms start as the identity and take the CORD2R matrix only when the
            ' coordinate id is above 2; Clone gives B1 its own array, so changes inside B1 cannot
            ' reach the stored system.
            For I = 1 To 3
                For JJ = 1 To 3
                    If I = JJ Then
                        B1.Ti(I, JJ) = 1
                        B1.Tj(I, JJ) = 1
                    Else
                        B1.Ti(I, JJ) = 0
                        B1.Tj(I, JJ) = 0
                    End If
                Next
            Next

            If B1.NodI.CD > 2 Then
                d = STRS.CORD2R(B1.NodI.CD)
                B1.Ti = d.T.Clone
            End If

            If B1.NodJ.CD > 2 Then
                d = STRS.CORD2R(B1.NodJ.CD)
                B1.Tj = d.T.Clone
            End If

            ' Calc must run before ELMAT, HMAT, T1 and T2 are read below.
            B1.Calc(0)

            KMATM = B1.ELMAT

            EHENKA.HMAT = B1.HMAT
            T1 = B1.T1
            T2 = B1.T2
            ' A bar whose I1 exceeds 80 (SUNIT = 1) or 8E13 (SUNIT = 0) is marked DMY_ELM, which
            ' keeps it out of the mass and damping step below and out of OUT1, OUTX and OUT_DBEAM;
            ' nothing here clears the flag again.
            If SUNIT = 1 Then
                If B1.AIJ.I1 > 80.0 Then
                    M.DMY_ELM = True
                End If
            ElseIf SUNIT = 0 Then
                If B1.AIJ.I1 > 80000000000000.0 Then
                    M.DMY_ELM = True
                End If
            End If
            '固有値計算用の質量マッリクス

            If CONT.DynRUN = 1 And M.DMY_ELM = False Then
                ' Tags MASS and CMAT with this element's number; CALC_RR, CALC2 and KANSEIRYOKU
                ' add dynamic terms only when the tag equals the element they are processing.
                MCMAT_NO = M.E_NO

                B1.MCALC()
                MASS = B1.MASS
                ' CMAT = RayleighA · MASS + RayleighB · K over the GN.Count × IFREE square, which
                ' must fit the 24 × 24 CMAT. Example: a = 0.1, b = 0.01, MASS entry 2, K entry 100
                ' give 1.2.
                For j1 = 1 To M.GN.Count * M.IFREE
                    For i1 = 1 To M.GN.Count * M.IFREE
                        CMAT(j1, i1) = CONT.RayleighA * MASS(j1, i1) + CONT.RayleighB * B1.ELMAT(j1, i1)
                    Next
                Next

            Else
                ' Resetting to −1 keeps later callers from pairing this element with MASS and CMAT
                ' left by an earlier one.
                MCMAT_NO = -1
            End If
        ElseIf M.ETYPE = "CBUSH" Then
            BNP.BTYPE = EL_TYPE.CBUSH
            BNP.NodI = STRS(M.GN(0))
            BNP.NodJ = STRS(M.GN(1))
            ' Same orientation rule as the bar, with X0, Y0, Z0 filled from the same inputs as X,
            ' Y, Z.
            If M.CBUSH.GV = 0 Then
                WLL.X = M.CBUSH.X1
                WLL.Y = M.CBUSH.X2
                WLL.Z = M.CBUSH.X3

                WLL.X0 = M.CBUSH.X1
                WLL.Y0 = M.CBUSH.X2
                WLL.Z0 = M.CBUSH.X3
                BNP.NodV = WLL
            Else
                BNP.NodV = STRS(M.CBUSH.GV)
                WLL.X = BNP.NodV.X - BNP.NodI.X
                WLL.Y = BNP.NodV.Y - BNP.NodI.Y
                WLL.Z = BNP.NodV.Z - BNP.NodI.Z

                WLL.X0 = BNP.NodV.X0 - BNP.NodI.X0
                WLL.Y0 = BNP.NodV.Y0 - BNP.NodI.Y0
                WLL.Z0 = BNP.NodV.Z0 - BNP.NodI.Z0
                BNP.NodV = WLL
            End If

            BNP.YosoGousei = j
            For I = 1 To 3
                For JJ = 1 To 3
                    If I = JJ Then
                        BNP.Ti(I, JJ) = 1
                        BNP.Tj(I, JJ) = 1
                    Else
                        BNP.Ti(I, JJ) = 0
                        BNP.Tj(I, JJ) = 0
                    End If
                Next
            Next

            If BNP.NodI.CD > 2 Then
                d = STRS.CORD2R(BNP.NodI.CD)
                BNP.Ti = d.T.Clone
            End If

            If BNP.NodJ.CD > 2 Then
                d = STRS.CORD2R(BNP.NodJ.CD)
                BNP.Tj = d.T.Clone
            End If

            ' The six spring values come from M.TEU.K, which SyokiGouseiSet fills from PBUSH, so
            ' that must run before this branch.
            BNP.KSET(M.TEU.K(1), M.TEU.K(2), M.TEU.K(3), M.TEU.K(4), M.TEU.K(5), M.TEU.K(6))

            KMATM = BNP.ELMAT

            EHENKA.HMAT = BNP.HMAT
            T1 = BNP.T1
            T2 = BNP.T2

            '固有値計算用の質量マッリクス
            If CONT.DynRUN = 1 Then
                MCMAT_NO = M.E_NO
                BNP.MCALC()
                MASS = BNP.MASS
                For j1 = 1 To M.GN.Count * M.IFREE
                    For i1 = 1 To M.GN.Count * M.IFREE
                        CMAT(j1, i1) = CONT.RayleighA * MASS(j1, i1) + CONT.RayleighB * BNP.ELMAT(j1, i1)
                    Next
                Next
            Else
                MCMAT_NO = -1
            End If

        ElseIf M.ETYPE = "CQUAD4" Then
            QUAD4_OBJ.NOD1 = STRS(M.GN(0))
            QUAD4_OBJ.NOD2 = STRS(M.GN(1))
            QUAD4_OBJ.NOD3 = STRS(M.GN(2))
            QUAD4_OBJ.NOD4 = STRS(M.GN(3))
            Dim PSH As PSHELL = STRS.PSHELL(M.PRO_NO)
            QUAD4_OBJ.THICK = PSH.T
            Dim MAT As MAT1 = STRS.MAT1(PSH.MAT_NO)
            ' ITYPE 0 passes E and POISN and derives SHRQS = E / (2(1 + POISN)); E = 205000, POISN
            ' = 0.3 give about 78846. ITYPE 1 passes G11..G33 with SHRQS 0. Any other value shows
            ' a message and End stops the program.
            If MAT.ITYPE = 0 Then
                QUAD4_OBJ.ITYPE = MAT.ITYPE
                QUAD4_OBJ.YOUNG = MAT.E
                QUAD4_OBJ.POISN = MAT.NU
                QUAD4_OBJ.SHRQS = MAT.E / (2.0 * (1.0 + QUAD4_OBJ.POISN))
            ElseIf MAT.ITYPE = 1 Then
                QUAD4_OBJ.ITYPE = MAT.ITYPE
                QUAD4_OBJ.G11 = MAT.G11
                QUAD4_OBJ.G12 = MAT.G12
                QUAD4_OBJ.G13 = MAT.G13
                QUAD4_OBJ.G22 = MAT.G22
                QUAD4_OBJ.G23 = MAT.G23
                QUAD4_OBJ.G33 = MAT.G33
                QUAD4_OBJ.SHRQS = 0.0
            Else
                MsgBox(" シェルの材料タイプがおかしい")
                End
            End If
            QUAD4_OBJ.YosoGousei = j
            QUAD4_OBJ.Calc01()
            KMATM = QUAD4_OBJ.AK
            EHENKA.HMAT = QUAD4_OBJ.HMAT
            ' The shell uses TT for both T1 and T2, so HMAT_SET fills every block with the same
            ' matrix.
            T1 = QUAD4_OBJ.TT
            T2 = QUAD4_OBJ.TT

            If CONT.DynRUN = 1 And M.DMY_ELM = False Then
                ' MiTuDo must be set before MCALC reads it.
                QUAD4_OBJ.MiTuDo = MAT.MiTuDo
                MCMAT_NO = M.E_NO
                QUAD4_OBJ.MCALC()
                MASS = QUAD4_OBJ.MASS
                For j1 = 1 To M.GN.Count * M.IFREE
                    For i1 = 1 To M.GN.Count * M.IFREE
                        CMAT(j1, i1) = CONT.RayleighA * MASS(j1, i1) + CONT.RayleighB * QUAD4_OBJ.AK(j1, i1)
                    Next
                Next

            Else
                MCMAT_NO = -1
            End If

        ElseIf M.ETYPE = "CONM2" Then
            ' A CONM2 returns a zero 6 × 6 stiffness with an identity transform; in a dynamic run
            ' CMAT gets only RayleighA · MASS, since the stiffness part would be zero.
            For I = 1 To 6
                For JJ = 1 To 6
                    THxTI(I, JJ) = 0.0
                    TE(I, JJ) = 0.0
                Next
                TE(I, I) = 1.0
            Next
            KMATM = THxTI
            EHENKA.HMAT = TE
            T1 = TE
            T2 = TE
            If CONT.DynRUN = 1 Then
                MASS_OBJ.MassW = M.CONM2.M
                MCMAT_NO = M.E_NO
                MASS_OBJ.MCALC()
                MASS = MASS_OBJ.MASS
                For I = 1 To 6
                    For JJ = 1 To 6
                        CMAT(I, JJ) = CONT.RayleighA * MASS(I, JJ)
                    Next
                Next
            Else
                MCMAT_NO = -1
            End If
        ElseIf M.ETYPE = "RBE2" Then
            ' RBE2 returns zero stiffness and an identity only in the first 3 × 3 of TE;
            ' EHENKA.HMAT is left as the previous element set it, and MCMAT_NO becomes −1.
            For I = 1 To 6
                For JJ = 1 To 6
                    THxTI(I, JJ) = 0.0
                Next
            Next
            KMATM = THxTI
            For I = 1 To 3
                For JJ = 1 To 3
                    TE(I, JJ) = 0.0
                Next
                TE(I, I) = 1.0
            Next
            T1 = TE
            T2 = TE
            MCMAT_NO = -1
        Else
            ' Any other type returns THxTI with ones at (0, 0) and (1, 1) and uses the same array
            ' for T1 and T2; HMAT and MCMAT_NO stay unchanged.
            THxTI(0, 0) = 1.0
            THxTI(1, 1) = 1.0
            KMATM = THxTI
            VECL(1) = 0.0
            T1 = THxTI
            T2 = THxTI
        End If
        ' Only the j = 0 call, made by CALC2, stores the transforms that CALC_EU with TCALC = 1
        ' and CALC_EU2 later pass to HMAT_SET.
        If j = 0 Then
            M.TEU.T1 = T1
            M.TEU.T2 = T2
        End If
    End Function
    ''' <summary>
    ''' Adds the current increment to every element's TEU.U. Values are gathered in EL.GN order with
    ''' IFREE components each: BC 0 entries take KK.VECTOR(ISK), all others their DU. With TCALC = 1
    ''' the transform is rebuilt from TEU.T1 and TEU.T2; otherwise KMATM runs only to set
    ''' EHENKA.HMAT. Unlike CALC_EU1 and CALC_EU2 it does not skip DMY_ELM2 elements.
    ''' </summary>
    Public Sub CALC_EU(ByVal TCALC As Integer)
        Dim I, J, K, II As Integer
        Dim J1, ISK As Integer
        Dim KMAT(,) As Double
        Dim TFU As TotalNodeFD
        For Each EL As ELM In STRS.ELM_Hash.Values
            If TCALC <> 1 Then
                KMAT = KMATM(EL, 2)
            End If
            I = 0
            For Each J In EL.GN
                For K = 1 To EL.IFREE
                    TFU = NODT.NOD_TFU(J, K)
                    I += 1
                    If TFU.BC = 0 Then
                        ISK = TFU.ISK
                        EHENKA.UG(I) = KK.VECTOR(ISK)
                    Else
                        EHENKA.UG(I) = TFU.DU
                    End If
                Next
            Next
            ' NN is the count just gathered, e.g. 2 entries × 6 components = 12.
            EHENKA.NN = I
            If TCALC = 1 Then
                EHENKA.T1 = EL.TEU.T1
                EHENKA.T2 = EL.TEU.T2
                EHENKA.HMAT_SET()
            End If
            EHENKA.HxU()
            For J1 = 1 To I
                EL.TEU.U(J1) = EL.TEU.U(J1) + EHENKA.UE(J1)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Applies before the solve only the DU of entries whose BC is not 0, with BC 0 entries taken
    ''' as zero, so the following CALC_RR residual already includes them. KMATM is called for its
    ''' EHENKA.HMAT side effect.
    ''' </summary>
    Public Sub CALC_EU1()
        Dim I, J, K, II As Integer
        Dim J1, ISK As Integer
        Dim KMAT(,) As Double
        Dim TFU As TotalNodeFD
        For Each EL As ELM In STRS.ELM_Hash.Values
            If EL.DMY_ELM2 = True Then
                Continue For
            End If
            KMAT = KMATM(EL, 2)
            I = 0
            For Each J In EL.GN
                For K = 1 To EL.IFREE
                    TFU = NODT.NOD_TFU(J, K)
                    I += 1
                    If TFU.BC = 0 Then
                        EHENKA.UG(I) = 0.0
                    Else
                        EHENKA.UG(I) = TFU.DU
                    End If
                Next
            Next
            EHENKA.NN = I

            EHENKA.HxU()
            For J1 = 1 To I
                EL.TEU.U(J1) = EL.TEU.U(J1) + EHENKA.UE(J1)
            Next
        Next
    End Sub
    ''' <summary>
    ''' CALC_EU2 applies the solved free-DOF part and the dependent DOF's increments from MPC_DU_CALC. It also adds the increment into UZOBN, which
    ''' CALC_RR multiplies by the mass and damping terms. The transform comes from TEU.T1 and
    ''' TEU.T2, so the stiffness assembly must have stored them.
    ''' </summary>
    Public Sub CALC_EU2()
        Dim I, J, K, II As Integer
        Dim J1, ISK As Integer
        Dim KMAT(,) As Double
        Dim TFU As TotalNodeFD
        For Each EL As ELM In STRS.ELM_Hash.Values
            If EL.DMY_ELM2 = True Then
                Continue For
            End If
            I = 0
            For Each J In EL.GN
                For K = 1 To EL.IFREE
                    TFU = NODT.NOD_TFU(J, K)
                    I += 1
                    ' BC 1 entries contribute zero here, whereas CALC_EU and CALC_EU1 give every
                    ' non-zero BC its DU.
                    If TFU.BC = 0 Then
                        ISK = TFU.ISK
                        EHENKA.UG(I) = KK.VECTOR(ISK)
                    ElseIf TFU.BC = 2 Then
                        EHENKA.UG(I) = TFU.DU
                    Else
                        EHENKA.UG(I) = 0.0
                    End If
                Next
            Next
            EHENKA.NN = I
            EHENKA.T1 = EL.TEU.T1
            EHENKA.T2 = EL.TEU.T2
            EHENKA.HMAT_SET()
            EHENKA.HxU()
            For J1 = 1 To I
                EL.TEU.U(J1) = EL.TEU.U(J1) + EHENKA.UE(J1)
                EL.TEU.UZOBN(J1) = EL.TEU.UZOBN(J1) + EHENKA.UE(J1)
            Next
        Next
    End Sub
    Public Sub CALC_EU2_KAKUNOU(ByVal MoDoSU As Integer)
        Dim I, J, K, II As Integer
        Dim J1, ISK As Integer

        For Each EL As ELM In STRS.ELM_Hash.Values
            I = 0
            For Each J In EL.GN
                For K = 1 To EL.IFREE
                    I += 1
                Next
            Next
            If MoDoSU = 0 Then
                For J1 = 1 To I
                    EL.TEU.UN(J1) = EL.TEU.U(J1)
                Next
            Else
                For J1 = 1 To I
                    EL.TEU.U(J1) = EL.TEU.UN(J1)
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Moves nodal velocities and accelerations into every element through EHENKA.HMAT, overwriting
    ''' TEU.Ud and TEU.Udd rather than adding. KMATM is called only to set that matrix, and both
    ''' products use it.
    ''' </summary>
    Public Sub NUtoEUatSET()

        Dim I, J, K, II As Integer
        Dim KMAT(,) As Double
        Dim TFU As TotalNodeFD
        For Each EL As ELM In STRS.ELM_Hash.Values
            KMAT = KMATM(EL, 2)
            I = 0
            For Each J In EL.GN
                For K = 1 To EL.IFREE
                    I += 1
                    EHENKA.UGdd(I) = NODT.NOD_TFU(J, K).Udd
                    EHENKA.UGd(I) = NODT.NOD_TFU(J, K).Ud
                Next
            Next
            EHENKA.NN = I

            EHENKA.HxUdd()
            EHENKA.HxUd()

            II = 0
            For Each J In EL.GN
                For K = 1 To EL.IFREE
                    II += 1
                    EL.TEU.Udd(II) = EHENKA.UEdd(II)
                    EL.TEU.Ud(II) = EHENKA.UEd(II)
                Next
            Next
        Next
    End Sub
End Class
