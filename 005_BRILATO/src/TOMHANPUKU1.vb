''' <summary>
''' Holds the upper triangle of a symmetric matrix in row-compressed form. INDEX1(i) is the slot of
''' row i's diagonal in STMAT, and the slots after it up to row i + 1's diagonal hold row i's
''' off-diagonal terms. INDEX2 gives the columns of those terms in ascending order. ASET starts each
''' row with its diagonal only, INDSET registers new positions, then MATSET accumulates values and
''' EV reads them. Each of these accepts the two indices in either order.
''' </summary>
Public Class TOMHANPUKU1
    Public NNMAX As Integer
    Private INDEX1 As Integer()
    Private INDEX2 As Integer()

    Public MMMAX As Integer
    Private STMAT As Double()
    Public VECTOR As Double()

    Private NM As Integer
    Private KSetNo As Integer
    '
    Private j1 As Integer
    Private i As Integer
    Private j As Integer
    ''

    Public Sub ASET()
        ' MMMAX must cover NNMAX plus every off-diagonal term registered later, because INDSET
        ' never grows these arrays.
        ReDim Me.INDEX1(NNMAX)
        ReDim Me.VECTOR(NNMAX)

        ReDim Me.INDEX2(MMMAX)
        ReDim Me.STMAT(MMMAX)

        For k = 1 To NNMAX
            INDEX1(k) = k
            INDEX2(k) = k
        Next
    End Sub

    Public Function EV(ByVal ii As Integer, ByVal jj As Integer) As Double
        Dim k As Integer
        If ii > jj Then
            i = jj : j = ii
        Else
            i = ii : j = jj
        End If
        ' I*J 行列
        KSetNo = 0
        If i = j Then
            Return STMAT(INDEX1(i))
        End If
        For k = INDEX1(i) + 1 To INDEX1(i + 1) - 1
            If j = INDEX2(k) Then
                Return STMAT(k)
            End If
            If j < INDEX2(k) Then
                KSetNo = k
                Return 0.0
            End If
        Next
        Return 0.0
    End Function

    Public Sub INDSET(ByRef ii As Integer, ByRef jj As Integer)
        Dim k As Integer
        If ii > jj Then
            i = jj : j = ii
        Else
            i = ii : j = jj
        End If
        ' 未登録の要素を拡大格納
        KSetNo = 0
        If i = j Then
            Return
        End If
        ' A column past all of row i's goes in at INDEX1(i + 1), ahead of row i + 1's diagonal.
        For k = INDEX1(i) + 1 To INDEX1(i + 1)
            If k < INDEX1(i + 1) AndAlso j = INDEX2(k) Then
                Return
            End If
            ' Example with three rows: INDSET(1, 3) meets k = 2 = INDEX1(2), so INDEX1(2) and
            ' INDEX1(3) become 3 and 4, slots 2 to 4 shift up and slot 2 takes column 3. STMAT is
            ' not shifted, so all registration must come before MATSET.
            If k = INDEX1(i + 1) OrElse j < INDEX2(k) Then
                For l = i + 1 To NNMAX
                    INDEX1(l) = INDEX1(l) + 1
                Next

                For l = INDEX1(NNMAX) To k Step -1
                    INDEX2(l) = INDEX2(l - 1)
                Next
                INDEX2(k) = j
                Return
            End If
        Next
    End Sub


    Public Sub MATSET(ByRef ii As Integer, ByRef jj As Integer, ByRef RR As Double)
        Dim k As Integer
        If ii > jj Then
            i = jj : j = ii
        Else
            i = ii : j = jj
        End If
        If i = j Then
            STMAT(INDEX1(i)) = STMAT(INDEX1(i)) + RR
            Return
        End If
        ' A pair never registered through INDSET is ignored.
        For k = INDEX1(i) + 1 To INDEX1(i + 1) - 1
            If j = INDEX2(k) Then
                STMAT(k) = STMAT(k) + RR
                Return
            End If
        Next
    End Sub

End Class
