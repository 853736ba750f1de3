Imports System.Math

''' <summary>
''' Four-node plate/shell element with six degrees of freedom per node in 24-row matrices: 1 and 2
''' are in-plane translations, 3 is the transverse translation, 4 and 5 are rotations, and 6 gets no
''' stiffness from Calc01 before the frame transformation. Arrays are used from index 1; index 0
''' stays unused.
''' </summary>
Public Class QUAD4Class
    Public YOUNG, POISN, THICK, MiTuDo As Double
    Public ITYPE As Integer = 0 '-------itype=0 ISOTROPIC, =1 ANISOTROPIC 
    Public G11, G12, G13, G22, G23, G33 As Double
    Public NOD1, NOD2, NOD3, NOD4 As GRID
    Private NODV As New GRID
    Public SHRQS As Double 'SHEAR CORRECTED FACTORS
    Public BZ(4) As Double
    ''' <summary>
    ''' MAXLYQ = 1 gives a single layer: THICKL = THICK and YB = 0. Surface-indexed arrays still
    ''' need MAXLYQ + 1 = 2 entries.
    ''' </summary>
    Dim MAXLYQ As Integer = 1
    Public AK(24, 24), HMAT(24, 24), MASS(24, 24) As Double
    Public YosoGousei As Integer '=0 minh nhan =1 cho AKS=TRC_x_AKS=TRC_x_AKS_x_TR
    Public XC(4), YC(4) As Double
    Public TT(3, 3) As Double
    ''' <summary>
    ''' CalcXCYCTT runs first so XC, YC and TT always match the current nodes. Outputs are AK and
    ''' HMAT.
    ''' </summary>
    Sub Calc01()
        'THIS PROGRAM SETS UP THE STIFFNESS MATRIX 
        'The program considers full integration
        'of the in-plane shear stiffness
        'and a second order integration of the bending 
        'stiffness.
        Dim BMAT(3, 8), bmats(8) As Double
        Dim DETJ, THICKL, volum, YB As Double
        Dim alpha, qshear As Double
        Dim i, j, k, ip, in1, ikmin1, ikmet2 As Integer
        Dim temAK(3, 8) As Double
        Dim BMAT1(8, 8, MAXLYQ + 1) As Double
        CalcXCYCTT()

        '------INITIALIZE STIFFNESS
        System.Array.Clear(AK, 0, 625)

        Dim cd(3, 3, 4, MAXLYQ + 1) As Double
        Dim I1, J1, K1 As Integer

        '-----Calc Stiffness
        'AAA
        For I1 = 1 To 4
            ' Every Gauss point and layer surface gets the same D; the layer sums read it per
            ' surface.
            For J1 = 1 To MAXLYQ + 1
                'Calc (D)
                '-----------------------------------------------------
                If ITYPE = 0 Then
                    ' Plane-stress D; cd(3,3) is E / (2(1 + POISN)). For E = 200000 and POISN =
                    ' 0.3: 219780, 65934 and 76923. Any ITYPE other than 0 or 1 leaves cd all
                    ' zero, so only the shear block would remain in AK.
                    cd(1, 1, I1, J1) = YOUNG / (1 - POISN * POISN)
                    cd(2, 2, I1, J1) = cd(1, 1, I1, J1)
                    cd(1, 2, I1, J1) = cd(1, 1, I1, J1) * POISN
                    cd(2, 1, I1, J1) = cd(1, 2, I1, J1)
                    cd(3, 3, I1, J1) = 0.5 * YOUNG / (1 + POISN)
                    cd(1, 3, I1, J1) = 0
                    cd(2, 3, I1, J1) = 0
                    cd(3, 1, I1, J1) = 0
                    cd(3, 2, I1, J1) = 0
                ElseIf ITYPE = 1 Then
                    'PHAN DANG BUC LY QUAN dung voi ANISOTROPIC,
                    'do do ITYPE = 1
                    cd(1, 1, I1, J1) = G11
                    cd(2, 2, I1, J1) = G22
                    cd(1, 2, I1, J1) = G12
                    cd(2, 1, I1, J1) = G12
                    cd(3, 3, I1, J1) = G33
                    cd(1, 3, I1, J1) = G13
                    cd(2, 3, I1, J1) = G23
                    cd(3, 1, I1, J1) = G13
                    cd(3, 2, I1, J1) = G23
                End If
            Next J1
        Next I1
        '------------------------------------------------------


        '----------------------------------
        THICKL = THICK / MAXLYQ

        '--------calculate in-plane shear stiffness
        For K1 = 1 To 4
            '-----------------------------------------
            MKBMQ1(K1, XC, YC, BMAT, alpha, DETJ)
            For J1 = 1 To MAXLYQ + 1
                For I1 = 1 To 8
                    For i = 1 To 3
                        temAK(i, I1) = 0
                        For j = 1 To 3
                            temAK(i, I1) = temAK(i, I1) + cd(i, j, K1, J1) * BMAT(j, I1)
                        Next j
                    Next i
                Next I1
                For k = 1 To 8
                    For i = 1 To 8
                        BMAT1(i, k, J1) = 0

                        For j = 1 To 3
                            BMAT1(i, k, J1) = BMAT1(i, k, J1) +
                                   BMAT(j, i) * temAK(j, k)
                        Next j
                    Next i
                Next k
            Next J1
            '----formulate In-plane shear stiffness 
            For J1 = 1 To MAXLYQ
                For I1 = 1 To 4
                    For i = 1 To 4
                        ' In-plane terms go to DOFs 1 and 2 of each node; ikmin1 and ikmet2 pick
                        ' the matching column pair out of the 8 x 8 BMAT1.
                        ip = (i - 1) * 6
                        in1 = (I1 - 1) * 6
                        ikmin1 = (i - 1) * 2
                        ikmet2 = (I1 - 1) * 2
                        ' Trapezoid rule through each layer: Bt D B at its bottom (J1) and top (J1
                        ' + 1) surfaces is averaged and multiplied by the layer thickness. With
                        ' the constant D used here it equals THICK * Bt D B.
                        AK(ip + 1, in1 + 1) = AK(ip + 1, in1 + 1) +
                            alpha * DETJ * 0.5 * THICKL * (BMAT1(ikmin1 + 1, ikmet2 + 1, J1) +
                            BMAT1(ikmin1 + 1, ikmet2 + 1, J1 + 1))
                        AK(ip + 2, in1 + 1) = AK(ip + 2, in1 + 1) +
                            alpha * DETJ * 0.5 * THICKL * (BMAT1(ikmin1 + 2, ikmet2 + 1, J1) +
                            BMAT1(ikmin1 + 2, ikmet2 + 1, J1 + 1))
                        AK(ip + 1, in1 + 2) = AK(ip + 1, in1 + 2) +
                            alpha * DETJ * 0.5 * THICKL * (BMAT1(ikmin1 + 1, ikmet2 + 2, J1) +
                            BMAT1(ikmin1 + 1, ikmet2 + 2, J1 + 1))
                        AK(ip + 2, in1 + 2) = AK(ip + 2, in1 + 2) +
                            alpha * DETJ * 0.5 * THICKL * (BMAT1(ikmin1 + 2, ikmet2 + 2, J1) +
                            BMAT1(ikmin1 + 2, ikmet2 + 2, J1 + 1))

                    Next i
                Next I1
            Next J1


            '----------------------------------------------
            MKBMQ2(K1, XC, YC, BMAT, alpha, DETJ)
            For J1 = 1 To MAXLYQ + 1
                For I1 = 1 To 8
                    For i = 1 To 3
                        temAK(i, I1) = 0
                        For j = 1 To 3
                            temAK(i, I1) = temAK(i, I1) +
                                   cd(i, j, K1, J1) * BMAT(j, I1)
                        Next j
                    Next i
                Next I1
                For k = 1 To 8
                    For i = 1 To 8
                        BMAT1(i, k, J1) = 0
                        For j = 1 To 3
                            BMAT1(i, k, J1) = BMAT1(i, k, J1) +
                                   BMAT(j, i) * temAK(j, k)
                        Next j
                    Next i
                Next k
            Next J1
            '-----formulate bending stiffness (k)
            For J1 = 1 To MAXLYQ
                ' YB is the mid-depth of layer J1 measured from the mid-surface. With MAXLYQ = 1
                ' it is 0; with THICK = 0.2 and MAXLYQ = 2, layer 1 gives -0.1 + 0.1 * 0.5 =
                ' -0.05.
                YB = -0.5 * THICK + THICKL * (J1 - 0.5)
                For I1 = 1 To 4
                    For i = 1 To 4
                        ' Offset 3 maps the bending rows to DOFs 4 and 5 of each node.
                        ip = (i - 1) * 6 + 3
                        in1 = (I1 - 1) * 6 + 3
                        ikmin1 = (i - 1) * 2
                        ikmet2 = (I1 - 1) * 2
                        ' Integrates z squared times D through the layer, taking D as linear
                        ' between its two surfaces: the sum term is the mean and the difference
                        ' term the slope. With YB = 0 this reduces to THICK^3 / 12 times Bt D B,
                        ' e.g. 0.2^3 / 12 = 0.000667.
                        AK(ip + 1, in1 + 1) = AK(ip + 1, in1 + 1) +
                            alpha * DETJ * (0.5 * THICKL * (YB * YB +
                            THICKL * THICKL / 12) * (BMAT1(ikmin1 + 1, ikmet2 + 1, J1 + 1) +
                            BMAT1(ikmin1 + 1, ikmet2 + 1, J1)) +
                            YB * THICKL * THICKL / 6 *
                            (BMAT1(ikmin1 + 1, ikmet2 + 1, J1 + 1) -
                            BMAT1(ikmin1 + 1, ikmet2 + 1, J1)))
                        AK(ip + 2, in1 + 1) = AK(ip + 2, in1 + 1) +
                            alpha * DETJ * (0.5 * THICKL * (YB * YB +
                            THICKL * THICKL / 12) * (BMAT1(ikmin1 + 2, ikmet2 + 1, J1 + 1) +
                            BMAT1(ikmin1 + 2, ikmet2 + 1, J1)) +
                            YB * THICKL * THICKL / 6 *
                            (BMAT1(ikmin1 + 2, ikmet2 + 1, J1 + 1) -
                            BMAT1(ikmin1 + 2, ikmet2 + 1, J1)))
                        AK(ip + 1, in1 + 2) = AK(ip + 1, in1 + 2) +
                            alpha * DETJ * (0.5 * THICKL * (YB * YB +
                            THICKL * THICKL / 12) * (BMAT1(ikmin1 + 1, ikmet2 + 2, J1 + 1) +
                            BMAT1(ikmin1 + 1, ikmet2 + 2, J1)) +
                            YB * THICKL * THICKL / 6 *
                            (BMAT1(ikmin1 + 1, ikmet2 + 2, J1 + 1) -
                            BMAT1(ikmin1 + 1, ikmet2 + 2, J1)))
                        AK(ip + 2, in1 + 2) = AK(ip + 2, in1 + 2) +
                            alpha * DETJ * (0.5 * THICKL * (YB * YB +
                            THICKL * THICKL / 12) * (BMAT1(ikmin1 + 2, ikmet2 + 2, J1 + 1) +
                            BMAT1(ikmin1 + 2, ikmet2 + 2, J1)) +
                            YB * THICKL * THICKL / 6 *
                            (BMAT1(ikmin1 + 2, ikmet2 + 2, J1 + 1) -
                            BMAT1(ikmin1 + 2, ikmet2 + 2, J1)))
                    Next i
                Next I1
            Next J1
        Next K1
        '---------------------------------------AAA
        '------ndims=3
        'BBB
        qshear = 0.833333333333333
        ' Transverse shear is integrated with one point in one direction and two in the other.
        ' MKBMQ3 fixes eta = 0 with weight 2, and MKBMQ4 does the reverse. This reduced order
        ' keeps the shear terms from over-stiffening thin plates, so do not move them into the 2x2
        ' loop above.
        For K1 = 1 To 2
            MKBMQ3(K1, XC, YC, bmats, alpha, DETJ)
            ' volum carries the weight 2 from MKBMQ3/4, the 5/6 factor and SHRQS. SHRQS is 0 until
            ' a caller sets it, and then every transverse shear term added below is zero.
            volum = alpha * DETJ * THICK * qshear * SHRQS
            For I1 = 1 To 4
                For i = 1 To 4
                    ' Offset 2 places ip + 1 on DOF 3 (w) and ip + 2 on DOF 4. bmats holds a
                    ' (dN/dy, -N) pair per node, coupling w with the first rotation.
                    ip = (i - 1) * 6 + 2
                    in1 = (I1 - 1) * 6 + 2
                    ikmin1 = (i - 1) * 2
                    ikmet2 = (I1 - 1) * 2
                    AK(ip + 1, in1 + 1) = AK(ip + 1, in1 + 1) +
                        volum * bmats(ikmin1 + 1) * bmats(ikmet2 + 1)
                    AK(ip + 1, in1 + 2) = AK(ip + 1, in1 + 2) +
                        volum * bmats(ikmin1 + 1) * bmats(ikmet2 + 2)
                    AK(ip + 2, in1 + 1) = AK(ip + 2, in1 + 1) +
                        volum * bmats(ikmin1 + 2) * bmats(ikmet2 + 1)
                    AK(ip + 2, in1 + 2) = AK(ip + 2, in1 + 2) +
                        volum * bmats(ikmin1 + 2) * bmats(ikmet2 + 2)

                Next i
            Next I1
            '-----------------------------------
            MKBMQ4(K1, XC, YC, bmats, alpha, DETJ)
            volum = alpha * DETJ * THICK * qshear * SHRQS
            For I1 = 1 To 4
                For i = 1 To 4
                    ' Same base, but the second entry goes to ip + 3, DOF 5: MKBMQ4 pairs dN/dx
                    ' with +N for the second rotation.
                    ip = (i - 1) * 6 + 2
                    in1 = (I1 - 1) * 6 + 2
                    ikmin1 = (i - 1) * 2
                    ikmet2 = (I1 - 1) * 2
                    AK(ip + 1, in1 + 1) = AK(ip + 1, in1 + 1) +
                        volum * bmats(ikmin1 + 1) * bmats(ikmet2 + 1)
                    AK(ip + 1, in1 + 3) = AK(ip + 1, in1 + 3) +
                        volum * bmats(ikmin1 + 1) * bmats(ikmet2 + 2)
                    AK(ip + 3, in1 + 1) = AK(ip + 3, in1 + 1) +
                        volum * bmats(ikmin1 + 2) * bmats(ikmet2 + 1)
                    AK(ip + 3, in1 + 3) = AK(ip + 3, in1 + 3) +
                        volum * bmats(ikmin1 + 2) * bmats(ikmet2 + 2)

                Next i
            Next I1
        Next K1
        'BBB
        'Transformation of In-plane Stiffness from GLobal ->LOCAL
        For i = 1 To 24
            For j = 1 To 24
                HMAT(i, j) = 0
                ' HMAT is block-diagonal with TT on each 3 x 3 block, covering translations and
                ' rotations of all four nodes alike. It is rebuilt even when YosoGousei = 1.
                If i <= 3 And j <= 3 Then
                    HMAT(i, j) = TT(i, j)
                ElseIf i >= 4 And i <= 6 And j >= 4 And j <= 6 Then
                    HMAT(i, j) = TT(i - 3, j - 3)
                ElseIf i >= 7 And i <= 9 And j >= 7 And j <= 9 Then
                    HMAT(i, j) = TT(i - 6, j - 6)
                ElseIf i >= 10 And i <= 12 And j >= 10 And j <= 12 Then
                    HMAT(i, j) = TT(i - 9, j - 9)
                ElseIf i >= 13 And i <= 15 And j >= 13 And j <= 15 Then
                    HMAT(i, j) = TT(i - 12, j - 12)
                ElseIf i >= 16 And i <= 18 And j >= 16 And j <= 18 Then
                    HMAT(i, j) = TT(i - 15, j - 15)
                ElseIf i >= 19 And i <= 21 And j >= 19 And j <= 21 Then
                    HMAT(i, j) = TT(i - 18, j - 18)
                ElseIf i >= 22 And i <= 24 And j >= 22 And j <= 24 Then
                    HMAT(i, j) = TT(i - 21, j - 21)
                End If
            Next j
        Next i

        Dim TEMHMAT(24, 24) As Double
        ' YosoGousei selects the output frame. Any value but 1 and 2 gives Ht K H, 1 leaves AK as
        ' assembled in the element frame, and 2 stores only the one-sided product Ht K.
        If YosoGousei <> 1 Then 'TIEP TUC BIEN DOI
            For i = 1 To 24
                For j = 1 To 24
                    TEMHMAT(i, j) = 0
                    For ip = 1 To 24
                        ' TEMHMAT is needed because AK is read here and overwritten below;
                        ' HMAT(ip, i) reads the transpose.
                        TEMHMAT(i, j) = TEMHMAT(i, j) + HMAT(ip, i) * AK(ip, j)
                    Next ip
                Next j
            Next i
            If YosoGousei <> 2 Then 'TIEP TUC BIEN DOI
                'there is no zero stiffness
                'Transformation of In-plane Stiffness from LOCAL -> GLOBAL
                'NOTE: must run through Transformation GLOBAL -> LOCAL
                For i = 1 To 24
                    For j = 1 To 24
                        AK(i, j) = 0
                        For ip = 1 To 24
                            AK(i, j) = AK(i, j) + TEMHMAT(i, ip) * HMAT(ip, j)
                        Next ip
                    Next j
                Next i
            Else
                'set zero stiofness to parts
                For i = 1 To 24
                    For j = 1 To 24
                        AK(i, j) = TEMHMAT(i, j)
                    Next j
                Next i
            End If
        End If

    End Sub
    ''' <summary>
    ''' Needs THICK, MiTuDo and NOD1..NOD4 set; CalcG recomputes XC, YC and TT itself.
    ''' </summary>
    Sub MCALC()
        'Called by INPUT14 if the mass
        ' matrix is required
        'Local nodes

        '*** FORMATION OF THE MASS MATRIX

        '-------Initialisation
        Dim np, ip As Integer
        For np = 1 To 24
            For ip = 1 To 24
                MASS(np, ip) = 0
            Next ip
        Next np

        '*********** BENDING AND SHEAR division
        '-----Lumping of mass
        'Gauss integration ->weight factor
        'calculate mass matrix
        CalcG()

        ' Lumped mass goes only on translations 1 to 3 of each node, and rotations get none. MASS
        ' stays in the element DOF order and is not passed through HMAT.
        For I = 0 To 3
            MASS(I * 6 + 1, I * 6 + 1) = MiTuDo * BZ(I + 1)
            MASS(I * 6 + 2, I * 6 + 2) = MiTuDo * BZ(I + 1)
            MASS(I * 6 + 3, I * 6 + 3) = MiTuDo * BZ(I + 1)
        Next I

    End Sub
    Sub CalcXCYCTT()
        'THIS FUNTION CALCULATES XC, YC
        '-USING TO MAKE AK
        'CALCULATE TT matrix From YO to Yi
        '-USING TO INPUT7
        Dim I, J As Integer
        Dim NODE1, NODE2 As GRID
        Dim RCART2(3) As Double
        NODE1 = New GRID
        NODE2 = New GRID

        NODE1.X = NOD1.X0
        NODE1.Y = NOD1.Y0
        NODE1.Z = NOD1.Z0
        NODE2.X = NOD2.X0
        NODE2.Y = NOD2.Y0
        NODE2.Z = NOD2.Z0

        'Local X lay theo huong Vector NODE1,NODE2
        'CHO ph.tu 1 NODE4
        'VI THE We use NODV Instead of NODE4
        NODV.X = NOD4.X0 - NOD1.X0
        NODV.Y = NOD4.Y0 - NOD1.Y0
        NODV.Z = NOD4.Z0 - NOD1.Z0
        'CALCULATE TT
        YoGen(NODE1, NODE2, NODV, TT)

        'CALCULATE COORDINATE OF NODES IN Y system 
        I = 1 'numbering of nodes
        'X and Y Coordinates of the 1st node
        RCART2(1) = NOD1.X0
        RCART2(2) = NOD1.Y0
        RCART2(3) = NOD1.Z0
        'Transform from global to local basic
        XC(1) = 0
        YC(1) = 0
        XC(2) = 0
        YC(2) = 0
        XC(3) = 0
        YC(3) = 0
        XC(4) = 0
        YC(4) = 0
        ' Absolute positions are projected, not offsets from node 1. The shift cancels in the
        ' Jacobian because each DNR and DNS set sums to zero. Only TT rows 1 and 2 are used, so
        ' each node's out-of-plane component is dropped.
        For J = 1 To 3
            XC(I) = XC(I) + TT(1, J) * RCART2(J)
            YC(I) = YC(I) + TT(2, J) * RCART2(J)
        Next J

        'numbering
        I = 2
        RCART2(1) = NOD2.X0
        RCART2(2) = NOD2.Y0
        RCART2(3) = NOD2.Z0
        'Transform from global to local basic
        For J = 1 To 3
            XC(I) = XC(I) + TT(1, J) * RCART2(J)
            YC(I) = YC(I) + TT(2, J) * RCART2(J)
        Next J
        'numbering
        I = 3
        RCART2(1) = NOD3.X0
        RCART2(2) = NOD3.Y0
        RCART2(3) = NOD3.Z0
        'Transform from global to local basic
        For J = 1 To 3
            XC(I) = XC(I) + TT(1, J) * RCART2(J)
            YC(I) = YC(I) + TT(2, J) * RCART2(J)
        Next J
        'numbering
        I = 4
        RCART2(1) = NOD4.X0
        RCART2(2) = NOD4.Y0
        RCART2(3) = NOD4.Z0
        'Transform from global to local basic
        For J = 1 To 3
            XC(I) = XC(I) + TT(1, J) * RCART2(J)
            YC(I) = YC(I) + TT(2, J) * RCART2(J)

        Next J
    End Sub

    Sub CalcG()
        'CALCULATE Gauss integration ->weight factor 
        'FOR MASS:LUMPING
        Dim XCG() As Double = New Double() {0.0, -0.577350269189626, 0.577350269189626}
        Dim YCG() As Double = New Double() {0.0, 1.0, 1.0}
        Dim IT() As Integer = New Integer() {0, 1, 2, 1, 2}
        Dim JT() As Integer = New Integer() {0, 1, 1, 2, 2}

        'Chú ý: chỉ lấy giá trị tọa độ X và Y thoi
        'XSIG,ETAT NGHĨA LÀ[-1,1]
        'KHI LẤY GIÁ TRỊ toạ ĐỘ GAUSS
        Dim JAC(2, 2) As Double
        Dim N(4) As Double
        Dim DNR(4) As Double
        Dim DNS(4) As Double

        Dim DET, H, XT, YT, WX, WY As Double
        Dim I1, J1, K1 As Integer

        'Local nodes
        'local cooridinate
        'Chú ý: chi lấy giá trị tọa độ X và Y thoi

        CalcXCYCTT() 'Calculate XC,YC,TT


        '--------------------------------
        'Initialise nodal mass terms
        System.Array.Clear(BZ, 0, 5)
        '----------------------------------
        'Gauss integration -> weight factor
        'cacumulate the element mass
        'XSIG,ETAT(-1,1)
        For J1 = 1 To 4
            XT = XCG(IT(J1))
            YT = XCG(JT(J1))
            WX = YCG(IT(J1))
            WY = YCG(JT(J1))
            H = WX * WY
            'Derivatives with respect to XT,YT
            DNR(1) = -0.25 * (1 - YT)
            DNR(2) = 0.25 * (1 - YT)
            DNR(3) = 0.25 * (1 + YT)
            DNR(4) = -0.25 * (1 + YT)
            DNS(1) = -0.25 * (1 - XT)
            DNS(2) = -0.25 * (1 + XT)
            DNS(3) = 0.25 * (1 + XT)
            DNS(4) = 0.25 * (1 - XT)
            '(where XT and YT are the current values of the natural coordinates)
            'Calculate the Jacobian matrix JAC
            'see Zienkowicz book page 63,64; 1989

            JAC(1, 1) = 0.0
            JAC(2, 1) = 0.0
            JAC(1, 2) = 0.0
            JAC(2, 2) = 0.0

            For K1 = 1 To 4
                JAC(1, 1) = JAC(1, 1) + DNR(K1) * XC(K1)
                JAC(2, 1) = JAC(2, 1) + DNS(K1) * XC(K1)

                JAC(1, 2) = JAC(1, 2) + DNR(K1) * YC(K1)
                JAC(2, 2) = JAC(2, 2) + DNS(K1) * YC(K1)

            Next K1
            'Determinant of JAC
            'determinat of the Jacobian matrix is DET
            DET = JAC(1, 1) * JAC(2, 2) - JAC(1, 2) * JAC(2, 1)
            '------------------------------------------------
            N(1) = 0.25 * (1 - XT) * (1 - YT)
            N(2) = 0.25 * (1 + XT) * (1 - YT)
            N(3) = 0.25 * (1 + XT) * (1 + YT)
            N(4) = 0.25 * (1 - XT) * (1 + YT)

            For I1 = 1 To 4  'local shape 
                'Calculate Factor for Lump mass
                BZ(I1) = BZ(I1) + THICK * H * N(I1) * DET '(2 dimension) Area
            Next I1
        Next J1


    End Sub
    Sub MKBMQ1(ByVal IP As Integer, ByVal XC() As Double,
                                   ByVal YC() As Double,
                                          ByRef BMAT(,) As Double,
                                          ByRef WEIGHT As Double,
                                          ByRef DETJ As Double)
        'X,Y can xi:XC(1..4)
        'Only calc on plane x-y
        'm=4 for CQUAD4 element
        '
        'ALL DATA(XC,YC) are using only on Global
        Dim JAC(2, 2) As Double
        Dim INVJ(2, 2) As Double
        'XJ_Z is internal derivative
        'M=4 OF 2 DIMENSION IS 4 NODE ELEMENT
        Dim XJ_Z(2, 2, 2, 4) As Double
        Dim TEM_XJ_dr(3, 2, 4) As Double
        Dim DNR(4) As Double 'l-derivative
        Dim DNS(4) As Double

        Dim XP() As Double = New Double() {0.0, -0.577350269189626, 0.577350269189626}
        Dim YP() As Double = New Double() {0.0, 1.0, 1.0}
        Dim IT() As Integer = New Integer() {0, 1, 2, 1, 2}
        Dim JT() As Integer = New Integer() {0, 1, 1, 2, 2}
        Dim XSI, ETA As Double
        Dim I1, IND, K, I, J As Integer
        Dim ALPHA, BETA As Double

        'XI,ETA IS LOCAL COORDINATE
        XSI = XP(IT(IP))
        ETA = XP(JT(IP))
        ALPHA = YP(IT(IP))
        BETA = YP(JT(IP))
        WEIGHT = ALPHA * BETA

        'Calc DNR and DNS
        DNR(1) = -0.25 * (1 - ETA)
        DNR(2) = 0.25 * (1 - ETA)
        DNR(3) = 0.25 * (1 + ETA)
        DNR(4) = -0.25 * (1 + ETA)
        DNS(1) = -0.25 * (1 - XSI)
        DNS(2) = -0.25 * (1 + XSI)
        DNS(3) = 0.25 * (1 + XSI)
        DNS(4) = 0.25 * (1 - XSI)
        'AAA
        '(where XSI and ETA are the current values of the natural coordinates)


        'Calculate Jacobi matrix
        '     global cooridinate
        'dX/dR=H1_r.X1+H2_r.X2+H3_r.X3+H4_r.X4
        '*   and determinat of the Jacobian matrix JAC
        'see Zienkowicz book page 63,64; 1989

        JAC(1, 1) = 0.0
        JAC(2, 1) = 0.0
        JAC(1, 2) = 0.0
        JAC(2, 2) = 0.0

        For K = 1 To 4
            JAC(1, 1) = JAC(1, 1) + DNR(K) * XC(K)
            JAC(2, 1) = JAC(2, 1) + DNS(K) * XC(K)
            JAC(1, 2) = JAC(1, 2) + DNR(K) * YC(K)
            JAC(2, 2) = JAC(2, 2) + DNS(K) * YC(K)
        Next K

        'CALCULATE DET
        'determinat of the Jaconbian matrix is DETJ
        DETJ = JAC(1, 1) * JAC(2, 2) - JAC(1, 2) * JAC(2, 1)

        'Calculate Inverse Jacobi matrix
        INVJ(1, 1) = JAC(2, 2) / DETJ
        INVJ(2, 2) = JAC(1, 1) / DETJ
        INVJ(1, 2) = -JAC(1, 2) / DETJ
        INVJ(2, 1) = -JAC(2, 1) / DETJ

        'Calcu internal derivative

        For K = 1 To 4
            For J = 1 To 2 'number of dimensions
                For I = 1 To 2
                    For I1 = 1 To 2
                        XJ_Z(I1, I, J, K) = 0
                    Next I1
                Next I
                ' INVJ rows turn (dN/dr, dN/ds) into (dN/dx, dN/dy). XJ_Z(d, c, c, K) holds the
                ' d-derivative for displacement component c; entries with mismatched components
                ' stay zero.
                XJ_Z(1, J, J, K) = INVJ(1, 1) * DNR(K) + INVJ(1, 2) * DNS(K)
                XJ_Z(2, J, J, K) = INVJ(2, 1) * DNR(K) + INVJ(2, 2) * DNS(K)
            Next J
        Next K


        'strain rows (DU/DX, DV/DY, DU/DY+DV/DX)
        For K = 1 To 4
            TEM_XJ_dr(1, 1, K) = XJ_Z(1, 1, 1, K)
            TEM_XJ_dr(1, 2, K) = XJ_Z(1, 2, 1, K)
            TEM_XJ_dr(2, 1, K) = XJ_Z(2, 1, 2, K)
            TEM_XJ_dr(2, 2, K) = XJ_Z(2, 2, 2, K)
            TEM_XJ_dr(3, 1, K) = XJ_Z(2, 1, 1, K) + XJ_Z(1, 1, 2, K)
            TEM_XJ_dr(3, 2, K) = XJ_Z(2, 2, 1, K) + XJ_Z(1, 2, 2, K)
        Next K
        'AAA
        'Form displacement 
        For K = 1 To 4 'loop for node
            ' Columns run u1, v1, u2, v2 and so on, so node K owns columns 2K-1 and 2K, matching
            ' ikmin1 in Calc01.
            IND = (K - 1) * 2
            For J = 1 To 2 'number dimension
                For I = 1 To 3
                    BMAT(I, IND + J) = TEM_XJ_dr(I, J, K)
                Next I
            Next J
        Next K


    End Sub
    Sub MKBMQ2(ByVal IP As Integer, ByVal XC() As Double,
                                 ByVal YC() As Double,
                                        ByRef BMAT(,) As Double,
                                        ByRef WEIGHT As Double,
                                        ByRef DETJ As Double)
        'TRONG lan chay so 2:
        'phan tử nó chạy theo chiều kim đồng hồ


        'X,Y can xi:XC(1..4)
        'Only calc on plane x-y
        'm=4 for CQUAD4 element
        '
        'ALL DATA(XC,YC) are using only on Global
        Dim JAC(2, 2) As Double
        Dim INVJ(2, 2) As Double
        'XJ_Z is internal derivative
        'M=4 OF 2 DIMENSION IS 4 NODE ELEMENT
        Dim XJ_Z(2, 2, 2, 4) As Double
        Dim TEM_XJ_dr(3, 2, 4) As Double
        Dim DNR(4) As Double 'l-derivative
        Dim DNS(4) As Double

        Dim XP() As Double = New Double() {0.0, -0.577350269189626, 0.577350269189626}
        Dim YP() As Double = New Double() {0.0, 1.0, 1.0}
        Dim IT() As Integer = New Integer() {0, 1, 2, 1, 2}
        Dim JT() As Integer = New Integer() {0, 1, 1, 2, 2}
        Dim XSI, ETA As Double
        Dim I1, IND, K, I, J As Integer
        Dim ALPHA, BETA As Double

        'XI,ETA IS LOCAL COORDINATE
        XSI = XP(IT(IP))
        ETA = XP(JT(IP))
        ALPHA = YP(IT(IP))
        BETA = YP(JT(IP))
        WEIGHT = ALPHA * BETA

        'Calc DNR and DNS
        DNR(1) = -0.25 * (1 - ETA)
        DNR(2) = 0.25 * (1 - ETA)
        DNR(3) = 0.25 * (1 + ETA)
        DNR(4) = -0.25 * (1 + ETA)
        DNS(1) = -0.25 * (1 - XSI)
        DNS(2) = -0.25 * (1 + XSI)
        DNS(3) = 0.25 * (1 + XSI)
        DNS(4) = 0.25 * (1 - XSI)
        'AAA
        '(where XSI and ETA are the current values of the natural coordinates)


        'Calculate Jacobi matrix
        '     global cooridinate
        'dX/dR=H1_r.X1+H2_r.X2+H3_r.X3+H4_r.X4
        '*   and determinat of the Jacobian matrix JAC
        'see Zienkowicz book page 63,64; 1989

        JAC(1, 1) = 0.0
        JAC(2, 1) = 0.0
        JAC(1, 2) = 0.0
        JAC(2, 2) = 0.0

        For K = 1 To 4
            JAC(1, 1) = JAC(1, 1) + DNR(K) * XC(K)
            JAC(2, 1) = JAC(2, 1) + DNS(K) * XC(K)
            JAC(1, 2) = JAC(1, 2) + DNR(K) * YC(K)
            JAC(2, 2) = JAC(2, 2) + DNS(K) * YC(K)
        Next K

        'CALCULATE DET
        'determinat of the Jaconbian matrix is DETJ
        DETJ = JAC(1, 1) * JAC(2, 2) - JAC(1, 2) * JAC(2, 1)

        'Calculate Inverse Jacobi matrix
        INVJ(1, 1) = JAC(2, 2) / DETJ
        INVJ(2, 2) = JAC(1, 1) / DETJ
        INVJ(1, 2) = -JAC(1, 2) / DETJ
        INVJ(2, 1) = -JAC(2, 1) / DETJ

        'Calcu internal derivative

        For K = 1 To 4
            For J = 1 To 2 'number of dimensions
                For I = 1 To 2
                    For I1 = 1 To 2
                        XJ_Z(I1, I, J, K) = 0
                    Next I1
                Next I
                XJ_Z(1, J, J, K) = INVJ(1, 1) * DNR(K) + INVJ(1, 2) * DNS(K)
                XJ_Z(2, J, J, K) = INVJ(2, 1) * DNR(K) + INVJ(2, 2) * DNS(K)
            Next J
        Next K


        'rotation rows, with "minus" signs
        For K = 1 To 4
            ' Curvatures: row 1 is d(rot2)/dx, row 2 is -d(rot1)/dy, and row 3 is d(rot2)/dy -
            ' d(rot1)/dx. The minus on the first rotation must match the -N in MKBMQ3 and the +N
            ' in MKBMQ4.
            TEM_XJ_dr(1, 1, K) = XJ_Z(1, 1, 2, K)
            TEM_XJ_dr(1, 2, K) = XJ_Z(1, 2, 2, K)
            TEM_XJ_dr(2, 1, K) = -XJ_Z(2, 1, 1, K)
            TEM_XJ_dr(2, 2, K) = -XJ_Z(2, 2, 1, K)
            TEM_XJ_dr(3, 1, K) = -XJ_Z(1, 1, 1, K) + XJ_Z(2, 1, 2, K)
            TEM_XJ_dr(3, 2, K) = -XJ_Z(1, 2, 1, K) + XJ_Z(2, 2, 2, K)
        Next K

        For K = 1 To 4 'loop for node
            IND = (K - 1) * 2
            For J = 1 To 2 'number dimension
                For I = 1 To 3
                    BMAT(I, IND + J) = TEM_XJ_dr(I, J, K)
                Next I
            Next J
        Next K
    End Sub
    Sub MKBMQ3(ByVal IP As Integer, ByVal XC() As Double,
                                   ByVal YC() As Double,
                                          ByRef BMAT() As Double,
                                          ByRef WEIGHT As Double,
                                          ByRef DETJ As Double)
        'IMPORTANT:
        'BMAT: RIENG LUC CAT XAY RA TRONG 4 node BUNG 

        Dim JAC(2, 2) As Double
        Dim INVJ(2, 2) As Double
        Dim N(4) As Double
        Dim DNR(4) As Double 'l-derivative
        Dim DNS(4) As Double

        Dim XP() As Double = New Double() {0.0, -0.577350269189626, 0.577350269189626}
        Dim YP() As Double = New Double() {0.0, 1.0, 1.0}
        Dim XP1() As Double = New Double() {0.0, 0.0}
        Dim YP1() As Double = New Double() {0.0, 2.0}
        Dim IT() As Integer = New Integer() {0, 1, 2}
        Dim JT() As Integer = New Integer() {0, 1, 1}
        Dim XSI, ETA As Double
        Dim I, K, IND1 As Integer
        Dim ALPHA, BETA As Double

        ' IP is only 1 or 2: XSI is -0.57735 or +0.57735 with weight 1, and ETA is fixed at 0 with
        ' weight 2, so WEIGHT is 2.
        XSI = XP(IT(IP))
        ETA = XP1(JT(IP))
        ALPHA = YP(IT(IP))
        BETA = YP1(JT(IP))
        WEIGHT = ALPHA * BETA

        'SHAPE FUNCTION
        N(1) = 0.25 * (1 - XSI) * (1 - ETA)
        N(2) = 0.25 * (1 + XSI) * (1 - ETA)
        N(3) = 0.25 * (1 + XSI) * (1 + ETA)
        N(4) = 0.25 * (1 - XSI) * (1 + ETA)

        'Calc DNR and DNS
        DNR(1) = -0.25 * (1 - ETA)
        DNR(2) = 0.25 * (1 - ETA)
        DNR(3) = 0.25 * (1 + ETA)
        DNR(4) = -0.25 * (1 + ETA)
        DNS(1) = -0.25 * (1 - XSI)
        DNS(2) = -0.25 * (1 + XSI)
        DNS(3) = 0.25 * (1 + XSI)
        DNS(4) = 0.25 * (1 - XSI)

        JAC(1, 1) = 0.0
        JAC(2, 1) = 0.0
        JAC(1, 2) = 0.0
        JAC(2, 2) = 0.0

        'TINH GIA TRI JACOBI MAT
        For K = 1 To 4
            JAC(1, 1) = JAC(1, 1) + DNR(K) * XC(K)
            JAC(2, 1) = JAC(2, 1) + DNS(K) * XC(K)
            JAC(1, 2) = JAC(1, 2) + DNR(K) * YC(K)
            JAC(2, 2) = JAC(2, 2) + DNS(K) * YC(K)
        Next K

        '     CALCULATE DET
        '
        DETJ = JAC(1, 1) * JAC(2, 2) - JAC(1, 2) * JAC(2, 1)
        '
        INVJ(1, 1) = JAC(2, 2) / DETJ
        INVJ(2, 2) = JAC(1, 1) / DETJ
        INVJ(1, 2) = -JAC(1, 2) / DETJ
        INVJ(2, 1) = -JAC(2, 1) / DETJ


        For I = 1 To 4
            IND1 = (I - 1) * 2
            ' Shear pair per node: dN/dy for w and -N for the first rotation.
            BMAT(IND1 + 1) =
                INVJ(2, 1) * DNR(I) + INVJ(2, 2) * DNS(I)
            BMAT(IND1 + 2) = -N(I)
        Next I
    End Sub
    Sub MKBMQ4(ByVal IP As Integer, ByVal XC() As Double,
                                 ByVal YC() As Double,
                                        ByRef BMAT() As Double,
                                        ByRef WEIGHT As Double,
                                        ByRef DETJ As Double)
        'IMPORTANT:
        'BMAT: RIENG LUC CAT XAY RA TRONG 4 node BUNG 
        Dim JAC(2, 2) As Double
        Dim INVJ(2, 2) As Double
        Dim N(4) As Double
        Dim DNR(4) As Double 'l-derivative
        Dim DNS(4) As Double

        Dim XP() As Double = New Double() {0.0, -0.577350269189626, 0.577350269189626}
        Dim YP() As Double = New Double() {0.0, 1.0, 1.0}
        Dim XP1() As Double = New Double() {0.0, 0.0}
        Dim YP1() As Double = New Double() {0.0, 2.0}
        Dim IT() As Integer = New Integer() {0, 1, 2}
        Dim JT() As Integer = New Integer() {0, 1, 1}
        Dim XSI, ETA As Double
        Dim I, K, IND1 As Integer
        Dim ALPHA, BETA As Double

        ' Mirror of MKBMQ3: XSI is fixed at 0 with weight 2, and ETA takes the two Gauss values.
        XSI = XP1(JT(IP))
        ETA = XP(IT(IP))
        ALPHA = YP1(JT(IP))
        BETA = YP(IT(IP))
        WEIGHT = ALPHA * BETA

        'SHAPE FUNCTION
        N(1) = 0.25 * (1 - XSI) * (1 - ETA)
        N(2) = 0.25 * (1 + XSI) * (1 - ETA)
        N(3) = 0.25 * (1 + XSI) * (1 + ETA)
        N(4) = 0.25 * (1 - XSI) * (1 + ETA)

        'Calc DNR and DNS
        DNR(1) = -0.25 * (1 - ETA)
        DNR(2) = 0.25 * (1 - ETA)
        DNR(3) = 0.25 * (1 + ETA)
        DNR(4) = -0.25 * (1 + ETA)
        DNS(1) = -0.25 * (1 - XSI)
        DNS(2) = -0.25 * (1 + XSI)
        DNS(3) = 0.25 * (1 + XSI)
        DNS(4) = 0.25 * (1 - XSI)

        'VD: DAO HAM Y1 CHIA CHO R
        '    DAO HAM Y2 CHIA CHO R
        JAC(1, 1) = 0  'DAO HAM Y1 CHIA CHO R
        JAC(2, 1) = 0  'DAO HAM Y2 CHIA CHO R
        JAC(1, 2) = 0  'DAO HAM Y1 CHIA CHO S
        JAC(2, 2) = 0  'DAO HAM Y2 CHIA CHO S

        'TINH GIA TRI JACOBI MAT
        For K = 1 To 4
            JAC(1, 1) = JAC(1, 1) + DNR(K) * XC(K)
            JAC(2, 1) = JAC(2, 1) + DNS(K) * XC(K)
            JAC(1, 2) = JAC(1, 2) + DNR(K) * YC(K)
            JAC(2, 2) = JAC(2, 2) + DNS(K) * YC(K)
        Next K

        '     CALCULATE DET
        '
        DETJ = JAC(1, 1) * JAC(2, 2) - JAC(1, 2) * JAC(2, 1)
        '
        INVJ(1, 1) = JAC(2, 2) / DETJ
        INVJ(2, 2) = JAC(1, 1) / DETJ
        INVJ(1, 2) = -JAC(1, 2) / DETJ
        INVJ(2, 1) = -JAC(2, 1) / DETJ


        For I = 1 To 4
            IND1 = (I - 1) * 2
            ' dN/dx for w and +N for the second rotation.
            BMAT(IND1 + 1) =
                INVJ(1, 1) * DNR(I) + INVJ(1, 2) * DNS(I)
            BMAT(IND1 + 2) = N(I)
        Next I
    End Sub

    ''' <summary>
    ''' Applies TRNS * K * TRNS-transpose to each of the 64 3 x 3 blocks of AKS, the reverse product
    ''' order from the Ht K H step in Calc01. Results go to AKSN first so no block is read after
    ''' being overwritten, then they are copied back.
    ''' </summary>
    Sub TRQSTF(ByVal TRNS(,) As Double,
               ByRef AKS(,) As Double)

        'THE PRIVILEGED ROUTINE USED WITH THE EXCHANGE OF THE
        'SIXTH FREEDOM
        'BETWEEN COORDINATE SYSTEMS.

        Dim I, J, K, II, In1, Ilocal, JSUM, KSUM As Integer
        Dim alp(3, 3), TC(3, 3), PROD(3, 3), AKSN(24, 24) As Double

        'Transpose tranformation matrix
        For J = 1 To 3
            For K = 1 To 3
                alp(J, K) = TRNS(J, K)
                TC(J, K) = TRNS(K, J)
            Next K
        Next J
        '------tranform AK from global -> local
        '------note: use for Stiffness not for LOAD
        'loop for node
        For In1 = 1 To 8
            'loop for node
            For Ilocal = 1 To 8
                I = (In1 - 1) * 3
                II = (Ilocal - 1) * 3
                'Multiplication of transformation,stiffness matrix,
                'and transpose of the transformation matrix.
                'Product of stiffness and transpose
                For J = 1 To 3
                    For K = 1 To 3
                        PROD(K, J) = 0.0
                        For JSUM = 1 To 3
                            PROD(K, J) = PROD(K, J) +
                                        AKS(I + K, II + JSUM) * TC(JSUM, J)
                        Next JSUM
                    Next K
                Next J
                'Product of transformation matrix and the above product
                'AKSN: products transformation, stiffness, and transposed transormation
                For J = 1 To 3
                    For K = 1 To 3
                        AKSN(I + J, II + K) = 0.0
                        For KSUM = 1 To 3
                            AKSN(I + J, II + K) = AKSN(I + J, II + K) +
                                        alp(J, KSUM) * PROD(KSUM, K)
                        Next KSUM
                    Next K
                Next J
            Next Ilocal
        Next In1

        'Move transformed stiffness to arrays lsys
        'in LOCAL
        For J = 1 To 24
            For K = 1 To 24
                AKS(K, J) = AKSN(K, J)
            Next K
        Next J

    End Sub

End Class
