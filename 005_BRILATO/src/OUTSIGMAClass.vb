''' <summary>
''' Derives per-unit-length section forces and top and bottom surface stresses for one shell element
''' from corner values stored as XML attributes, and writes per-element creep output blocks into an
''' XML tree. SheelCALC_NMS works only on the element passed in and on T, which must be set
''' beforehand. OUTXSIG instead walks the whole model held in STRS, which the caller must assign
''' first. The two methods share no state besides these properties, and OUTXSIG writes each
''' qualifying element's material E value, not the stresses computed here.
''' </summary>
Public Class OUTSIGMAClass
    Public STRS As STR

    Public Property ELM_NO As Integer
    Property MomentX As Double
    Property MomentY As Double
    Property Force_X As Double
    Property Force_Y As Double
    Property ShearXY As Double
    Property ShearXZ As Double
    Property ShearYZ As Double
    ''' <summary>
    ''' Plate thickness used by the stress formulas; if it stays 0, every stress becomes infinite or
    ''' NaN, because Double division by zero does not throw.
    ''' </summary>
    Property T As Double
    Property SIGUX As Double
    Property SIGUY As Double
    Property SIGLX As Double
    Property SIGLY As Double

    Public Sub SheelCALC_NMS(ByVal S As XElement)
        '断面力の計算(No,Mx1～z4,x1～L4)
        Dim X1 As Double
        Dim X2 As Double
        Dim X3 As Double
        Dim X4 As Double
        Dim Y1 As Double
        Dim Y2 As Double
        Dim Y3 As Double
        Dim Y4 As Double
        Dim Z1 As Double
        Dim Z2 As Double
        Dim Z3 As Double
        Dim Z4 As Double
        Dim Mx1 As Double
        Dim Mx2 As Double
        Dim Mx3 As Double
        Dim Mx4 As Double
        Dim My1 As Double
        Dim My2 As Double
        Dim My3 As Double
        Dim My4 As Double
        Dim Mz1 As Double
        Dim Mz2 As Double
        Dim Mz3 As Double
        Dim Mz4 As Double
        Dim L1 As Double
        Dim L2 As Double
        Dim L3 As Double
        Dim L4 As Double

        'シェル系限定
        ELM_NO = S.@NO
        'x軸周り断面力(x1y1～x4y4の4点)
        Mx1 = S.@Mx1
        Mx2 = S.@Mx2
        Mx3 = S.@Mx3
        Mx4 = S.@Mx4
        'y軸周り断面力(x1y1～x4y4の4点)
        My1 = S.@My1
        My2 = S.@My2
        My3 = S.@My3
        My4 = S.@My4
        'z軸周り断面力(x1y1～x4y4の4点)
        Mz1 = S.@Mz1
        Mz2 = S.@Mz2
        Mz3 = S.@Mz3
        Mz4 = S.@Mz4
        X1 = S.@X1
        X2 = S.@X2
        X3 = S.@X3
        X4 = S.@X4
        Y1 = S.@Y1
        Y2 = S.@Y2
        Y3 = S.@Y3
        Y4 = S.@Y4
        Z1 = S.@Z1
        Z2 = S.@Z2
        Z3 = S.@Z3
        Z4 = S.@Z4
        'モーメントアームの直線距離(X1Y1～X4Y4)
        L1 = S.@L1
        L2 = S.@L2
        L3 = S.@L3
        L4 = S.@L4

        '断面力・モーメントの計算
        MomentX = ((My1 + My4) - (My3 + My2)) / (L4 + L2)
        MomentY = ((Mx4 + Mx3) - (Mx1 + Mx2)) / (L3 + L1)
        Force_X = (X3 + X2 - (X1 + X4)) / (L2 + L4)
        Force_Y = (Y3 + Y4 - (Y1 + Y2)) / (L3 + L1)

        ' In-plane shear combines the X and Y differences and spreads them over all four arms.
        ShearXY = (X4 + X3 - (X1 + X2) + (Y3 + Y2 - (Y4 + Y1))) / (L1 + L2 + L3 + L4)
        ShearXZ = (Z3 + Z2 - (Z1 + Z4)) / (L2 + L4)
        ShearYZ = (Z3 + Z4 - (Z2 + Z1)) / (L1 + L3)

        '上フランジならSIGU
        '下フランジならSIGL

        SIGUX = (Force_X / T) - MomentX / (T ^ 3 / 12) * (T / 2)
        SIGLX = (Force_X / T) + MomentX / (T ^ 3 / 12) * (T / 2)
        SIGUY = (Force_Y / T) - MomentY / (T ^ 3 / 12) * (T / 2)
        SIGLY = (Force_Y / T) + MomentY / (T ^ 3 / 12) * (T / 2)

    End Sub

    Public Sub OUTXSIG(ByRef XOUT1 As XElement)
        '------------------ファイル出力

        Dim SigUX As XElement

        'CBAR
        SigUX = New XElement("OUTELM")
        SigUX.SetAttributeValue("TYPE1", "BAR")
        SigUX.SetAttributeValue("TITLE", "Beam EC")
        SigUX.SetAttributeValue("OUTNO", "70001")
        SigUX.SetAttributeValue("COMP0", "70001")
        SigUX.SetAttributeValue("COMP1", "70001")

        For Each ELM As ELM In STRS.ELM_Hash.Values
            If ELM.ETYPE = "CBAR" Or ELM.ETYPE = "CBUSH" Then
                Dim PRO_NO As Integer = ELM.PRO_NO
                ' Bar elements find their material through PBAR, and the shell elements below use
                ' PSHELL, both keyed by the element's property number.
                Dim MAT_NO As Integer = STRS.PBAR(PRO_NO).MAT_NO
                Dim MAT1 As MAT1 = STRS.MAT1(MAT_NO)
                If MAT1.CREEP_ELM = True Then
                    Dim Vs1_SHELL As XElement
                    Vs1_SHELL = New XElement("V1")
                    Vs1_SHELL.SetAttributeValue("ElmNO", ELM.E_NO)
                    Vs1_SHELL.Value = MAT1.E
                    SigUX.Add(Vs1_SHELL)
                End If

            End If
        Next

        ' The block is added even when no element qualifies, so the output always has both OUTELM
        ' blocks.
        XOUT1.Add(SigUX)

        'CQUADS
        SigUX = New XElement("OUTELM")
        SigUX.SetAttributeValue("TYPE1", "QUAD")
        SigUX.SetAttributeValue("TITLE", "QUAD SigUX")
        SigUX.SetAttributeValue("OUTNO", "71001")
        '70001  Shell-sig_x  1   Vs1     1.00    idelm

        For Each ELM As ELM In STRS.ELM_Hash.Values
            If ELM.ETYPE = "CQUAD4" Then
                Dim PRO_NO As Integer = ELM.PRO_NO
                Dim MAT_NO As Integer = STRS.PSHELL(PRO_NO).MAT_NO
                Dim MAT1 As MAT1 = STRS.MAT1(MAT_NO)
                If MAT1.CREEP_ELM = True Then
                    Dim Vs1_SHELL As XElement
                    Vs1_SHELL = New XElement("V1")
                    Vs1_SHELL.SetAttributeValue("ElmNO", ELM.E_NO)
                    Vs1_SHELL.Value = MAT1.E
                    SigUX.Add(Vs1_SHELL)
                End If
            End If
        Next

        XOUT1.Add(SigUX)

    End Sub
End Class
