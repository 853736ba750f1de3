' Computes an element's centroid from node coordinates in the GRID table and returns {x, y, z,
' distance from origin}. CBAR and CBUSH take the midpoint of two nodes, CQUAD4 takes the mean of
' four nodes, and any other ETYPE gets back the unchanged initial values. For example, nodes
' (0,0,0) and (2,4,4) give {1, 2, 2, 3}.
Partial Public Class STR

    '各要素の重心位置
    Public Function G0(ByVal C2 As XElement) As Double()
        Dim X1 As Double
        Dim X2 As Double
        Dim Y1 As Double
        Dim Y2 As Double
        Dim Z1 As Double
        Dim Z2 As Double
        Dim i As Integer

        Dim GC() As Double = {999999, 999999, 999999, 999999}

        If C2.@ETYPE = "CBAR" Or C2.@ETYPE = "CBUSH" Then

            ' Node numbers come from the GN children in order; a number absent from GRID_Hash
            ' yields Nothing, and reading X from it then fails.
            X1 = GRID(C2.<GN>(0).Value).X
            Y1 = GRID(C2.<GN>(0).Value).Y
            Z1 = GRID(C2.<GN>(0).Value).Z
            X2 = GRID(C2.<GN>(1).Value).X
            Y2 = GRID(C2.<GN>(1).Value).Y
            Z2 = GRID(C2.<GN>(1).Value).Z

            GC(0) = (X1 + X2) / 2
            GC(1) = (Y1 + Y2) / 2
            GC(2) = (Z1 + Z2) / 2
            GC(3) = Math.Sqrt(GC(0) ^ 2 + GC(1) ^ 2 + GC(2) ^ 2)

        ElseIf C2.@ETYPE = "CQUAD4" Then

            GC(0) = 0
            GC(1) = 0
            GC(2) = 0
            For i = 0 To 3
                Dim xi As Double
                Dim yi As Double
                Dim zi As Double
                xi = GRID(C2.<GN>(i).Value).X
                yi = GRID(C2.<GN>(i).Value).Y
                zi = GRID(C2.<GN>(i).Value).Z
                GC(0) = GC(0) + xi / 4
                GC(1) = GC(1) + yi / 4
                GC(2) = GC(2) + zi / 4
            Next

            GC(3) = Math.Sqrt(GC(0) ^ 2 + GC(1) ^ 2 + GC(2) ^ 2)

        End If

        G0 = GC

    End Function

End Class
