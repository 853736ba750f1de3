''' <summary>
''' Builds the 12-freedom element matrix of a two-node beam, either its stiffness or a lumped mass,
''' and transforms it into node axes. Calc fills ELMAT's upper triangle from section and material
''' values and mirrors it. It then applies end releases through Module2.PINS and end offsets through
''' Module2.OFSET. Finally it rotates the matrix by HMAT, built from Module2.YoGen's T and, for a
''' node whose CD exceeds 2, from Ti or Tj. MCALC does the same for MASS but without offsets or
''' Ti/Tj. KxU, HxF and HTxU then multiply with ELMAT and HMAT, sharing WMAT as scratch; index 0 of
''' every array is unused.
''' </summary>
Public Class BeamClas

    Public MAT As MAT1
    Public BEM As CBAR, AIJ As PBAR
    Public NodI As GRID, NodJ As GRID, NodV As GRID
    ''' <summary>
    ''' Setting HENSIN to 1 makes Calc skip the end-offset transform.
    ''' </summary>
    Public HENSIN As Integer = 0
    ''' <summary>
    ''' Calc and MCALC read this the same way. A value of 1 keeps member axes, 2 stores HMAT
    ''' transposed times the matrix, and anything else stores HMAT transposed times the matrix times
    ''' HMAT.
    ''' </summary>
    Public YosoGousei As Byte

    Public ELMAT(12, 12) As Double, HMAT(12, 12) As Double, MASS(12, 12) As Double
    Dim WMAT(12, 12) As Double, Lo(12, 12) As Double

    Public T(3, 3) As Double, T1(3, 3) As Double, T2(3, 3) As Double, Ti(3, 3) As Double, Tj(3, 3) As Double

    Public Length As Double
    Public DF(12) As Double, UVC(12) As Double
    Public MNS(12) As Double
    Public NoLoadBAI As Double
    ''' <summary>
    ''' When FFF is non-zero, Calc adds terms proportional to it to the translation, torsion and
    ''' rotation entries of the stiffness.
    ''' </summary>
    Public FFF As Double
    ''' <summary>
    ''' Holds half the member mass, MiTuDo*A*Length/2, which is lumped onto each end's three
    ''' translations.
    ''' </summary>
    Public GIGYU As Double

    ''' <summary>
    ''' CMAT = 1 puts the lumped mass into ELMAT instead of stiffness, and any other value builds
    ''' stiffness. The stiffness divides by Length, so the two nodes must not coincide.
    ''' </summary>
    Sub Calc(ByVal CMAT As Integer)
        Dim A1, I1, I2 As Double
        Dim AE, GJ As Double
        Dim EI1_L, EI1_L2, EI1_L3 As Double
        Dim EI2_L, EI2_L2, EI2_L3 As Double
        Dim Era As Double
        Dim i As Integer, j As Integer

        '--------------------- Get length
        Length = Math.Sqrt((NodI.X0 - NodJ.X0) ^ 2 + (NodI.Y0 - NodJ.Y0) ^ 2 + (NodI.Z0 - NodJ.Z0) ^ 2)

        For i = 1 To 12
            For j = 1 To 12
                ELMAT(i, j) = 0.0#
            Next
        Next
        ' Worked example: MiTuDo 7.85, A 0.01 and Length 4 give 0.157 on each of the six
        ' translation diagonals.
        GIGYU = MAT.MiTuDo * AIJ.A * Length / 2.0

        If CMAT = 1 Then
            ELMAT(1, 1) = GIGYU
            ELMAT(2, 2) = GIGYU
            ELMAT(3, 3) = GIGYU
            ELMAT(7, 7) = GIGYU
            ELMAT(8, 8) = GIGYU
            ELMAT(9, 9) = GIGYU

        Else

            ' E is folded in here, so I1 and I2 below hold EI. Each further division by Length
            ' gives the EI/L, EI/L² and EI/L³ forms.
            A1 = AIJ.A * MAT.E
            I1 = AIJ.I1 * MAT.E
            I2 = AIJ.I2 * MAT.E
            GJ = MAT.G * AIJ.J1
            AE = A1 / Length
            GJ = GJ / Length
            EI1_L = I1 / Length
            EI1_L2 = EI1_L / Length
            EI1_L3 = EI1_L2 / Length
            EI2_L = I2 / Length
            EI2_L2 = EI2_L / Length
            EI2_L3 = EI2_L2 / Length

            ' Only the upper triangle is filled. I1 couples freedom 2 with rotation 6, and I2
            ' couples 3 with rotation 5, with opposite signs on their 6EI/L² terms. With EI1 =
            ' 1200 and Length 2, this gives ELMAT(2,2) = 1800, ELMAT(2,6) = 1800 and ELMAT(6,6) =
            ' 2400.
            ELMAT(1, 1) = AE
            ELMAT(1, 7) = -AE
            ELMAT(2, 2) = 12.0# * EI1_L3
            ELMAT(2, 6) = 6.0# * EI1_L2
            ELMAT(2, 8) = -12.0# * EI1_L3
            ELMAT(2, 12) = 6.0# * EI1_L2
            ELMAT(3, 3) = 12.0# * EI2_L3
            ELMAT(3, 5) = -6.0# * EI2_L2
            ELMAT(3, 9) = -12.0# * EI2_L3
            ELMAT(3, 11) = -6.0# * EI2_L2
            ELMAT(4, 4) = GJ
            ELMAT(4, 10) = -GJ
            ELMAT(5, 5) = 4.0# * EI2_L
            ELMAT(5, 9) = 6.0# * EI2_L2
            ELMAT(5, 11) = 2.0# * EI2_L
            ELMAT(6, 6) = 4.0# * EI1_L
            ELMAT(6, 8) = -6.0# * EI1_L2
            ELMAT(6, 12) = 2.0# * EI1_L
            ELMAT(7, 7) = AE
            ELMAT(8, 8) = 12.0# * EI1_L3
            ELMAT(8, 12) = -6.0# * EI1_L2
            ELMAT(9, 9) = 12.0# * EI2_L3
            ELMAT(9, 11) = 6.0# * EI2_L2
            ELMAT(10, 10) = GJ
            ELMAT(11, 11) = 4.0# * EI2_L
            ELMAT(12, 12) = 4.0# * EI1_L

            ' Era is recomputed before each group. For example, FFF 10 and Length 2 add 6 to the
            ' translation diagonals and about 2.667 to the torsion and rotation diagonals. They
            ' also shift the translation-rotation couplings by 1 and subtract about 0.667 from the
            ' rotation end couplings.
            If FFF <> 0.0 Then

                Era = 1.2 * FFF / Length
                ELMAT(2, 2) = ELMAT(2, 2) + Era
                ELMAT(3, 3) = ELMAT(3, 3) + Era
                ELMAT(8, 8) = ELMAT(8, 8) + Era
                ELMAT(9, 9) = ELMAT(9, 9) + Era
                ELMAT(2, 8) = ELMAT(2, 8) - Era
                ELMAT(3, 9) = ELMAT(3, 9) - Era

                Era = 2.0# / 15.0# * FFF * Length
                ELMAT(4, 4) = ELMAT(4, 4) + Era
                ELMAT(10, 10) = ELMAT(10, 10) + Era

                Era = 2.0# / 15.0# * FFF * Length
                ELMAT(5, 5) = ELMAT(5, 5) + Era
                ELMAT(6, 6) = ELMAT(6, 6) + Era
                ELMAT(11, 11) = ELMAT(11, 11) + Era
                ELMAT(12, 12) = ELMAT(12, 12) + Era
                ELMAT(4, 10) = ELMAT(4, 10) - Era

                Era = 1.0# / 10.0# * FFF
                ELMAT(2, 6) = ELMAT(2, 6) + Era
                ELMAT(2, 12) = ELMAT(2, 12) + Era
                ELMAT(5, 9) = ELMAT(5, 9) + Era
                ELMAT(9, 11) = ELMAT(9, 11) + Era
                ELMAT(3, 5) = ELMAT(3, 5) - Era
                ELMAT(3, 11) = ELMAT(3, 11) - Era
                ELMAT(6, 8) = ELMAT(6, 8) - Era
                ELMAT(8, 12) = ELMAT(8, 12) - Era

                Era = 1.0# / 30.0# * FFF * Length
                ELMAT(5, 11) = ELMAT(5, 11) - Era
                ELMAT(6, 12) = ELMAT(6, 12) - Era

            End If
        End If

        ' Mirroring comes after the FFF terms, which touch only the upper triangle, so ELMAT ends
        ' up symmetric.
        For i = 2 To 12
            For j = 1 To i - 1
                ELMAT(i, j) = ELMAT(j, i)
            Next
        Next

        '------------------------------- 解放による消去
        Dim ZaX As Byte, ZaY As Byte

        ' Kaigyo(i, j) flags freedom j at end i, and ZaX maps this to 1-12; for example, end 2,
        ' freedom 5 gives 11. Releases come before the offsets and the transformation, so ZaX
        ' indexes the member's own axes at its ends.
        For i = 1 To 2
            For j = 1 To 6
                If BEM.Kaigyo(i, j) Then
                    ZaX = j + (i - 1) * 6
                    ZaY = 12
                    Call PINS(ZaX, ZaY, ELMAT, DF)
                End If
            Next
        Next

        ' An ExI of 9999 or HENSIN = 1 leaves ELMAT unchanged. Otherwise ELMAT becomes Lo
        ' transposed times ELMAT times Lo, formed through WMAT.
        If BEM.ExI <> 9999.0# And HENSIN <> 1 Then
            Call Module2.OFSET(BEM.ExI, BEM.EyI, BEM.EzI, BEM.ExJ, BEM.EyJ, BEM.EzJ, Lo)

            For i = 1 To 12
                For j = 1 To 12
                    WMAT(i, j) = 0.0#
                    For X = 1 To 12
                        WMAT(i, j) = WMAT(i, j) + Lo(X, i) * ELMAT(X, j)
                    Next
                Next
            Next
            For i = 1 To 12
                For j = 1 To 12
                    ELMAT(i, j) = 0.0#
                    For X = 1 To 12
                        ELMAT(i, j) = ELMAT(i, j) + WMAT(i, X) * Lo(X, j)
                    Next
                Next
            Next
        End If

        ' This T serves both ends unless a node's CD exceeds 2.
        Call Module2.YoGen(NodI, NodJ, NodV, T)

        ' T1 is T times Ti transposed, so Ti must be set before Calc for such a node. Otherwise T1
        ' is a separate copy of T.
        If NodI.CD > 2 Then
            For i = 1 To 3
                For j = 1 To 3
                    T1(i, j) = 0.0#
                    For X = 1 To 3
                        T1(i, j) = T1(i, j) + T(i, X) * Ti(j, X)
                    Next
                Next
            Next
        Else
            T1 = T.Clone
        End If
        If NodJ.CD > 2 Then
            For i = 1 To 3
                For j = 1 To 3
                    T2(i, j) = 0.0#
                    For X = 1 To 3
                        T2(i, j) = T2(i, j) + T(i, X) * Tj(j, X)
                    Next
                Next
            Next
        Else
            T2 = T.Clone
        End If

        ' HMAT is block-diagonal. T1 rotates the translations and rotations of end I, and T2 those
        ' of end J.
        For i = 1 To 12
            For j = 1 To 12
                HMAT(i, j) = 0.0#
                If i <= 3 And j <= 3 Then
                    HMAT(i, j) = T1(i, j)
                ElseIf i >= 4 And i <= 6 And j >= 4 And j <= 6 Then
                    HMAT(i, j) = T1(i - 3, j - 3)
                ElseIf i >= 7 And i <= 9 And j >= 7 And j <= 9 Then
                    HMAT(i, j) = T2(i - 6, j - 6)
                ElseIf i >= 10 And i <= 12 And j >= 10 And j <= 12 Then
                    HMAT(i, j) = T2(i - 9, j - 9)
                End If
            Next
        Next

        ' WMAT first holds HMAT transposed times ELMAT. Only then is ELMAT overwritten with WMAT
        ' times HMAT, so no product reads a half-written matrix.
        If YosoGousei <> 1 Then
            '-------------- [ML]*[Tz]T

            For i = 1 To 12
                For j = 1 To 12
                    WMAT(i, j) = 0.0#
                    For X = 1 To 12
                        WMAT(i, j) = WMAT(i, j) + HMAT(X, i) * ELMAT(X, j)
                    Next
                Next
            Next
            If YosoGousei <> 2 Then
                '-------------- [Tz]*[ML]*[Tz]T
                For i = 1 To 12
                    For j = 1 To 12
                        ELMAT(i, j) = 0.0#
                        For X = 1 To 12
                            ELMAT(i, j) = ELMAT(i, j) + WMAT(i, X) * HMAT(X, j)
                        Next
                    Next
                Next
            Else
                For i = 1 To 12
                    For j = 1 To 12
                        ELMAT(i, j) = WMAT(i, j)
                    Next
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' MCALC fills MASS rather than ELMAT and recomputes Length and GIGYU itself, so it need not
    ''' follow Calc.
    ''' </summary>
    Sub MCALC()
        Dim i As Integer, j As Integer

        Length = Math.Sqrt((NodI.X0 - NodJ.X0) ^ 2 + (NodI.Y0 - NodJ.Y0) ^ 2 + (NodI.Z0 - NodJ.Z0) ^ 2)

        For i = 1 To 12
            For j = 1 To 12
                MASS(i, j) = 0.0#
            Next
        Next
        '-----質量
        GIGYU = MAT.MiTuDo * AIJ.A * Length / 2.0

        MASS(1, 1) = GIGYU
        MASS(2, 2) = GIGYU
        MASS(3, 3) = GIGYU

        MASS(7, 7) = GIGYU
        MASS(8, 8) = GIGYU
        MASS(9, 9) = GIGYU

        For i = 2 To 12
            For j = 1 To i - 1
                MASS(i, j) = MASS(j, i)
            Next
        Next

        '------------------------------- 解放による消去
        Dim ZaX As Byte, ZaY As Byte

        ' As in Calc, in the member's own axes; a freedom that carries no mass (the rotations)
        ' has nothing to release.
        For i = 1 To 2
            For j = 1 To 6
                If BEM.Kaigyo(i, j) Then
                    ZaX = j + (i - 1) * 6
                    ZaY = 12
                    If MASS(ZaX, ZaX) <> 0.0# Then Call Module2.PINS(ZaX, ZaY, MASS, DF)
                End If
            Next
        Next

        '----------  座標変換
        Call Module2.YoGen(NodI, NodJ, NodV, T)

        ' Unlike Calc, HMAT here uses T for all four blocks, so Ti, Tj and the node CD values play
        ' no part in the mass transform.
        For i = 1 To 12
            For j = 1 To 12
                HMAT(i, j) = 0.0#
                If i <= 3 And j <= 3 Then
                    HMAT(i, j) = T(i, j)
                ElseIf i >= 4 And i <= 6 And j >= 4 And j <= 6 Then
                    HMAT(i, j) = T(i - 3, j - 3)
                ElseIf i >= 7 And i <= 9 And j >= 7 And j <= 9 Then
                    HMAT(i, j) = T(i - 6, j - 6)
                ElseIf i >= 10 And i <= 12 And j >= 10 And j <= 12 Then
                    HMAT(i, j) = T(i - 9, j - 9)
                End If
            Next
        Next

        If YosoGousei <> 1 Then
            '-------------- [ML]*[Tz]T
            For i = 1 To 12
                For j = 1 To 12
                    WMAT(i, j) = 0.0#
                    For X = 1 To 12
                        WMAT(i, j) = WMAT(i, j) + HMAT(X, i) * MASS(X, j)
                    Next
                Next
            Next
            If YosoGousei <> 2 Then
                '-------------- [Tz]*[ML]*[Tz]T
                For i = 1 To 12
                    For j = 1 To 12
                        MASS(i, j) = 0.0#
                        For X = 1 To 12
                            MASS(i, j) = MASS(i, j) + WMAT(i, X) * HMAT(X, j)
                        Next
                    Next
                Next
            Else
                For i = 1 To 12
                    For j = 1 To 12
                        MASS(i, j) = WMAT(i, j)
                    Next
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Gives MNS = ELMAT times UVC over all 12 freedoms. UVC must be in the axes that YosoGousei
    ''' left ELMAT in.
    ''' </summary>
    Sub KxU()

        For i = 1 To 12
            MNS(i) = 0.0#
            For j = 1 To 12
                MNS(i) = MNS(i) + ELMAT(i, j) * UVC(j)
            Next
        Next

    End Sub
    ''' <summary>
    ''' MNS becomes HMAT times MNS. The result passes through WMAT column 1 so every sum reads the
    ''' old MNS, and this overwrites WMAT.
    ''' </summary>
    Sub HxF()

        For i = 1 To 12
            WMAT(i, 1) = 0.0#
            For j = 1 To 12
                WMAT(i, 1) = WMAT(i, 1) + HMAT(i, j) * MNS(j)
            Next
        Next

        For j = 1 To 12
            MNS(j) = WMAT(j, 1)
        Next
    End Sub
    ''' <summary>
    ''' UVC becomes HMAT transposed times UVC, since WMAT(i,1) sums HMAT(j,i)*UVC(j).
    ''' </summary>
    Sub HTxU()

        For i = 1 To 12
            WMAT(i, 1) = 0.0#
            For j = 1 To 12
                WMAT(i, 1) = WMAT(i, 1) + HMAT(j, i) * UVC(j)
            Next
        Next

        For j = 1 To 12
            UVC(j) = WMAT(j, 1)
        Next

    End Sub
End Class
