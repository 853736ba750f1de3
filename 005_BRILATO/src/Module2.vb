' Numeric helpers for a model of nodes and two-node members: eliminating one unknown from a linear
' system, member length, member axis transformations, end-offset matrices, the cosine between
' vectors, and tolerant parsing of text fields. The YoGen variants share one construction. Local x
' runs along the member from NodI to NodJ, local z is x crossed with a reference direction, and
' local y is z crossed with x; the result is the 3×3 TT whose rows are those axes. All arrays are
' used from index 1.
Imports System.Math
Module Module2

    ''' <summary>
    ''' Eliminates unknown MX from the M6×M6 system S, F: every other equation subtracts
    ''' S(J,MX)/S(MX,MX) times equation MX, and then row MX, column MX and F(MX) are cleared. Row
    ''' and column MX are read throughout the loop and zeroed only afterwards. S(MX,MX) must be
    ''' nonzero, and the Byte indices limit the size to 255.
    ''' </summary>
    Sub PINS(ByRef MX As Byte, ByRef M6 As Byte, ByRef S(,) As Double, ByRef F() As Double)
        Dim J As Byte
        Dim K As Byte
        '                      S(J,K)=K?s???}?gJGN?j?s?N?c???[?X[9(H)4]x???j
        '                      F()  = ?r???{?P?b?gJGN?j?s?N?c???[?X[9(H)8]x???j
        '                      M6   = ?g?^?t?@ÅÉ[89(H)6]x???j
        '                      MX   = ?k?^?t?@Åí?X[89(H)10]x???j
        For J = 1 To M6
            If J <> MX Then
                For K = 1 To M6
                    If K <> MX Then
                        S(J, K) = S(J, K) - (S(J, MX) * S(MX, K)) / S(MX, MX)
                    End If
                Next
                F(J) = F(J) - (S(J, MX) * F(MX) / S(MX, MX))
            End If
        Next
        For J = 1 To M6
            S(J, MX) = 0
            S(MX, J) = 0
        Next
        F(MX) = 0
    End Sub

    ''' <summary>
    ''' Returns the straight-line distance between the two nodes' X, Y, Z.
    ''' </summary>
    Function SpanL(ByRef NodI As GRID, ByRef NodJ As GRID) As Double
        Dim DX As Double
        Dim DY As Double
        Dim DZ As Double
        Dim LX As Double

        DX = NodI.X - NodJ.X
        DY = NodI.Y - NodJ.Y
        DZ = NodI.Z - NodJ.Z

        LX = Sqrt(DX ^ 2 + DY ^ 2 + DZ ^ 2)
        SpanL = LX

    End Function

    ''' <summary>
    ''' NodV's coordinates are used directly as the reference direction, not relative to NodI. NodI
    ''' and NodJ must differ and that direction must not be parallel to the member, or a divisor
    ''' becomes zero. Example: a member along global X with NodV = (0, 1, 0) gives x = (1,0,0), z =
    ''' (0,0,1), y = (0,1,0), so TT is the identity.
    ''' </summary>
    Sub YoGen(ByRef NodI As GRID, ByRef NodJ As GRID, ByRef NodV As GRID, ByRef TT(,) As Double)
        Dim DC(3, 3) As Double
        Dim [IN] As Integer
        Dim IM As Integer


        Dim DXX, DYY, DZZ, LNK_NL As Double

        Dim DXI_J, DYI_J, DZI_J, LI_J As Double
        DXI_J = NodI.X - NodJ.X
        DYI_J = NodI.Y - NodJ.Y
        DZI_J = NodI.Z - NodJ.Z
        LI_J = Sqrt(DXI_J ^ 2 + DYI_J ^ 2 + DZI_J ^ 2)

        DC(1, 1) = (NodJ.X - NodI.X) / LI_J
        DC(2, 1) = (NodJ.Y - NodI.Y) / LI_J
        DC(3, 1) = (NodJ.Z - NodI.Z) / LI_J

        DXX = DC(2, 1) * NodV.Z - DC(3, 1) * NodV.Y
        DYY = DC(3, 1) * NodV.X - DC(1, 1) * NodV.Z
        DZZ = DC(1, 1) * NodV.Y - DC(2, 1) * NodV.X
        LNK_NL = Sqrt(DXX ^ 2 + DYY ^ 2 + DZZ ^ 2)

        DC(1, 3) = DXX / LNK_NL
        DC(2, 3) = DYY / LNK_NL
        DC(3, 3) = DZZ / LNK_NL

        DC(1, 2) = DC(2, 3) * DC(3, 1) - DC(3, 3) * DC(2, 1)
        DC(2, 2) = DC(3, 3) * DC(1, 1) - DC(1, 3) * DC(3, 1)
        DC(3, 2) = DC(1, 3) * DC(2, 1) - DC(2, 3) * DC(1, 1)

        For [IN] = 1 To 3
            For IM = 1 To 3
                ' TT is the transpose of DC, whose columns are the local axes.
                TT([IN], IM) = DC(IM, [IN])
            Next
        Next
    End Sub


    ''' <summary>
    ''' Works like YoGen, but I0 = 1 reads the nodes' X0, Y0, Z0 and any other value reads X, Y, Z.
    ''' </summary>
    Sub YoGenBane(ByVal I0 As Integer, ByRef NodI As GRID, ByRef NodJ As GRID, ByRef NodV As GRID, ByRef TT(,) As Double)
        Dim DC(3, 3) As Double
        Dim [IN] As Integer
        Dim IM As Integer


        Dim DXX, DYY, DZZ, LNK_NL As Double

        Dim DXI_J, DYI_J, DZI_J, LI_J As Double

        If I0 = 1 Then
            DXI_J = NodI.X0 - NodJ.X0
            DYI_J = NodI.Y0 - NodJ.Y0
            DZI_J = NodI.Z0 - NodJ.Z0
            LI_J = Sqrt(DXI_J ^ 2 + DYI_J ^ 2 + DZI_J ^ 2)

            DC(1, 1) = (NodJ.X0 - NodI.X0) / LI_J
            DC(2, 1) = (NodJ.Y0 - NodI.Y0) / LI_J
            DC(3, 1) = (NodJ.Z0 - NodI.Z0) / LI_J

            DXX = DC(2, 1) * NodV.Z0 - DC(3, 1) * NodV.Y0
            DYY = DC(3, 1) * NodV.X0 - DC(1, 1) * NodV.Z0
            DZZ = DC(1, 1) * NodV.Y0 - DC(2, 1) * NodV.X0
        Else
            DXI_J = NodI.X - NodJ.X
            DYI_J = NodI.Y - NodJ.Y
            DZI_J = NodI.Z - NodJ.Z
            LI_J = Sqrt(DXI_J ^ 2 + DYI_J ^ 2 + DZI_J ^ 2)

            DC(1, 1) = (NodJ.X - NodI.X) / LI_J
            DC(2, 1) = (NodJ.Y - NodI.Y) / LI_J
            DC(3, 1) = (NodJ.Z - NodI.Z) / LI_J

            DXX = DC(2, 1) * NodV.Z - DC(3, 1) * NodV.Y
            DYY = DC(3, 1) * NodV.X - DC(1, 1) * NodV.Z
            DZZ = DC(1, 1) * NodV.Y - DC(2, 1) * NodV.X
        End If


        LNK_NL = Sqrt(DXX ^ 2 + DYY ^ 2 + DZZ ^ 2)

        DC(1, 3) = DXX / LNK_NL
        DC(2, 3) = DYY / LNK_NL
        DC(3, 3) = DZZ / LNK_NL

        DC(1, 2) = DC(2, 3) * DC(3, 1) - DC(3, 3) * DC(2, 1)
        DC(2, 2) = DC(3, 3) * DC(1, 1) - DC(1, 3) * DC(3, 1)
        DC(3, 2) = DC(1, 3) * DC(2, 1) - DC(2, 3) * DC(1, 1)

        For [IN] = 1 To 3
            For IM = 1 To 3
                TT([IN], IM) = DC(IM, [IN])
            Next
        Next
    End Sub

    '  ********************************************
    Sub YoGen0(ByRef NodI As GRID, ByRef NodJ As GRID, ByRef TT(,) As Double)
        Dim DC(3, 3) As Double
        Dim [IN] As Integer
        Dim IM As Integer


        Dim DXX, DYY, DZZ, LNK_NL As Double

        Dim DXI_J, DYI_J, DZI_J, LI_J As Double
        DXI_J = NodI.X - NodJ.X
        DYI_J = NodI.Y - NodJ.Y
        DZI_J = NodI.Z - NodJ.Z
        LI_J = Sqrt(DXI_J ^ 2 + DYI_J ^ 2 + DZI_J ^ 2)

        DC(1, 1) = (NodJ.X - NodI.X) / LI_J
        DC(2, 1) = (NodJ.Y - NodI.Y) / LI_J
        DC(3, 1) = (NodJ.Z - NodI.Z) / LI_J

        Dim NodV As New GRID
        ' The reference is global Y when the member's x component is at least as large in size as
        ' its y component, and global X otherwise. A member parallel to the chosen axis would need
        ' the opposite inequality, so the cross product never vanishes for a member of nonzero
        ' length.
        If Abs(DC(1, 1)) >= Abs(DC(2, 1)) Then
            NodV.X = 0.0
            NodV.Y = 1.0
            NodV.Z = 0.0
        Else
            NodV.X = 1.0
            NodV.Y = 0.0
            NodV.Z = 0.0
        End If
        DXX = DC(2, 1) * NodV.Z - DC(3, 1) * NodV.Y
        DYY = DC(3, 1) * NodV.X - DC(1, 1) * NodV.Z
        DZZ = DC(1, 1) * NodV.Y - DC(2, 1) * NodV.X
        LNK_NL = Sqrt(DXX ^ 2 + DYY ^ 2 + DZZ ^ 2)

        DC(1, 3) = DXX / LNK_NL
        DC(2, 3) = DYY / LNK_NL
        DC(3, 3) = DZZ / LNK_NL

        DC(1, 2) = DC(2, 3) * DC(3, 1) - DC(3, 3) * DC(2, 1)
        DC(2, 2) = DC(3, 3) * DC(1, 1) - DC(1, 3) * DC(3, 1)
        DC(3, 2) = DC(1, 3) * DC(2, 1) - DC(2, 3) * DC(1, 1)

        For [IN] = 1 To 3
            For IM = 1 To 3
                TT([IN], IM) = DC(IM, [IN])
            Next
        Next
    End Sub

    ''' <summary>
    ''' Builds a 12×12 identity with end-offset terms. Translation rows 1–3 (end I) and 7–9 (end J)
    ''' gain the cross product of the rotation columns 4–6 or 10–12 with the offset vector; for
    ''' example, row 1 adds EzI times column 5 minus EyI times column 6.
    ''' </summary>
    Sub OFSET(ByRef ExI As Single, ByRef EyI As Single, ByRef EzI As Single, ByRef ExJ As Single, ByRef EyJ As Single, ByRef EzJ As Single, ByRef Lo(,) As Double)
        Dim I As Integer
        Dim J As Integer

        For I = 1 To 12
            For J = 1 To 12
                Lo(I, J) = 0.0
                If (I = J) Then
                    Lo(I, J) = 1.0
                End If
            Next
        Next

        '  *** I ŸŽ²¶ ***
        Lo(1, 5) = EzI
        Lo(1, 6) = -EyI
        Lo(2, 4) = -EzI
        Lo(2, 6) = ExI
        Lo(3, 4) = EyI
        Lo(3, 5) = -ExI
        '  *** J ŸŽ²¶ ***
        Lo(7, 11) = EzJ
        Lo(7, 12) = -EyJ
        Lo(8, 10) = -EzJ
        Lo(8, 12) = ExJ
        Lo(9, 10) = EyJ
        Lo(9, 11) = -ExJ

    End Sub

    ''' <summary>
    ''' Returns the dot product divided by the product of the lengths; a zero-length vector gives a
    ''' NaN or infinite result.
    ''' </summary>
    Function V2COS(ByRef Xa As Double, ByRef Ya As Double, ByRef Za As Double, ByRef Xb As Double, ByRef Yb As Double, ByRef Zb As Double) As Double
        Dim COS0 As Double
        Dim LA2 As Double
        Dim LB2 As Double
        Dim LAB As Double

        LAB = Xa * Xb + Ya * Yb + Za * Zb
        LA2 = Xa * Xa + Ya * Ya + Za * Za

        LB2 = Xb * Xb + Yb * Yb + Zb * Zb

        COS0 = LAB / Sqrt(LA2 * LB2)

        Return COS0

    End Function

    ''' <summary>
    ''' Works like YoGen but takes raw coordinates, with XV, YV, ZV as the reference direction.
    ''' </summary>
    Sub YoGenXYZ(ByVal XI As Double, ByVal YI As Double, ByVal ZI As Double, ByVal XJ As Double, ByVal YJ As Double, ByVal ZJ As Double, ByVal XV As Double, ByVal YV As Double, ByVal ZV As Double, ByRef TT(,) As Double)

        Dim DXX, DYY, DZZ, LNK_NL As Double

        Dim DC(3, 3) As Double
        Dim DXI_J, DYI_J, DZI_J, LI_J As Double
        Dim I As Integer
        Dim J As Integer

        DXI_J = XI - XJ
        DYI_J = YI - YJ
        DZI_J = ZI - ZJ
        LI_J = Sqrt(DXI_J ^ 2 + DYI_J ^ 2 + DZI_J ^ 2)

        DC(1, 1) = (XJ - XI) / LI_J
        DC(2, 1) = (YJ - YI) / LI_J
        DC(3, 1) = (ZJ - ZI) / LI_J

        DXX = DC(2, 1) * ZV - DC(3, 1) * YV
        DYY = DC(3, 1) * XV - DC(1, 1) * ZV
        DZZ = DC(1, 1) * YV - DC(2, 1) * XV
        LNK_NL = Sqrt(DXX ^ 2 + DYY ^ 2 + DZZ ^ 2)

        DC(1, 3) = DXX / LNK_NL
        DC(2, 3) = DYY / LNK_NL
        DC(3, 3) = DZZ / LNK_NL

        DC(1, 2) = DC(2, 3) * DC(3, 1) - DC(3, 3) * DC(2, 1)
        DC(2, 2) = DC(3, 3) * DC(1, 1) - DC(1, 3) * DC(3, 1)
        DC(3, 2) = DC(1, 3) * DC(2, 1) - DC(2, 3) * DC(1, 1)

        For I = 1 To 3
            For J = 1 To 3
                TT(I, J) = DC(J, I)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Nothing, an empty string (VB's = treats both as vbNullString) and all-blank text read as 0;
    ''' any other text goes to CDbl, which throws if the text is not numeric.
    ''' </summary>
    Function CDblTT(ByVal CARD As String) As Double

        If CARD = vbNullString Then
            CDblTT = 0.0

        ElseIf CARD.Trim() = "" Then

            CDblTT = 0.0
        Else
            CDblTT = CDbl(CARD)
        End If

        Return CDblTT
    End Function

    Function CIntTT(ByVal CARD As String) As Integer

        If CARD = vbNullString Then
            CIntTT = 0

        ElseIf CARD.Trim() = "" Then
            CIntTT = 0

        Else
            ' CInt rounds halves to the nearest even integer and throws on non-numeric text.
            CIntTT = CInt(CARD)
        End If

        Return CIntTT
    End Function

    ''' <summary>
    ''' The digits 1 to 6 map to their value; any other character, including 0, gives 0.
    ''' </summary>
    Function CIntCA(ByVal CARD As Char) As Integer

        If CStr(CARD) = "1" Then
            CIntCA = 1
        ElseIf CStr(CARD) = "2" Then
            CIntCA = 2
        ElseIf CStr(CARD) = "3" Then
            CIntCA = 3
        ElseIf CStr(CARD) = "4" Then
            CIntCA = 4
        ElseIf CStr(CARD) = "5" Then
            CIntCA = 5
        ElseIf CStr(CARD) = "6" Then
            CIntCA = 6
        Else
            CIntCA = 0
        End If

        Return CIntCA
    End Function

End Module
