' Fits and evaluates a curve Y(X), either through NP points or from a closed-form rule chosen by
' IHOK. NP is set first, because its setter clears all arrays. The points are then filled, CALL1
' fits per-segment cubics A..D by solving small systems through DREN in the shared scratch arrays
' E, F and G, and Yout evaluates them. XYHENKAN and Eeff work around the current point X0, Y0, and
' BukSet and BukGet snapshot and restore the points.
Imports System.Math
Public Class HOKAN3


    Public ID As Integer    '????????
    Private NPD As Integer
    Public IHOK As Integer
    Public TITLE As String
    ''' <summary>
    ''' Points are 1-based; for IHOK 4, 6 and 8 the first one or two entries hold the rule's
    ''' parameters instead of curve points.
    ''' </summary>
    Public X() As Double
    Public Y() As Double
    ''' <summary>
    ''' Segment I, between X(I) and X(I+1), is Y = A·X³ + B·X² + C·X + D; element 0 holds the
    ''' parameters of IHOK 4, 6 and 8.
    ''' </summary>
    Public A() As Double
    Public B() As Double
    Public C() As Double
    Public D() As Double
    Private Xbuk() As Double
    Private Ybuk() As Double
    Public Y0 As Double
    Public X0 As Double
    ''' <summary>
    ''' Set by Yout to the C coefficient of the segment it used; left unchanged for IHOK 4, 6 and 8.
    ''' </summary>
    Public EEE As Double
    ''' <summary>
    ''' Scratch right-hand side, matrix and solution for DREN, shared by DKAN2 and DLIN3; each
    ''' caller copies G out before the next solve overwrites it.
    ''' </summary>
    Private E(3) As Double
    Private F(3, 3) As Double
    Private G(3) As Double


    ''' <summary>
    ''' Moves X0 by XU and sets Y0 from the current fit, then translates points so X0 stays inside
    ''' the inner points; HENKOU becomes 1 if any point moved. A..D are not refitted here, so Yout
    ''' keeps the old curve until CALL1 runs again.
    ''' </summary>
    Sub XYHENKAN(ByVal XU As Double, ByRef HENKOU As Byte)   '?????????
        Dim I As Integer
        Dim DX As Double
        Dim DY As Double

        DX = 0.0
        DY = 0.0
        X0 = X0 + XU
        Y0 = Yout(X0)
        HENKOU = 0
        ' The whole set shifts so that X(2) or X(4), whichever X0 has passed, lands exactly on
        ' (X0, Y0).
        If NP = 5 Then
            If X(2) > X0 Then
                DX = X0 - X(2)
                DY = Y0 - Y(2)
                For I = 1 To NP
                    X(I) = X(I) + DX
                    Y(I) = Y(I) + DY
                Next
                HENKOU = 1
            End If

            If X(4) < X0 Then
                DX = X0 - X(4)
                DY = Y0 - Y(4)
                For I = 1 To NP
                    X(I) = X(I) + DX
                    Y(I) = Y(I) + DY
                Next
                HENKOU = 1
            End If
        End If

        ' Points 3 to 5 slide first, and the 0.9999 factor stops X(3) or X(5) just short of its
        ' outer neighbour so X stays increasing. Example: with X(1..7) = 0..6 and X0 = 1.5, X(3)=2
        ' exceeds X0 and X(2)=1 does not, so points 3–5 move by −0.5 to 1.5, 2.5 and 3.5.
        If NP = 7 Then
            If X(3) > X0 Then
                If X(2) >= X0 Then
                    DX = (X(2) - X(3)) * 0.9999
                    DY = (Y(2) - Y(3)) * 0.9999
                Else
                    DX = X0 - X(3)
                    DY = Y0 - Y(3)
                End If
                For I = 3 To 5
                    X(I) = X(I) + DX
                    Y(I) = Y(I) + DY
                Next
                HENKOU = 1
            End If

            If X(5) < X0 Then
                If X(6) <= X0 Then
                    DX = (X(6) - X(5)) * 0.9999
                    DY = (Y(6) - Y(5)) * 0.9999
                Else
                    DX = X0 - X(5)
                    DY = Y0 - Y(5)
                End If
                For I = 3 To 5
                    X(I) = X(I) + DX
                    Y(I) = Y(I) + DY
                Next
                HENKOU = 1
            End If

            ' The whole set moves only if X0 is still outside X(2)..X(6) after the slide.
            If X(2) > X0 Then
                DX = X0 - X(2)
                DY = Y0 - Y(2)
                For I = 1 To NP
                    X(I) = X(I) + DX
                    Y(I) = Y(I) + DY
                Next
                HENKOU = 1
            End If

            If X(6) < X0 Then
                DX = X0 - X(6)
                DY = Y0 - Y(6)
                For I = 1 To NP
                    X(I) = X(I) + DX
                    Y(I) = Y(I) + DY
                Next
                HENKOU = 1
            End If

        End If

    End Sub

    ''' <summary>
    ''' Every array copied here must exist, so NP must be set first; Xbuk, Ybuk, E, F and G are not
    ''' copied and the clone refers to the same arrays as the original.
    ''' </summary>
    Public Function Clone() As Object
        Dim MYCLONE As HOKAN3
        MYCLONE = DirectCast(Me.MemberwiseClone(), HOKAN3)
        MYCLONE.X = DirectCast(Me.X.Clone(), Double())
        MYCLONE.Y = DirectCast(Me.Y.Clone(), Double())
        MYCLONE.A = DirectCast(Me.A.Clone(), Double())
        MYCLONE.B = DirectCast(Me.B.Clone(), Double())
        MYCLONE.C = DirectCast(Me.C.Clone(), Double())
        MYCLONE.D = DirectCast(Me.D.Clone(), Double())
        Return MYCLONE
    End Function


    ''' <summary>
    ''' ReDim without Preserve discards every point and coefficient, so NP must be set before X and
    ''' Y are filled.
    ''' </summary>
    Public Property NP() As Integer  '?????????
        Get
            Return NPD
        End Get

        Set(ByVal value As Integer)
            NPD = value
            ReDim X(NPD)
            ReDim Y(NPD)
            ReDim A(NPD - 1)
            ReDim B(NPD - 1)
            ReDim C(NPD - 1)
            ReDim D(NPD - 1)
        End Set
    End Property

    ''' <summary>
    ''' BukGet needs a prior BukSet with the same NP; the coefficients A..D are not saved.
    ''' </summary>
    Sub BukSet()     '??????????????
        Dim KK As Integer

        ReDim Xbuk(NPD)
        ReDim Ybuk(NPD)
        For KK = 1 To NPD
            Ybuk(KK) = Y(KK)
            Xbuk(KK) = X(KK)
        Next
    End Sub

    Sub BukGet()    '?????????????
        Dim KK As Integer

        For KK = 1 To NPD
            Y(KK) = Ybuk(KK)
            X(KK) = Xbuk(KK)
        Next
    End Sub

    ''' <summary>
    ''' IHOK 4, 6 and 8 only store rule parameters. NP = 2 or IHOK = 1 gives straight chords, and NP
    ''' = 3 gives one parabola through all points, copied to both segments. Every other case builds
    ''' cubics that match the end values and end slopes of each segment.
    ''' </summary>
    Public Sub CALL1()
        Dim CM As Double
        Dim CC As Double
        Dim CD As Double
        Dim TCL As Double
        Dim TCR As Double
        Dim I As Long

        If IHOK = 4 Then
            C(0) = X(1)
            D(0) = Y(1)
        ElseIf IHOK = 6 Then
            C(0) = X(1)
        ElseIf IHOK = 8 Then
            C(0) = Y(1) / X(1)
        ElseIf NP = 2 Then
            Call DLIN1(X(1), Y(1), X(2), Y(2), CC, CD)
            A(1) = 0
            B(1) = 0
            C(1) = CC
            D(1) = CD
        ElseIf IHOK = 1 Then
            For I = 1 To NP - 1
                Call DLIN1(X(I), Y(I), X(I + 1), Y(I + 1), CC, CD)
                A(I) = 0
                B(I) = 0
                C(I) = CC
                D(I) = CD
            Next
        ElseIf NP = 3 Then
            Call DKAN2(X(1), Y(1), X(2), Y(2), X(3), Y(3), CM, CC, CD)
            A(1) = 0
            B(1) = CM
            C(1) = CC
            D(1) = CD
            A(2) = 0
            B(2) = CM
            C(2) = CC
            D(2) = CD
        Else
            ' The slope at inner node X(k) comes from the parabola through points k−1..k+1, and
            ' TCL reuses the last TCR so neighbouring cubics share that slope. The end segments
            ' take both slopes from their own parabola, or, for IHOK 11, from the chord, which
            ' makes that cubic the chord itself.
            For I = 1 To NP - 1
                If I = 1 Then
                    If IHOK = 11 Then
                        Call DLIN1(X(I), Y(I), X(I + 1), Y(I + 1), CC, CD)
                        CM = 0
                    Else
                        Call DKAN2(X(I), Y(I), X(I + 1), Y(I + 1), X(I + 2), Y(I + 2), CM, CC, CD)
                    End If

                    TCL = 2 * CM * X(I) + CC
                    TCR = 2 * CM * X(I + 1) + CC
                ElseIf I = NP - 1 Then
                    If IHOK = 11 Then
                        Call DLIN1(X(I), Y(I), X(I + 1), Y(I + 1), CC, CD)
                        CM = 0
                    Else
                        Call DKAN2(X(I - 1), Y(I - 1), X(I), Y(I), X(I + 1), Y(I + 1), CM, CC, CD)
                    End If

                    TCL = 2 * CM * X(I) + CC
                    TCR = 2 * CM * X(I + 1) + CC
                Else
                    Call DKAN2(X(I), Y(I), X(I + 1), Y(I + 1), X(I + 2), Y(I + 2), CM, CC, CD)
                    TCL = TCR
                    TCR = 2 * CM * X(I + 1) + CC
                End If

                Call DLIN3(X(I), Y(I), X(I + 1), Y(I + 1), TCL, TCR, A(I), B(I), C(I), D(I))
            Next

        End If
    End Sub


    ''' <summary>
    ''' When the X values lie within 1e-6 of each other the slope is taken as 0, so D1 becomes Y2.
    ''' </summary>
    Sub DLIN1(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByRef C1 As Double, ByRef D1 As Double)
        'X1,Y1,X2,Y2 ?@??
        '???Y=C1*X+D1?@?@????

        If Math.Abs(X2 - X1) < 0.000001 Then
            C1 = 0
        Else
            C1 = (Y2 - Y1) / (X2 - X1)
        End If
        D1 = Y2 - C1 * X2

    End Sub


    ''' <summary>
    ''' Finds the parabola through three points. Equal X values make DREN's determinant zero, and
    ''' the Double results then become infinite or NaN.
    ''' </summary>
    Sub DKAN2(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal X3 As Double, ByVal Y3 As Double, ByRef B As Double, ByRef C As Double, ByRef D As Double)
        'X1,Y1... ??????
        '????B,C,D

        Dim I As Long

        E(1) = Y1
        E(2) = Y2
        E(3) = Y3

        F(1, 1) = X1 ^ 2
        F(1, 2) = X1
        F(2, 1) = X2 ^ 2
        F(2, 2) = X2
        F(3, 1) = X3 ^ 2
        F(3, 2) = X3

        For I = 1 To 3
            F(I, 3) = 1
        Next

        Call DREN(E, F, G)

        B = G(1)
        C = G(2)
        D = G(3)

    End Sub

    ''' <summary>
    ''' Finds the cubic whose rise is Y2 − Y1 and whose derivative 3A·X² + 2B·X + C equals T1 at X1
    ''' and T2 at X2. D is then chosen so that (X1, Y1) lies on the curve.
    ''' </summary>
    Sub DLIN3(ByVal X1 As Double, ByVal Y1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal T1 As Double, ByVal T2 As Double, ByRef A As Double, ByRef B As Double, ByRef C As Double, ByRef D As Double)
        'X1,Y1...??????
        'T1?dX1?@T2?dX2?@???
        '????A,B,C,D

        E(1) = Y2 - Y1
        E(2) = T1
        E(3) = T2

        F(1, 1) = X2 ^ 3 - X1 ^ 3
        F(1, 2) = X2 ^ 2 - X1 ^ 2
        F(1, 3) = X2 - X1
        F(2, 1) = 3 * X1 ^ 2
        F(2, 2) = 2 * X1
        F(2, 3) = 1
        F(3, 1) = 3 * X2 ^ 2
        F(3, 2) = 2 * X2
        F(3, 3) = 1

        Call DREN(E, F, G)

        A = G(1)
        B = G(2)
        C = G(3)
        D = Y1 - A * X1 ^ 3 - B * X1 ^ 2 - C * X1

    End Sub


    ''' <summary>
    ''' Uses Cramer's rule for F·G = E, with DEM as the determinant and indices 1..3 only. A
    ''' singular F yields infinite or NaN Doubles, not an error.
    ''' </summary>
    Sub DREN(ByVal E() As Double, ByVal F(,) As Double, ByRef G() As Double)
        Dim DEM As Double

        DEM = F(1, 1) * F(2, 2) * F(3, 3) + F(2, 1) * F(3, 2) * F(1, 3) _
            + F(1, 2) * F(2, 3) * F(3, 1) - (F(3, 1) * F(2, 2) * F(1, 3) _
            + F(1, 2) * F(2, 1) * F(3, 3) + F(1, 1) * F(3, 2) * F(2, 3))
        G(1) = (E(1) * F(2, 2) * F(3, 3) + E(2) * F(3, 2) * F(1, 3) _
            + E(3) * F(1, 2) * F(2, 3) - (E(1) * F(3, 2) * F(2, 3) _
            + E(2) * F(1, 2) * F(3, 3) + E(3) * F(2, 2) * F(1, 3))) / DEM
        G(2) = (E(1) * F(3, 1) * F(2, 3) + E(2) * F(1, 1) * F(3, 3) _
            + E(3) * F(2, 1) * F(1, 3) - (E(1) * F(2, 1) * F(3, 3) _
            + E(2) * F(1, 3) * F(3, 1) + E(3) * F(1, 1) * F(2, 3))) / DEM
        G(3) = (E(1) * F(2, 1) * F(3, 2) + E(2) * F(1, 2) * F(3, 1) _
            + E(3) * F(1, 1) * F(2, 2) - (E(1) * F(3, 1) * F(2, 2) _
            + E(2) * F(3, 2) * F(1, 1) + E(3) * F(2, 1) * F(1, 2))) / DEM

    End Sub


    ''' <summary>
    ''' For Xi outside X(1)..X(NP) the first or last cubic is extrapolated; the segment search needs
    ''' X in ascending order.
    ''' </summary>
    Public Function Yout(ByVal Xi As Double) As Double    '??????X????Y
        Dim YI As Double = Nothing
        Dim J As Integer

        If IHOK = 4 Then
            YI = C(0) * Xi / (Abs(Xi) + D(0))

        ElseIf IHOK = 6 Then
            YI = Sign(Xi) * C(0) * Sqrt(Math.Abs(Xi))

        ElseIf IHOK = 8 Then
            If Xi > X(1) Then
                YI = Y(2) + (Y(1) - Y(2)) * 2 ^ (-2 * (Abs(Xi) - X(1)) / (X(2) - X(1)))
            ElseIf Xi >= -X(1) Then
                YI = C(0) * Xi
            Else
                YI = Y(2) + (Y(1) - Y(2)) * 2 ^ (-2 * (Abs(Xi) - X(1)) / (X(2) - X(1)))
                YI = -YI
            End If

        Else
            If Xi < X(1) Then
                J = 1
                YI = A(J) * Xi ^ 3 + B(J) * Xi ^ 2 + C(J) * Xi + D(J)
                EEE = C(J)
            ElseIf Xi >= X(NP) Then
                J = NP - 1
                YI = A(J) * Xi ^ 3 + B(J) * Xi ^ 2 + C(J) * Xi + D(J)
                EEE = C(J)
            Else
                ' The first X(J) above Xi ends the segment: with X = 0, 1, 2 and Xi = 1.5 the loop
                ' stops at J = 3 and uses segment 2.
                For J = 1 To NP
                    If Xi < X(J) Then
                        YI = A(J - 1) * Xi ^ 3 + B(J - 1) * Xi ^ 2 + C(J - 1) * Xi + D(J - 1)
                        EEE = C(J - 1)
                        Exit For
                    End If
                Next
            End If
        End If

        Return YI

    End Function


    Public Function Eeff(ByVal DXi As Double) As Double  '??????????????
        Dim EEEE As Double
        Dim YY As Double
        Dim YY0 As Double

        YY = Yout(X0 + DXi)
        YY0 = Yout(X0)
        ' Returns the secant slope from X0 to X0 + DXi; for a near-zero DXi it returns EEE, which
        ' the Yout(X0) call just above has set for the point-based fits.
        If Abs(DXi) > 0.0000000001 Then
            EEEE = (YY - YY0) / DXi
        Else
            EEEE = EEE
        End If

        Eeff = EEEE

    End Function

End Class
