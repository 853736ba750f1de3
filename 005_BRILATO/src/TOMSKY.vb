''' <summary>
''' Solves a symmetric linear system stored in skyline form. Row i's stored part runs from column
''' INDEX1(i) to its diagonal and sits contiguously in STMAT, ending at slot INDEX2(i), so term (i,
''' j) with j ≤ i lies at INDEX2(i) - i + j. The expected order is NODE to size and reset the
''' profile, INDSET for every coupled pair, SKAD to allocate and zero STMAT, and MATSET to assemble.
''' BCSKY then factors the matrix and solves, leaving the answer in VECTOR, and KoTaIDaINyu reuses
''' the factors for a new right-hand side.
''' </summary>
Public Class TOMSKY
    Public NNMAX As Integer
    Public INDEX1 As Integer()
    Public INDEX2 As Integer()

    Public MMMAX As Integer
    Public STMAT As Double()
    Public VECTOR As Double()
    Private VECTOR_BK As Double()

    Private NM As Integer

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '' Crout 法による逆行列計算 BCSKY
    Public Sub BCSKY()
        Dim I, J, KDIA, KJ, KI, KJI, IKD As Integer
        Dim K, JJ As Integer
        Dim KI0, KJ0 As Integer
        Dim sa As Double
        Dim IBEGIN As Integer

        If NM = 0 Then
            Return
        End If

        IBEGIN = 1
        '------

        For i = 1 To NM
            ' Before factoring, any assembled diagonal below 1e-5, negative ones included, is set
            ' to 1 and its right-hand side to 0, so such a pivot is never divided by.
            If (STMAT(INDEX2(i)) < 0.00001) Then
                STMAT(INDEX2(i)) = 1
                VECTOR(i) = 0.0
            End If
        Next

        For i = IBEGIN To NM - 1
            'ピボットで最も進んでいるJ.LT.I行に対しIを消す
            For j = i + 1 To NM
                If INDEX1(j) <= I Then
                    kdia = INDEX2(j) - j + i
                    ' The multiplier L(j, i) is formed by dividing the stored term by the diagonal
                    ' D(i), only for rows whose profile reaches column i.
                    STMAT(kdia) = STMAT(kdia) / STMAT(INDEX2(i))
                End If
            Next
            ki = i + 1
            ki0 = INDEX2(ki)
            For jj = ki To NM
                If INDEX1(ki) > INDEX1(jj) Then
                    kj = INDEX1(ki)
                Else
                    kj = INDEX1(jj)
                End If
                If kj <= i Then
                    sa = 0.0
                    kj0 = INDEX2(jj)
                    For k = kj To i
                        kji = INDEX2(k)
                        ' Column i + 1, diagonal included, is completed in one pass: each term
                        ' (jj, i + 1) loses the sum of D(k) L(i + 1, k) L(jj, k) over the columns
                        ' k up to i that both rows store.
                        sa = sa + STMAT(kji) * STMAT(ki0 - ki + k) * STMAT(kj0 - jj + k)
                    Next

                    kdia = kj0 - jj + ki
                    STMAT(kdia) = STMAT(kdia) - sa
                End If
            Next
        Next
        '------
        For i = IBEGIN + 1 To NM
            kj = INDEX1(i)
            sa = 0.0
            If kj <= i - 1 Then
                For k = kj To i - 1
                    kji = INDEX2(i) - i + k
                    sa = sa + STMAT(kji) * VECTOR(k)
                Next
            End If
            VECTOR(i) = VECTOR(i) - sa
        Next

        VECTOR(NM) = VECTOR(NM) / STMAT(INDEX2(NM))

        For i = NM - 1 To 1 Step -1
            sa = 0
            For k = i + 1 To NM
                If INDEX1(k) <= i Then
                    ikd = INDEX2(k) - k + i
                    sa = sa + STMAT(ikd) * VECTOR(k)
                End If
            Next
            ' Back substitution divides by D(i) first and then subtracts the sum of L(k, i) x(k)
            ' over later rows, leaving the solution in VECTOR.
            VECTOR(i) = VECTOR(i) / STMAT(INDEX2(i)) - sa
        Next
        Return
    End Sub

    ''' <summary>
    ''' 最適化のために応力と残差を再計算する為　KoTaIDaINyu()
    ''' </summary>
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''' クダイコレスキーの11ごう
    Public Sub KoTaIDaINyu()
        Dim i, kj, k, kji, ikd As Integer
        Dim sa As Double

        ' This is only the substitution half of BCSKY, so STMAT must already hold the factors from
        ' BCSKY. A small-pivot row keeps whatever right-hand side is passed in.
        For i = 2 To NM
            kj = INDEX1(i)
            sa = 0
            If kj <= i - 1 Then
                For k = kj To i - 1
                    kji = INDEX2(i) - i + k
                    sa = sa + STMAT(kji) * VECTOR(k)
                Next
            End If
            VECTOR(i) = VECTOR(i) - sa
        Next

        VECTOR(NM) = VECTOR(NM) / STMAT(INDEX2(NM))

        For i = NM - 1 To 1 Step -1
            sa = 0
            For k = i + 1 To NM
                If INDEX1(k) <= i Then
                    ikd = INDEX2(k) - k + i
                    sa = sa + STMAT(ikd) * VECTOR(k)
                End If
            Next

            VECTOR(i) = VECTOR(i) / STMAT(INDEX2(i)) - sa
        Next
        Return
    End Sub

    Public WriteOnly Property NODE() As Integer
        Set(ByVal value As Integer)
            Dim I As Integer

            NM = value

            ' The arrays only grow. With a smaller NM the existing arrays are reused, only the
            ' first NM profile entries are reset, and VECTOR keeps its old values.
            If NM > NNMAX Then
                ReDim Me.INDEX1(NM)
                ReDim Me.INDEX2(NM)
                ReDim Me.VECTOR(NM)
                ReDim Me.VECTOR_BK(NM)

                NNMAX = NM
            End If

            For i = 1 To NM
                Me.INDEX1(i) = i
                Me.INDEX2(i) = i
            Next
            Return
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''**********************************
    Public Sub INDSET(ByRef ii As Integer, ByRef jj As Integer)
        Dim i, j As Integer
        If ii > jj Then
            j = jj : i = ii
        Else
            j = ii : i = jj
        End If
        ' Example with NM = 3: INDSET(3, 1) finds INDEX1(3) = 3 > 1, so INDEX2(3) moves from 3 to
        ' 5 and row 3 fills slots 3 to 5, which also holds (3, 2). STMAT is not moved, so this
        ' must happen before SKAD.
        If INDEX1(i) > j Then
            For k = i To NM
                INDEX2(k) = INDEX2(k) + INDEX1(i) - j
            Next
            INDEX1(i) = j
        End If
        Return
    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''*******************************
    Public Sub MATSET(ByRef ii As Integer, ByRef jj As Integer, ByRef RR As Double)
        Dim i, j, id As Integer
        If ii > jj Then
            j = jj : i = ii
        Else
            j = ii : i = jj
        End If
        id = INDEX2(i) - i + j
        STMAT(id) = STMAT(id) + RR
        Return
    End Sub

    Private Sub Class_Initialize_Renamed()

        MMMAX = 0
        NNMAX = 0

    End Sub
    '''''''''''''''''''''*************
    Public Sub SKAD()

        If NM > 0 Then
            ' STMAT is reallocated only when the profile outgrows it, and then the used length
            ' INDEX2(NM) is zeroed.
            If INDEX2(NM) > Me.MMMAX Then
                ReDim Me.STMAT(INDEX2(NM))
                Me.MMMAX = INDEX2(NM)
            End If
            For i = 1 To INDEX2(NM)
                STMAT(i) = 0
            Next
        End If
        Return
    End Sub

    Public Sub EClear()
        For J = 1 To MMMAX
            STMAT(J) = 0
        Next
        Return
    End Sub

    Public Sub VClear()
        For J = 1 To NM
            VECTOR(J) = 0
        Next
        Return
    End Sub

    Public Sub VxBAI(ByVal BAI As Double)
        For J = 1 To NM
            VECTOR(J) = VECTOR(J) * BAI
        Next
        Return
    End Sub

    Public Sub VBK_SET()
        For J = 1 To NM
            VECTOR_BK(J) = VECTOR(J)
        Next
        Return
    End Sub


    Public Sub VpAxVBK(ByVal BAI As Double)
        For J = 1 To NM
            VECTOR(J) = VECTOR(J) + VECTOR_BK(J) * BAI
        Next
        Return
    End Sub

    ''' <summary>
    ''' Unlike VpAxVBK, this discards the current vector: the result is the saved copy times 1 +
    ''' BAI.
    ''' </summary>
    Public Sub VpAxVBK_YARINAOSI(ByVal BAI As Double)
        For J = 1 To NM
            VECTOR(J) = VECTOR_BK(J) + VECTOR_BK(J) * BAI
        Next
        Return
    End Sub

End Class
