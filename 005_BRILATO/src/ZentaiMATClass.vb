''' <summary>
''' Numbers every (node ID, freedom) pair of the model and keeps one TotalNodeFD record per number
''' in TFU. INDESET must register every pair before ReDimTFU allocates TFU. Boundary flags,
''' rigid-link constraints, prescribed values, loads and residuals are then written to the record
''' found through MATIND. SyuKuSyouINDX afterwards gives each record a reduced index, counting
''' constrained and free freedoms separately. Every lookup assumes its pair was registered, because
''' the Hashtable indexer yields Nothing for an unknown key, which reads as 0.
''' </summary>
Public Class ZentaiMATClass
    '
    Public MATIND As Hashtable = New Hashtable
    Public CMATIND As HashSet(Of MATINDX) = New HashSet(Of MATINDX)
    Public NMATMAX As Integer

    Public BCMAX As Integer
    Public MPCMAX As Integer = 0
    Public TFU As TotalNodeFD()

    '########################################## MATIND の作成［＃＃ＩＤ番号とＦ番号　（縦長　通し番号が知りたい）］　###########################
    Public Sub INDESET(ByVal ID As Integer, ByVal FD As Integer)
        Dim MSET As MATINDX
        MSET.FN = FD : MSET.No = ID
        ' HashSet.Add returns False for a pair already seen, so a repeated registration keeps its
        ' first number. Numbering starts at 1 in call order.
        If (CMATIND.Add(MSET) = True) Then
            NMATMAX += 1
            MATIND.Add(MSET, NMATMAX)
        End If
    End Sub

    Public Sub ReDimTFU()
        ' ReDim without Preserve discards any records already filled, so this must run before they
        ' are written. Slot 0 is never numbered.
        ReDim Me.TFU(NMATMAX)
    End Sub

    '　ｂｓの境界条件無条件
    Public Sub BCSET(ByVal ID As Integer, ByVal FD As Integer)
        Dim SetNo As Integer
        Dim MSET As MATINDX
        MSET.FN = FD : MSET.No = ID
        SetNo = MATIND(MSET)
        TFU(SetNo).BC = 1
        ' BCMAX counts calls, so marking the same freedom twice counts it twice.
        BCMAX += 1
    End Sub

    '#################################状態ベクトルへの通し番号を割り当てる。境界条件指定されたものはその番号は
    '#################################問題ＩＤの大きい方に配置するから。
    '#################################初期状態　１　あり得ない
    Public Sub SyuKuSyouINDX()
        Dim i As Integer, k0 As Integer

        k0 = 0
        Dim k1 As Integer = 0

        ' Two independent counters each start at 1: flags 0, 1, 0, 2 give ISK 1, 1, 2, 2. Freedoms
        ' marked by RBE2MPCSET (flag 2) join the constrained sequence.
        For i = 1 To NMATMAX
            If (TFU(i).BC <> 0) Then    '境界条件指定あり
                k1 += 1
                TFU(i).ISK = k1
            Else
                k0 = k0 + 1
                TFU(i).ISK = k0
            End If
        Next
    End Sub

    '######################MPCの縮小自由度のアドレスを探し拘束式をセットする[ＩＤ=NPi,F]の自由度を0からMaxのNP0に拡大する式を全体マトリクスに記憶し
    Public Sub RBE2MPCSET(ByVal NP0 As Integer, ByVal NPi As Integer, ByVal No0 As GRID, ByVal Noi As GRID)
        Dim DB(3) As Double, KP(3) As Integer
        Dim Lx As Double, Ly As Double, Lz As Double
        Dim iC As Integer, NmoMAX As Integer, i As Integer
        Dim MS As MATINDX, kFD As Integer
        '#################################################【6行１１列のＲＢＥ拘束条件をｄｂ＝ｋ0を使用し作成】################################
        '-----------0-----------------------------------------1-----------------2-----------------3-----------------4-----------------5-------------
        ' u0 = Ui - lz1 * θz0 + ly1 * θy0;v0 = Vi - -lx1 * θx0 + lz1 * θz0;w0 = Wi - ly1 * θy0 + lx1 * θx0;θx0 = θxi; θy0 = θyi; θz0 = θzi;
        Lx = Noi.X0 - No0.X0 : Ly = Noi.Y0 - No0.Y0 : Lz = Noi.Z0 - No0.Z0
        ' Each of the six freedoms of node NPi becomes a rigid-link copy of node NP0. Rotations
        ' copy the matching rotation with coefficient 1. Each translation adds the cross product
        ' of NP0's rotation with the offset L = Noi - No0, so for iC = 1, u_i = u_0 + Lz θy - Ly
        ' θz. P0 holds the sequence numbers of NP0's freedoms and DB holds the coefficients.
        For iC = 1 To 6
            NmoMAX = 1 : DB(1) = 1.0 : MS.FN = iC : MS.No = NP0 : kFD = MATIND(MS) : KP(1) = kFD

            If iC = 1 Then
                NmoMAX = 3 : DB(2) = Lz : MS.FN = 5 : MS.No = NP0 : kFD = MATIND(MS) : KP(2) = kFD
                DB(3) = -Ly : MS.FN = 6 : MS.No = NP0 : kFD = MATIND(MS) : KP(3) = kFD
            ElseIf iC = 2 Then
                NmoMAX = 3 : DB(2) = -Lz : MS.FN = 4 : MS.No = NP0 : kFD = MATIND(MS) : KP(2) = kFD
                DB(3) = Lx : MS.FN = 6 : MS.No = NP0 : kFD = MATIND(MS) : KP(3) = kFD
            ElseIf iC = 3 Then
                NmoMAX = 3 : DB(2) = Ly : MS.FN = 4 : MS.No = NP0 : kFD = MATIND(MS) : KP(2) = kFD
                DB(3) = -Lx : MS.FN = 5 : MS.No = NP0 : kFD = MATIND(MS) : KP(3) = kFD
            End If
            MS.FN = iC : MS.No = NPi : kFD = MATIND(MS)
            '#################################################【ＭＰＣの自由度コレクター】################################
            '
            TFU(kFD).BC = 2
            TFU(kFD).NP = NmoMAX
            '
            ReDim TFU(kFD).P0(NmoMAX) : ReDim TFU(kFD).DB(NmoMAX)
            ' DB and KP are reused across iterations, but only the first NmoMAX entries are
            ' copied, so stale translation terms never reach rotation rows.
            For i = 1 To NmoMAX
                TFU(kFD).P0(i) = KP(i) : TFU(kFD).DB(i) = DB(i)
            Next
            ' MPCMAX grows by six per call.
            MPCMAX += 1
            '
        Next

    End Sub

    Public Function NOD_TFU(ByVal ID As Integer, ByVal FD As Integer) As TotalNodeFD
        Dim SetNo As Integer
        Dim MSET As MATINDX
        MSET.FN = FD : MSET.No = ID
        SetNo = MATIND(MSET)
        Return TFU(SetNo)
    End Function


    ''' <summary>
    ''' U holds the prescribed value and DU its change since the previous setting: U = 0.2 followed
    ''' by D1 = 0.5 gives DU = 0.3. The next two methods do the same for Ud and Udd.
    ''' </summary>
    Public Sub SPCD_SET(ByVal ID As Integer, ByVal C1 As Integer, ByVal D1 As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.No = ID : MS.FN = C1 : SetNo = MATIND(MS)
        '
        TFU(SetNo).DU = D1 - TFU(SetNo).U : TFU(SetNo).U = D1
    End Sub

    Public Sub INT_V_SET(ByVal ID As Integer, ByVal C1 As Integer, ByVal D1 As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.No = ID : MS.FN = C1 : SetNo = MATIND(MS)
        '
        TFU(SetNo).DUd = D1 - TFU(SetNo).Ud : TFU(SetNo).Ud = D1
    End Sub

    Public Sub INT_Vd_SET(ByVal ID As Integer, ByVal C1 As Integer, ByVal D1 As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.No = ID : MS.FN = C1 : SetNo = MATIND(MS)
        '
        TFU(SetNo).DUdd = D1 - TFU(SetNo).Udd : TFU(SetNo).Udd = D1
    End Sub

    Public Sub FSET_Force(ByVal ID As Integer, ByVal X1 As Double, ByVal X2 As Double, ByVal X3 As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.No = ID : MS.FN = 1 : SetNo = MATIND(MS)
        ' Loads accumulate, so repeated calls add up until TFUF0Set or CREEP0SET clears them.
        TFU(SetNo).F += X1
        MS.No = ID : MS.FN = 2 : SetNo = MATIND(MS)
        TFU(SetNo).F += X2
        MS.No = ID : MS.FN = 3 : SetNo = MATIND(MS)
        TFU(SetNo).F += X3
    End Sub
    Public Sub FSET_Force1(ByVal ID As Integer, ByVal Free1 As Integer, ByVal X1 As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.No = ID : MS.FN = Free1 : SetNo = MATIND(MS)
        TFU(SetNo).F += X1
    End Sub

    Public Sub FSET_Moment(ByVal ID As Integer, ByVal X1 As Double, ByVal X2 As Double, ByVal X3 As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.No = ID : MS.FN = 4 : SetNo = MATIND(MS)
        TFU(SetNo).F += X1
        MS.No = ID : MS.FN = 5 : SetNo = MATIND(MS)
        TFU(SetNo).F += X2
        MS.No = ID : MS.FN = 6 : SetNo = MATIND(MS)
        TFU(SetNo).F += X3
    End Sub

    Public Sub R0Set()
        For i = 1 To NMATMAX
            TFU(i).R = 0.0
        Next
    End Sub
    Public Sub TFUDU0Set()
        For i = 1 To NMATMAX
            TFU(i).DU = 0.0
        Next
    End Sub
    Public Sub TFUF0Set()
        For i = 1 To NMATMAX
            TFU(i).F = 0.0
        Next
    End Sub

    Public Sub CREEP0SET()
        For i = 1 To NMATMAX
            ' Ud, Udd, DUd, DUdd, BC and the constraint data are left untouched.
            TFU(i).DU = 0.0 : TFU(i).U = 0.0 : TFU(i).R = 0.0 : TFU(i).F = 0.0
        Next
    End Sub

    Public Sub R_SET(ByVal ID As Integer, ByVal FD As Integer, ByVal R As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.FN = FD : MS.No = ID
        SetNo = MATIND(MS)
        TFU(SetNo).R = R
    End Sub

    ''' <summary>
    ''' This adds to R, unlike R_SET, which overwrites it.
    ''' </summary>
    Public Sub R_ADDSET(ByVal ID As Integer, ByVal FD As Integer, ByVal R As Double)
        Dim MS As MATINDX, SetNo As Integer
        MS.FN = FD : MS.No = ID
        SetNo = MATIND(MS)
        TFU(SetNo).R += R

    End Sub

End Class
