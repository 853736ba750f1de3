' Holds one structural model as numbered tables of materials, properties, coordinate systems, grid
' points and elements, and fills them from XML. XMLtoDATA walks the child sections of the given
' element in document order and builds one object per accepted card. Each object is stored through
' an indexed property whose setter adds a new key or replaces an existing one. The 要素 section also
' orders element numbers by centroid distance through G0, which reads GRID, so the 格点 section must
' come before 要素 in the input.
Imports System.Collections.Generic
Imports System.Linq.Enumerable
Imports System.Xml.Linq
Imports Microsoft
Imports System.Runtime
Imports System


Partial Public Class STR
    ' プロパティ(construction)
    Public GRID_Hash As New System.Collections.Hashtable
    ''' <summary>
    ''' Holds both MAT1 and MAT2 cards keyed by MAT_NO, so the two kinds share one number space.
    ''' </summary>
    Public MAT1_Hash As New System.Collections.Hashtable
    Public PBAR_Hash As New System.Collections.Hashtable
    Public PBUSH_Hash As New System.Collections.Hashtable
    Public PSHELL_Hash As New System.Collections.Hashtable
    Public CORD2R_Hash As New System.Collections.Hashtable
    ''' <summary>
    ''' Receives only non-tmp 汎用 elements, keyed by E_NO.
    ''' </summary>
    Public ELM_Hash As New System.Collections.Hashtable

    '要素数（2D、1D）
    Public STR_NO As Integer   '構造番号
    Public B_NU As Integer     '１次元有限要素数
    Public P_NU As Integer     '２次元有限要素数
    ''' <summary>
    ''' Set to the length of ElmNaRaBi, so it counts tmp elements and every 汎用 child, unlike B_NU +
    ''' P_NU.
    ''' </summary>
    Public ElmNO_ALL As Integer  '二次元及び１次元要素数の和
    ''' <summary>
    ''' Element numbers of the 汎用 children, ascending by the distance of their centroid from the
    ''' origin as computed by G0.
    ''' </summary>
    Public ElmNaRaBi As New List(Of Integer)  '並び順配列

    '（１）計算用のcommand
    Default Public Property GRID(ByVal i As Integer) As GRID
        Get
            ' Hashtable returns Nothing for an absent key instead of throwing, so a missing grid
            ' number surfaces later as a null reference wherever a coordinate is read; as the
            ' Default property it also serves STR(i) indexing.
            Return GRID_Hash(i)
        End Get
        Set(ByVal Value As GRID)
            ' Adds a new key or replaces the old value, so a repeated G_NO keeps the card read
            ' last; every table below follows the same pattern.
            If GRID_Hash.ContainsKey(i) Then
                GRID_Hash(i) = Value
            Else
                GRID_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Property MAT1(ByVal i As Integer) As MAT1
        Get
            Return MAT1_Hash(i)
        End Get
        Set(ByVal Value As MAT1)
            If MAT1_Hash.ContainsKey(i) Then
                MAT1_Hash(i) = Value
            Else
                MAT1_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Property PBAR(ByVal i As Integer) As PBAR
        Get
            Return PBAR_Hash(i)
        End Get
        Set(ByVal Value As PBAR)
            If PBAR_Hash.ContainsKey(i) Then
                PBAR_Hash(i) = Value
            Else
                PBAR_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Property PBUSH(ByVal i As Integer) As PBUSH
        Get
            Return PBUSH_Hash(i)
        End Get
        Set(ByVal Value As PBUSH)
            If PBUSH_Hash.ContainsKey(i) Then
                PBUSH_Hash(i) = Value
            Else
                PBUSH_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Property PSHELL(ByVal i As Integer) As PSHELL
        Get
            Return PSHELL_Hash(i)
        End Get
        Set(ByVal Value As PSHELL)
            If PSHELL_Hash.ContainsKey(i) Then
                PSHELL_Hash(i) = Value
            Else
                PSHELL_Hash.Add(i, Value)
            End If
        End Set
    End Property
    Public Property CORD2R(ByVal i As Integer) As CORD2R
        Get
            Return CORD2R_Hash(i)
        End Get
        Set(ByVal Value As CORD2R)
            If CORD2R_Hash.ContainsKey(i) Then
                CORD2R_Hash(i) = Value
            Else
                CORD2R_Hash.Add(i, Value)
            End If
        End Set
    End Property

    Public Property ELM(ByVal i As Integer) As ELM
        Get
            Return ELM_Hash(i)
        End Get
        Set(ByVal Value As ELM)
            If ELM_Hash.ContainsKey(i) Then
                ELM_Hash(i) = Value
            Else
                ELM_Hash.Add(i, Value)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sections are chosen by element name and any other name is skipped; within a section, only
    ''' children with more than one attribute become objects.
    ''' </summary>
    Public Sub XMLtoDATA(ByVal DAT As XElement)

        '******************************************
        ' Neither the counters nor ElmNaRaBi are reset, so a second call (the RCANASET result)
        ' adds its elements to those of the first.

        For Each A As XElement In DAT.Elements

            ' The XName is compared with a plain string, so only names without a namespace match.
            If A.Name = "構造番号" Then
                ' CInt throws on non-numeric text, which stops the read midway and leaves the
                ' sections already read stored.
                STR_NO = CInt(A.Value)
                '************************************************************
            ElseIf A.Name = "材質" Then
                For Each B As XElement In A.Elements
                    '　//★（１）材質
                    If B.Name = "MAT1" And B.Attributes.Count > 1 Then

                        Dim py As New MAT1
                        py.ITYPE = 0
                        py.MAT_NO = CInt(B.@MAT_NO)
                        py.TITLE = B.@タイトル
                        py.E = CDbl(B.@E)
                        py.NU = CDbl(B.@NU)
                        py.ALF = CDbl(B.@A)
                        py.MiTuDo = CDbl(B.@RHO)
                        ' A missing attribute gives Nothing, which VB's = treats as equal to an
                        ' empty string, so a missing G and an empty G both take the CALC1 path.
                        If B.@G = "" Then
                            Call py.CALC1()
                        Else
                            py.G = CDbl(B.@G)
                        End If
                        MAT1(py.MAT_NO) = py

                        '     //★（１）材質
                    ElseIf B.Name = "MAT2" And B.Attributes.Count > 1 Then

                        ' MAT2 is stored as a MAT1 object flagged with ITYPE 1 and only the G11 to
                        ' G33 terms set; a MAT1 and a MAT2 with the same MAT_NO replace each
                        ' other.
                        Dim py As New MAT1
                        py.ITYPE = 1
                        py.MAT_NO = CInt(B.@MAT_NO)
                        py.TITLE = B.@タイトル
                        py.G11 = CDbl(B.@G11)
                        py.G12 = CDbl(B.@G12)
                        py.G13 = CDbl(B.@G13)
                        py.G22 = CDbl(B.@G22)
                        py.G23 = CDbl(B.@G23)
                        py.G33 = CDbl(B.@G33)
                        MAT1(py.MAT_NO) = py

                    End If

                Next
                '　　//★（３）プロパティ
            ElseIf A.Name = "PROPERTY" Then

                For Each B As XElement In A.Elements

                    If B.Name = "PBAR" And B.Attributes.Count > 1 Then

                        Dim py As New PBAR
                        py.PRO_NO = CInt(B.@PRO_NO)
                        py.TITLE = B.@タイトル

                        py.MAT_NO = CInt(B.@MAT_NO)
                        py.A = CDbl(B.@A)
                        py.I1 = CDbl(B.@I1)
                        py.I2 = CDbl(B.@I2)
                        py.J1 = CDbl(B.@J)

                        ' As with G above, a missing or empty Y1 zeroes WY1 and WZ1; only when Y1
                        ' is present are Y1 and Z1 read and Call1 run, so Z1 is then required.
                        If B.@Y1 = Nothing Then
                            py.WY1 = 0
                            py.WZ1 = 0
                        Else
                            py.Y1 = CDbl(B.@Y1)
                            py.Z1 = CDbl(B.@Z1)
                            Call py.Call1()
                        End If

                        PBAR(py.PRO_NO) = py

                    ElseIf B.Name = "PBUSH" And B.Attributes.Count > 1 Then
                        Dim py As New PBUSH
                        py.PRO_NO = CInt(B.@PRO_NO)
                        py.TITLE = B.@タイトル

                        py.K1 = CDbl(B.@K1)
                        py.K2 = CDbl(B.@K2)
                        py.K3 = CDbl(B.@K3)
                        py.K4 = CDbl(B.@K4)
                        py.K5 = CDbl(B.@K5)
                        py.K6 = CDbl(B.@K6)

                        PBUSH(py.PRO_NO) = py

                    ElseIf B.Name = "PSHELL" And B.Attributes.Count > 1 Then
                        Dim py As New PSHELL
                        py.PRO_NO = CInt(B.@PRO_NO)
                        py.MAT_NO = CInt(B.@MAT_NO)
                        py.TITLE = B.@タイトル
                        py.T = CDbl(B.@T)
                        PSHELL(py.PRO_NO) = py

                    End If

                Next
                '　//★（４）局所座標系
            ElseIf A.Name = "局所座標系" Then
                For Each B As XElement In A.Elements
                    If B.Name = "CORD2R" And B.Attributes.Count > 1 Then

                        Dim py As New CORD2R
                        py.CID_NO = CType(B.@CID_NO, Integer)
                        py.A1 = CType(B.@A1, Double)
                        py.A2 = CType(B.@A2, Double)
                        py.A3 = CType(B.@A3, Double)
                        py.B1 = CType(B.@B1, Double)
                        py.B2 = CType(B.@B2, Double)
                        py.B3 = CType(B.@B3, Double)
                        py.C1 = CType(B.@C1, Double)
                        py.C2 = CType(B.@C2, Double)
                        py.C3 = CType(B.@C3, Double)

                        ' Calc runs after all nine point coordinates are set and before the system
                        ' is stored.
                        py.Calc()

                        CORD2R(py.CID_NO) = py

                    End If
                Next
                '　//★（２）格点
            ElseIf A.Name = "格点" Then
                For Each B As XElement In A.Elements
                    If B.Name = "GRID" And B.Attributes.Count > 1 Then

                        Dim py As New GRID
                        ' G_NO is both the object's number and its table key, and G0 looks it up
                        ' by the GN values of elements.
                        py.G_NO = CType(B.@G_NO, Integer)
                        py.X = CType(B.@X, Double)
                        py.Y = CType(B.@Y, Double)
                        py.Z = CType(B.@Z, Double)
                        py.PS = B.@PS

                        '       　局所座標系のない場合には、0と代入
                        If B.@CD Is Nothing OrElse B.@CD.Trim = "" Then
                            py.CD = 0
                        Else
                            py.CD = CType(B.@CD, Integer)
                        End If
                        ' X0eqX is called only after X, Y, Z and CD are assigned.
                        py.X0eqX()
                        GRID(py.G_NO) = py
                    End If
                Next
                '　//★（９）要素
                ' 　//幅優先探索法の前段階として、1次元要素の重心位置の順にソートを行う
            ElseIf A.Name = "要素" Then

                ' The query covers every 汎用 child, including tmp elements and ones with few
                ' attributes, and runs when the loop below iterates it. Ordering is stable, so
                ' equal distances keep document order, and types G0 does not handle keep its
                ' initial value as their distance.
                Dim ELMNO As IEnumerable(Of Integer) = (From element In A.<汎用> Order By Me.G0(element)(3) Select CInt(element.@E_NO))
                For Each item As Integer In ELMNO
                    ElmNaRaBi.Add(item)
                Next
                '   応力計算に必要なデータの抽出を行う
                'ここでは１次元要素数－２次元要素数を求める
                ElmNO_ALL = ElmNaRaBi.Count

                ' ElmNO_ALL, set just above, counts the whole ordering list, while B_NU and P_NU
                ' below count only stored CBAR/CBUSH and CQUAD4 elements.
                For Each B As XElement In A.Elements
                    If B.Name = "汎用" And B.Attributes.Count > 1 Then
                        ' tmp elements stay in ElmNaRaBi but get no ELM entry and no count.
                        If Not B.@ETYPE = "tmp" Then
                            Dim py As New ELM
                            py.ETYPE = B.@ETYPE
                            py.E_NO = CType(B.@E_NO, Integer)
                            py.PRO_NO = CType(B.@PRO_NO, Integer)

                            ' CalSet receives all child elements of the card, including its GN
                            ' node list.
                            py.CalSet(B.Elements)
                            ELM(py.E_NO) = py
                            ' Any other ETYPE is stored in ELM but counted in neither B_NU nor
                            ' P_NU.
                            If py.ETYPE = "CBAR" Or py.ETYPE = "CBUSH" Then
                                B_NU += 1
                            ElseIf py.ETYPE = "CQUAD4" Then
                                P_NU += 1
                            End If
                        End If
                    End If
                Next
            End If
        Next

    End Sub
End Class
