''' <summary>
''' Builds a 12-freedom, two-node spring stiffness matrix from six spring constants, rotates it into
''' node axes, and multiplies it with displacement and force vectors. CALC passes the AIJ constants
''' to KSET. KSET fills ELMAT and takes the 3x3 rotation T from Module2.YoGenBane. It combines T
''' with Ti or Tj for any node whose CD exceeds 2, then builds the block-diagonal HMAT and
''' transforms ELMAT. KxU, HxF and HxU then work on ELMAT, HMAT, UVC and MNS, and all of them share
''' WMAT as scratch. The arrays are declared 0 to 12, but only indices 1 to 12 are used.
''' </summary>
Public Class BaneMatrix

    ''' <summary>
    ''' Selects what KSET leaves in ELMAT. A value of 1 keeps element axes, 2 stores HMAT transposed
    ''' times ELMAT, and any other value stores HMAT transposed times ELMAT times HMAT.
    ''' </summary>
    Public YosoGousei As Byte

    Public NodI As GRID, NodJ As GRID, NodV As GRID
    Public BEM As CBUSH, AIJ As PBUSH
    ''' <summary>
    ''' All loops run from 1 to BTYPE. The negative couplings KSET sets in columns 7 to 12 appear
    ''' only when BTYPE reaches those columns, so with 12 every constant sits on both ends'
    ''' diagonals and as their coupling.
    ''' </summary>
    Public BTYPE As Byte

    Public ELMAT(12, 12) As Double, HMAT(12, 12) As Double, MASS(12, 12) As Double
    Dim WMAT(12, 12) As Double
    ''' <summary>
    ''' The caller must set Ti and Tj before CALC when NodI.CD or NodJ.CD exceeds 2. KSET reads them
    ''' transposed.
    ''' </summary>
    Public T1(3, 3) As Double, T2(3, 3) As Double, Ti(3, 3) As Double, Tj(3, 3) As Double
    Dim T(3, 3) As Double

    Public UVC(12) As Double, MNS(12) As Double

    Dim Lo(12, 12) As Double

    Sub CALC()

        KSET(AIJ.K1, AIJ.K2, AIJ.K3, AIJ.K4, AIJ.K5, AIJ.K6)

    End Sub
    ''' <summary>
    ''' A spring carries no mass here, so MASS is simply zeroed over indices 1 to 12.
    ''' </summary>
    Sub MCALC()

        Dim I As Integer

        For I = 1 To 12
            For J = 1 To 12
                MASS(I, J) = 0.0#
            Next
        Next
    End Sub
    ''' <summary>
    ''' Worked example with BTYPE 12 and Kx 100: ELMAT(1,1) = ELMAT(7,7) = 100 and ELMAT(1,7) =
    ''' -100. A unit displacement at freedom 1 then gives +100 at freedom 1 and -100 at freedom 7.
    ''' </summary>
    Sub KSET(ByVal Kx As Double, ByVal Ky As Double, ByVal Kz As Double, _
             ByVal Kcx As Double, ByVal Kcy As Double, ByVal Kcz As Double)

        Dim i As Integer
        Dim j As Integer
        Dim Lg As Integer

        For i = 1 To BTYPE
            For j = 1 To BTYPE
                If i = 1 And j = 1 Or i = 7 And j = 7 Then
                    ELMAT(i, j) = Kx
                ElseIf i = 2 And j = 2 Or i = 8 And j = 8 Then
                    ELMAT(i, j) = Ky
                ElseIf i = 3 And j = 3 Or i = 9 And j = 9 Then
                    ELMAT(i, j) = Kz
                ElseIf i = 4 And j = 4 Or i = 10 And j = 10 Then
                    ELMAT(i, j) = Kcx
                ElseIf i = 5 And j = 5 Or i = 11 And j = 11 Then
                    ELMAT(i, j) = Kcy
                ElseIf i = 6 And j = 6 Or i = 12 And j = 12 Then
                    ELMAT(i, j) = Kcz
                ElseIf i = 1 And j = 7 Then
                    ELMAT(i, j) = -Kx
                ElseIf i = 2 And j = 8 Then
                    ELMAT(i, j) = -Ky
                ElseIf i = 3 And j = 9 Then
                    ELMAT(i, j) = -Kz
                ElseIf i = 4 And j = 10 Then
                    ELMAT(i, j) = -Kcx
                ElseIf i = 5 And j = 11 Then
                    ELMAT(i, j) = -Kcy
                ElseIf i = 6 And j = 12 Then
                    ELMAT(i, j) = -Kcz
                Else
                    ELMAT(i, j) = 0.0#
                End If
            Next
        Next
        ' Only the upper-triangle couplings were set above. Copying them down makes ELMAT
        ' symmetric, e.g. ELMAT(7,1) = -Kx.
        For i = 2 To BTYPE
            For j = 1 To i - 1
                ELMAT(i, j) = ELMAT(j, i)
            Next
        Next

        Lg = 0
        If Lg = 1 Then
            Dim L As Single
            L = Module2.SpanL(NodI, NodJ)
            Dim Xa As Single, Ya As Single, Za As Single, Xb As Single, Yb As Single, Zb As Single
            Xa = CSng(L / 2.0#)
            Ya = 0.0#
            Za = 0.0#
            Xb = CSng(-L / 2.0#)
            Yb = 0.0!
            Zb = 0.0#
            Call Module2.OFSET(Xa, Ya, Za, Xb, Yb, Zb, Lo)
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
            Call Module2.YoGenBane(0, NodI, NodJ, NodV, T)
        Else
            ' The T used for both ends below comes from this call.
            Call Module2.YoGenBane(1, NodI, NodJ, NodV, T)
        End If

        ' T1(i,j) sums T(i,X)*Ti(j,X), which is T times Ti transposed. Otherwise T1 becomes a
        ' separate copy of T, so later changes to T do not reach it.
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

        ' T1 fills the translation and rotation blocks of end I (rows 1 to 6), and T2 fills those
        ' of end J (rows 7 to 12). All other entries stay zero.
        For i = 1 To BTYPE
            For j = 1 To BTYPE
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

        ' WMAT(i,j) sums HMAT(X,i)*ELMAT(X,j), giving HMAT transposed times ELMAT. Holding that
        ' product in WMAT lets ELMAT be overwritten by WMAT times HMAT afterwards.
        If YosoGousei <> 1 Then
            '-------------- [ML]*[Tz]T
            For i = 1 To BTYPE
                For j = 1 To BTYPE
                    WMAT(i, j) = 0.0#
                    For X = 1 To BTYPE
                        WMAT(i, j) = WMAT(i, j) + HMAT(X, i) * ELMAT(X, j)
                    Next
                Next
            Next
            If YosoGousei <> 2 Then
                '-------------- [Tz]*[ML]*[Tz]T
                For i = 1 To BTYPE
                    For j = 1 To BTYPE
                        ELMAT(i, j) = 0.0#
                        For X = 1 To BTYPE
                            ELMAT(i, j) = ELMAT(i, j) + WMAT(i, X) * HMAT(X, j)
                        Next
                    Next
                Next
            Else
                For i = 1 To BTYPE
                    For j = 1 To BTYPE
                        ELMAT(i, j) = WMAT(i, j)
                    Next
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Gives MNS = ELMAT times UVC over BTYPE freedoms. ELMAT is in whichever axes YosoGousei left
    ''' it, so UVC must be in the same axes.
    ''' </summary>
    Sub KxU()

        For i = 1 To BTYPE
            MNS(i) = 0.0#
            For j = 1 To BTYPE
                MNS(i) = MNS(i) + ELMAT(i, j) * UVC(j)
            Next
        Next

    End Sub
    ''' <summary>
    ''' Replaces MNS with HMAT times MNS. The result collects in WMAT column 1 so every sum reads
    ''' the old MNS, and this overwrites WMAT.
    ''' </summary>
    Sub HxF()

        Dim i As Integer
        Dim j As Integer

        For i = 1 To BTYPE
            WMAT(i, 1) = 0.0#
            For j = 1 To BTYPE
                WMAT(i, 1) = WMAT(i, 1) + HMAT(i, j) * MNS(j)
            Next
        Next

        For j = 1 To BTYPE
            MNS(j) = WMAT(j, 1)
        Next
    End Sub

    ''' <summary>
    ''' Works like HxF but on UVC: UVC becomes HMAT times UVC, with WMAT column 1 again as scratch.
    ''' </summary>
    Sub HxU()

        Dim i As Integer
        Dim j As Integer

        For i = 1 To BTYPE
            WMAT(i, 1) = 0.0#
            For j = 1 To BTYPE
                WMAT(i, 1) = WMAT(i, 1) + HMAT(i, j) * UVC(j)
            Next
        Next

        For j = 1 To BTYPE
            UVC(j) = WMAT(j, 1)
        Next

    End Sub

End Class
