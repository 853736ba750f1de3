''' <summary>
''' Computes age-dependent concrete properties: compressive strength, elastic modulus, creep
''' coefficient, drying shrinkage and early volume change. SPEC1 selects the model set, and only 1
''' and 2 have formulas. SETXML fills the mix, environment and strength fields from XML attributes,
''' so it or direct assignment must come first. FC feeds EC, EC feeds Creep, and EC with a DTime
''' calls Creep back for an effective modulus. For SPEC1 1, Seigen clamps C, W, RH and VS in place
''' and derives WC. YoungEc is standalone and repeats the SPEC1 1 strength and modulus curves.
''' </summary>
Public Class CreepClass1
    Public SUNIT As Integer
    ''' <summary>
    ''' Indexed by SUNIT to scale moduli: 0 keeps N/mm2 (factor 1), 1 multiplies by 1000, and any
    ''' other SUNIT throws IndexOutOfRangeException.
    ''' </summary>
    Private SBY() As Double = {1.0, 1000.0}
    Private _SPEC1 As Integer
    Public TYPE1 As Integer   '強度種別

    Public C, W As Double               'セメント，水量（kg/m3）
    ''' <summary>
    ''' Set only by Seigen, so it stays 0 until Creep or SH runs Seigen; only the SPEC1 1 creep
    ''' formula reads it.
    ''' </summary>
    Private WC As Double                '水セメント比（%）
    Public RH, VS, SigC28 As Double  'RH : 相対湿度，VS : 部材寸法，SigC28 : 28日圧縮強度
    ''' <summary>
    ''' Unit weight used by the SPEC1 2 modulus as (Ganm / 2.4)^2, so 2.3 scales the modulus by
    ''' about 0.918.
    ''' </summary>
    Public Ganm As Double = 2.3
    Public K1 As Double = 1.0
    Public K2 As Double = 1.0
    Public Ganma1 As Double = 1.0   'Ganma1~3:硬化係数
    Public Ganma2 As Double = 1.0
    Public Ganma3 As Double = 1.0
    Public G, SigC91 As Double
    Public T0sh As Double
    ''' <summary>
    ''' Read only by EV and never set by SETXML, so callers must assign it before calling EV.
    ''' </summary>
    Public TMAX As Double


    ''' <summary>クリープ計算方法
    ''' <para>1:CEB</para>   
    ''' <para>2:土木JSCE</para>   
    ''' <para>3:ACI</para>  
    ''' <para>4:建築規準案 </para>  
    ''' <para>5: </para>  
    ''' <para>6: </para>  
    ''' <para>7:米国構造工学会（ASCE No.82 ST5）</para>  
    ''' <para>8:CEBユーロコード </para>  
    ''' </summary>   
    Public Property SPEC1 As Integer
        Get
            Return _SPEC1
        End Get
        Set(value As Integer)
            _SPEC1 = value
        End Set
    End Property

#Region "メソッド(クリープ定数設定)"
    ''' <summary>クリープ定数設定</summary>   
    Public Sub SETXML(ByVal A1 As XElement)

        ' Each attribute goes through XAttribute's explicit numeric conversion, so a missing
        ' attribute throws. SIGCK lands in SigC91 here but in SigC28 under SPEC1 2, and FC reads
        ' the matching field for each model.
        If SPEC1 = 1 Then    'CEB式
            '------------外部入力-------------
            '       C：セメント量 (kg/m3)
            '       W：水量 (kg/m3)
            '       RH % 相対湿度 (例:87%)
            '       VS m3/m2 体積表面積比 (mm3/mm2)
            '       T0sh 養生打ち切り時の材齢（日）
            '       F7 強度種別（骨材の種類）     1;普通　2:唐津砂岩　3:佐賀緑泥片岩
            'SigC91 圧縮強度（T=1,T=91)
            '-----------------------------------
            Dim NC = XName.Get("C")
            Dim NW = XName.Get("W")
            Dim NRH = XName.Get("RH")
            Dim NVS = XName.Get("VS")
            Dim NT0sh = XName.Get("T0SH")
            Dim NConType = XName.Get("ConType")
            Dim NSigC91 = XName.Get("SIGCK")  'SigC91

            ' Values are stored as read; for SPEC1 1, Seigen later overwrites out-of-range C, W,
            ' RH and VS.
            C = A1.Attribute(NC)
            W = A1.Attribute(NW)
            RH = A1.Attribute(NRH)
            VS = A1.Attribute(NVS)
            T0sh = A1.Attribute(NT0sh)
            TYPE1 = A1.Attribute(NConType)  '骨材種別
            SigC91 = A1.Attribute(NSigC91)

        ElseIf SPEC1 = 2 Then

            '------------外部入力-------------
            '       C：セメント量 (kg/m3)
            '       W：水量 (kg/m3)
            '       RH % 相対湿度 (例:87%)
            '       VS m3/m2 体積表面積比 (mm3/mm2)
            '       T0sh 養生打ち切り時の材齢（日）
            '       Ganma①  温度補正係数
            '       Ganma②  温度補正係数
            '       Ganma③  温度補正係数
            '       F7 強度種別（骨材の種類）     1;普通　2:唐津砂岩　3:佐賀緑泥片岩
            '       G=d/v   ヤング係数の形状定数
            '-----------------------------------
            Dim NC = XName.Get("C")
            Dim NW = XName.Get("W")
            Dim NRH = XName.Get("RH")
            Dim NVS = XName.Get("VS")
            Dim NT0sh = XName.Get("T0SH")
            Dim NConType = XName.Get("ConType")
            Dim NSigC = XName.Get("SIGCK")
            Dim NG = XName.Get("G")
            Dim NGa1 = XName.Get("Ga1")
            Dim NGa2 = XName.Get("Ga2")
            Dim NGa3 = XName.Get("Ga3")
            Dim NGanma = XName.Get("Ganma")
            Dim Nk1 = XName.Get("k1")
            Dim Nk2 = XName.Get("k2")

            C = A1.Attribute(NC)
            W = A1.Attribute(NW)
            RH = A1.Attribute(NRH)
            VS = A1.Attribute(NVS)
            T0sh = A1.Attribute(NT0sh)
            TYPE1 = A1.Attribute(NConType)
            SigC28 = A1.Attribute(NSigC)
            G = A1.Attribute(NG)
            Ganma1 = A1.Attribute(NGa1)
            Ganma2 = A1.Attribute(NGa2)
            Ganma3 = A1.Attribute(NGa3)
            Ganm = A1.Attribute(NGanma)
            K1 = A1.Attribute(Nk1)
            K2 = A1.Attribute(Nk2)
        End If
    End Sub
#End Region

#Region "メソッド(CEBモデル圧縮強度)"
    Public Function FC(ByVal T As Double) As Double
        '****************************************************************************

        '      変数名	内容				    単位	            入力値/出力値
        '        T   ＊材齢（日）		            (day)	                入力値
        '       SigC	＊圧縮強度		            (N/mm2, MPa)	        入力値

        '　＊は、外部呼び出しパラメーター

        '****************************************************************************
        If SPEC1 = 1 Then

            Dim RA, RB, RC As Single  '（定数）
            If TYPE1 = 3 Then
                RA = 2.9 : RB = 0.97 : RC = 1.07

            ElseIf TYPE1 = 2 Then
                RA = 6.2 : RB = 0.93 : RC = 1.15

            Else
                RA = 4.5 : RB = 0.95 : RC = 1.11
            End If

            ' For TYPE1 1 at T = 91 the factor is 91 * 1.11 / (4.5 + 86.45) ≈ 1.11. As T grows it
            ' tends to RC / RB ≈ 1.17 times SigC91.
            FC = T * SigC91 * RC / (RA + RB * T)

        ElseIf SPEC1 = 2 Then    'JSCE
            Dim KS, TK1, TK2 As Single
            If TYPE1 = 3 Then
                KS = 0.21 : TK1 = 0 : TK2 = 1.0
            ElseIf TYPE1 = 2 Then
                KS = 0.6
                TK1 = 0
                TK2 = 1.0
            Else
                KS = 0.31
                TK1 = 0.5
                TK2 = 1.0
            End If
            ' For TYPE1 2 or 3 at T = 28 the exponent is 0, giving exactly SigC28. For the default
            ' type, TK1 = 0.5 gives exp(0.31 * (1 - (28 / 27.5)^0.5)) ≈ 0.997 SigC28.
            FC = Math.Exp(KS * (1 - (28 / ((T - TK1) / TK2)) ^ 0.5)) * SigC28
        End If
    End Function
#End Region

#Region "メソッド(各種クリープ計算モデル式)"
    Public Function EC(ByVal T As Double, Optional DTime As Double = 0.0) As Double


        '------------クリープ係数による方法に限る外部入力-------------
        '       DTime=delta t(uniform)  荷重載荷がない時のクリープ係数による扱いを行う場合のみValueを設定する 
        '--------------------------------------------------------------

        Dim Ec1 As Double = 0.5
        ' Ages below 0.001 day return 0.5, or 0 when SPEC1 is 9, without SBY scaling. Any SPEC1
        ' other than 1 or 2 leaves 0.5 for later ages too.
        If T < 0.001 Then
            If SPEC1 = 9 Then
                Ec1 = 0.0
            End If

        Else
            If SPEC1 = 1 Then     'CEB式

                ' This local hides the K1 field, so the SPEC1 1 modulus ignores K1 from SETXML.
                ' For example, FC = 25 gives 4700 * 5 = 23500 N/mm2.
                Dim K1 As Double = 1.0
                Ec1 = K1 * 4.7 * 1000 * FC(T) ^ 0.5


            ElseIf SPEC1 = 2 Then  'コンクリート標準示方書
                ' With Ganm = 2.4, K1 = K2 = 1 and FC = 60, every factor is 1 and the modulus is
                ' 33500 N/mm2.
                Ec1 = 33500 * K1 * K2 * (Ganm / 2.4) ^ 2 * (FC(T) / 60) ^ (1 / 3)

            End If

            ' With a time step, the modulus becomes Ec1 / (1 + Ec1 / Ec0 * Cr), where Ec0 is the
            ' 28-day modulus. Cr is creep from T to the step midpoint T + DTime / 2. Creep calls
            ' EC without DTime, so this does not recurse further.
            If DTime > 0.00000001 Then
                Dim Ec0 As Double
                If SPEC1 = 1 Then     'CEB式
                    Dim K1 As Double = 1.0
                    Ec0 = K1 * 4.7 * 1000 * FC(28.0) ^ 0.5

                ElseIf SPEC1 = 2 Then
                    Ec0 = 33500 * K1 * K2 * (Ganm / 2.4) ^ 2 * (FC(28) / 60) ^ (1 / 3)
                End If

                Dim Cr As Double
                Cr = Creep(T + DTime / 2.0, T)
                Ec1 = Ec1 / (1.0 + Ec1 / Ec0 * Cr)

            End If
            ' Scaling comes after the creep reduction because Ec1 and Ec0 are both unscaled there,
            ' which keeps their ratio unit-free.
            Ec1 *= SBY(SUNIT)
        End If


        Return Ec1
    End Function

#Region "メソッド(クリープ式群)"
    Public Function Creep(ByVal T1 As Double, ByVal T0 As Double) As Double
        '****************************************************************************

        '       変数名 内容				   単位	            入力値/出力値
        '        T1 ＊クリープを算定する材齢（日）	(day)	                入力値
        '        T0 ＊載荷を始めた材齢（日）	    (day)	                入力値           
        '       SigC ＊圧縮強度		             (N/mm2,MPa)	        入力値


        '****************************************************************************


        '------------外部入力-------------
        '       C：セメント量 (kg/m3)
        '       W：水量 (kg/m3)
        '       RH % 相対湿度 (例:87%)
        '       VS m3/m2 体積表面積比 (mm3/mm2)
        '       FC()  圧縮強度（関数）
        '       EC()  ヤング係数（関数)
        '-----------------------------------


        If T1 > T0 And T1 > 0 And T0 >= 0 Then

            ' Seigen runs before the formula and permanently overwrites the public C, W, RH and VS
            ' with clamped values.
            If SPEC1 = 1 Then    'CEB式

                Seigen()
                Creep = 0.0
                If T1 > T0 And 1.0 < T0 Then

                    Dim CaX, CbX As Double
                    ' Math.Log(T0) is 0 at T0 = 1 and negative below it, where the power -0.67
                    ' has no finite value, so loading ages of one day or less give no creep. After
                    ' Seigen, VS is at least 25, so Log(VS / 10) is at least about 0.92, and WC
                    ' holds W/C in percent within 40 to 65.
                    CaX = 15 * (C + W) ^ 2 * (WC / 100.0) ^ 2.4 * Math.Log(T0) ^ -0.67
                    ' After Seigen, RH is at most 80, so (1 - RH / 100) is at least 0.2 and the
                    ' 0.36 power stays real.
                    CbX = 4500 * (C + W) ^ 1.4 * (WC / 100.0) ^ 4.2 * Math.Log(VS / 10) ^ -2.2 * (1 - RH / 100) ^ 0.36 * T0sh ^ -0.3
                    ' The time factor for T1 - T0 = 100 is 1 - exp(-0.09 * 15.85) ≈ 0.76.
                    Creep = (CaX + CbX) * (1 - Math.Exp(-0.09 * (T1 - T0) ^ 0.6)) * (1 * 10 ^ -10)

                    ' Multiplying by the modulus at T1 turns the compliance into a coefficient.
                    ' Dividing by SBY cancels the unit scale EC applied.
                    Creep = Creep * EC(T1) / SBY(SUNIT)

                End If

            ElseIf SPEC1 = 2 Then    'JSCE
                Dim BET0, YEEDU, YEETO As Double
                ' The EC ratio is unit-free because the SBY scale cancels. At T0 = 28 it is 1, so
                ' BET0 = 1.05.
                BET0 = 1.05 * (EC(T0) / EC(28)) ^ (-1.04)

                ' With SigC28 = 40, YEEDU = 72.6, and at T0 = 28 YEETO = 80.2. Then T1 - T0 = 80.2
                ' gives 1.05 * 0.5^0.3 ≈ 0.85.
                YEEDU = 117 - 1.11 * SigC28
                YEETO = YEEDU * (EC(T0) / EC(28)) ^ 4 + 7.6
                Creep = BET0 * ((T1 - T0) / (YEETO + (T1 - T0))) ^ 0.3

            End If
        Else
            ' Zero is returned when loading has not started (T1 <= T0) or either age is negative.
            Creep = 0
        End If

    End Function
#End Region

#End Region

#Region "メソッド(乾燥収縮)"
    Public Function SH(ByVal T1 As Double) As Double
        '****************************************************************************

        '       変数名 内容				   単位	            入力値/出力値
        '            T 材齢（日）       	 (day)               入力値
        '       T0sh  養生打ち切り時材齢(day) 日数            入力値

        '****************************************************************************

        SH = 0.0
        ' Shrinkage stays 0 until T1 passes T0sh and for any SPEC1 other than 1 or 2.
        If SPEC1 = 1 Then

            Dim SHU As Double = 0.0
            If T1 > T0sh Then
                Seigen()
                ' With RH clamped to 45–80, the humidity term 78 * (1 - exp(RH / 100)) runs from
                ' about -44 down to about -96.
                SHU = -50.0 + 78 * (1 - Math.Exp(RH / 100)) + 38 * Math.Log(W) - 5 * Math.Log(VS / 10) ^ 2
                SH = SHU * (1 - Math.Exp(-0.108 * (T1 - T0sh) ^ 0.56)) * 10 ^ -5
            End If

        ElseIf SPEC1 = 2 Then                 'JSCE
            Dim C0 As Double
            If T1 > T0sh Then
                ' This branch calls no Seigen, so the mix and environment values are used
                ' unclamped.
                C0 = (11.0 * W - C - 0.82 * G + 404.0) * Ganma1 * Ganma2 * Ganma3
                ' The time ratio reaches one half when T1 - T0sh equals 0.16 * VS^1.8. Its
                ' exponent 1.4 * VS^-0.18 falls as VS grows.
                SH = C0 * T0sh ^ (-0.08) * (1.0 - (RH / 100) ^ 3) * ((T1 - T0sh) / (0.16 * VS ^ 1.8 + (T1 - T0sh))) ^ (1.4 * VS ^ (-0.18))
                SH *= 10 ^ -6
            End If
        End If

    End Function
#End Region

#Region "メソッド(コンクリート体積変動)"
    ''' <summary>
    ''' Only TYPE1 1 and 3 have formulas; other types return 0. The result is a strain, the base
    ''' curve minus an optional second curve, times 1e-6.
    ''' </summary>
    Public Function EV(ByVal T1 As Double, ByVal B_FLG As Integer) As Double  'コンクリート構成体とは一線を画す

        '****************************************************************************
        'FLG = 1;  遮熱処置 採用
        'FLG = 9;  遮熱処置 無し
        '       変数名 内容				    単位	            入力値/出力値
        '            T 材齢（日）       	 (day)               入力値
        '       T0 　熱計算の打ち切り材齢(day) 日数            入力値



        '****************************************************************************


        EV = 0.0
        ' Uses the current C and W, which an earlier Creep or SH call under SPEC1 1 may already
        ' have clamped through Seigen.
        Dim KA As Double = W / C

        Dim ZET, Ebase, TT0 As Double

        If TYPE1 = 1 Then     'A-N 質
            ZET = 1.0
            TT0 = 0.3
            If T1 > TT0 Then
                ' The temperature term is 0 at TMAX = 20. At TMAX = 50 it is 50 * (1 -
                ' exp(-0.972)) ≈ 31.
                Ebase = 3070 * Math.Exp(-7.2 * KA) + 50 * (1 - Math.Exp(-0.0000012 * (TMAX - 20) ^ 4))
                Dim A, B, R As Double
                A = 3.7 * Math.Exp(-6.8 * KA) : B = 0.25 * Math.Exp(+2.5 * KA)
                R = ZET * Ebase * (1 - Math.Exp(-A * (T1 - TT0) ^ B))

                ' Only B_FLG = 1 subtracts the second curve, with a ceiling of 150; any other
                ' value subtracts nothing.
                If B_FLG = 1 Then
                    Ebase = 150.0    '遮熱対策時
                Else
                    Ebase = 0.0
                End If
                A = 0.69 : B = 1.11
                EV = (R - Ebase * (1 - Math.Exp(-A * (T1 - TT0) ^ B))) * 1.0 * 10 ^ -6

            End If

        ElseIf TYPE1 = 3 Then  '細粒質
            ' Same structure as type 1, with a 1.2 multiplier, start age 0.2 day, ceiling 165 and
            ' different A and B for the subtracted curve.
            ZET = 1.2
            TT0 = 0.2
            If T1 > TT0 Then
                Ebase = 3070 * Math.Exp(-7.2 * KA) + 50 * (1 - Math.Exp(-0.0000012 * (TMAX - 20) ^ 4))
                Dim A, B, R As Double
                A = 3.7 * Math.Exp(-6.8 * KA) : B = 0.25 * Math.Exp(+2.5 * KA)
                R = ZET * Ebase * (1 - Math.Exp(-A * (T1 - TT0) ^ B))

                If B_FLG = 1 Then
                    Ebase = 165.0    '遮熱対策時
                Else
                    Ebase = 0.0
                End If
                A = 0.45 : B = 1.53
                EV = (R - Ebase * (1 - Math.Exp(-A * (T1 - TT0) ^ B))) * 1.0 * 10 ^ -6

            End If
        End If

    End Function
#End Region

#Region "メソッド(コンクリート体積変動)"
    ''' <summary>
    ''' WC is computed from the already-clamped C and W and then clamped itself. For example, C =
    ''' 260 and W = 230 give 88.5, which becomes 65.
    ''' </summary>
    Private Sub Seigen()
        '本来はフレッシュ試験で管理する４項目
        '計算の安定性を考慮して制限を加える
        '特に若材齢において、セメント量が大きく、W/Cも高い条件では危険である

        If C < 260.0 Then C = 260.0
        If C > 500.0 Then C = 500.0

        If W < 130.0 Then W = 130.0
        If W > 230.0 Then W = 230.0

        WC = W / C * 100.0
        If WC < 40.0 Then WC = 40.0
        If WC > 65.0 Then WC = 65.0

        If RH < 45.0 Then RH = 45.0
        If RH > 80.0 Then RH = 80.0

        If VS < 25.0 Then VS = 25.0
        If VS > 300.0 Then VS = 300.0


    End Sub
#End Region

End Class

''' <summary>
''' Gives the modulus from the SPEC1 1 strength curve keyed by CoTYPE, then 4700 * sqrt(FC), scaled
''' by SBY.
''' </summary>
Public Class YoungEc
    Public SigC91 As Double
    Public CoTYPE As Integer
    Public SUNIT As Integer   '単位選択（0:N,mm 1:tf,m）
    Private SBY() As Double = {1.0, 1000.0}

    Public Function EC(ByVal T As Double) As Double
        Dim FC As Double

        Dim RA, RB, RC As Single  '（定数）
        If CoTYPE = 3 Then
            RA = 2.9 : RB = 0.97 : RC = 1.07

        ElseIf CoTYPE = 2 Then
            RA = 6.2 : RB = 0.93 : RC = 1.15

        Else
            RA = 4.5 : RB = 0.95 : RC = 1.11
        End If

        ' Same curve as CreepClass1.FC under SPEC1 1, with CoTYPE in place of TYPE1.
        FC = T * SigC91 * RC / (RA + RB * T)


        Dim ZET, Ec1 As Double  '定数
        ZET = 1.0 : Ec1 = ZET * 4.7 * 1000 * FC ^ 0.5
        EC = Ec1 * SBY(SUNIT)

    End Function

End Class
