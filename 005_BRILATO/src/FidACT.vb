' Holds the settings of one analysis run, read from an XML element, plus small record types for
' constraints, constraint values and element data. XMLREAD walks the element's children once, in
' order, and matches each by its Japanese name. It fills scalar settings, load case lists, and
' hashtables of integer arrays keyed by property number. It also builds the HOKAN3 interpolation
' functions in BANEFUNC. NHendou then edits a BANEFUNC function in place, using another function's
' Yout value at a given argument. So XMLREAD must run first, and any 関数 element must come before
' the 軸力変動関数 element that names it.
Option Infer On
Option Explicit On
Public Class SPC
    Public C1 As String
    Public GN As New List(Of Integer)
End Class
Public Class SPCD
    Public C1 As String
    Public G_NO As Integer
    Public D1 As Double
End Class
Public Class TEMPPRB
    Public E_NO As Integer
    Public TA As Double
    Public TB As Double
    Public TP1A As Double
    Public TP1B As Double
    Public TP2A As Double
    Public TP2B As Double
End Class
''' <summary>
''' Every setting keeps its declared default when its element is absent, because XMLREAD assigns a
''' field only when the matching child element is present.
''' </summary>
Public Class CalcCont
    Public ST_NO As Integer
    Public SPC_NO As Integer
    Public DEFOLTO As Boolean = False
    Public LageDISP As Integer
    Public ZakutuON As Integer = 0
    Public MAXCALC As Integer
    Public dT As Double
    Public PICH_OUT As Integer
    Public LoadNu As Integer
    Public LCase As New List(Of Integer)
    Public LoadFuncNO As New List(Of Integer)
    Public NUBFNC As Integer
    Public BANEFUNC As New List(Of HOKAN3)
    Public SPCSPCT As New List(Of SPCSpectrum)
    ''' <summary>
    ''' The arc-length settings are filled only from children of the 弧長法 element.
    ''' </summary>
    Public Property NOD_SNAP As Integer = 0
    Public Fre_SNAP As Integer
    Public Property DLL_SNAP As Double
    Public Property TIME_SNAP As Double = 0.0
    Public Property SYU_SNAP As Double = 0.01
    Public MAXSYU As Integer = 1
    Public Property SYUSOKU1 As Double = 0.01
    Public Start_Stage_DB As Integer
    Public End_Stage_DB As Integer
    Public BetaR As Double = 0.0
    Public Delta As Double = 0.0
    Public RayleighA As Double
    Public RayleighB As Double
    Public DynRUN As Integer = 0
    ''' <summary>
    ''' Stays -1 unless a 動的解析 element is read.
    ''' </summary>
    Public DynStart As Double = -1
    ''' <summary>
    ''' Scratch array shared across XMLREAD. Each ReDim allocates a new array before it is filled
    ''' and stored, so every hashtable entry keeps its own array and later entries don't overwrite
    ''' earlier ones.
    ''' </summary>
    Dim NoF() As Integer
    ''' <summary>
    ''' These hashtables are keyed by the PRO_NO attribute as an Integer. Hashtable.Add throws
    ''' ArgumentException on a repeated key, so each property number may appear only once per table.
    ''' </summary>
    Public PBUSH_Has As New Hashtable
    Public PBER_Has As New Hashtable
    Public TimeFUNC_Has As New Hashtable
    Public NFUNC_Has As New Hashtable
    Public DLOAD0 As Integer = 0
    ''' <summary>
    ''' Names not matched here are skipped. CInt and CDbl throw on text that isn't numeric, so one
    ''' malformed value aborts the rest of the read after earlier settings are already stored.
    ''' </summary>
    Public Sub XMLREAD(CFREE As XElement)
        Dim VL As XName = "PRO_NO"
        Dim VL_F1 As XName = "NF1"
        Dim VL_F2 As XName = "NF2"
        Dim VL_F3 As XName = "NF3"
        Dim VL_F4 As XName = "NF4"
        Dim VL_F5 As XName = "NF5"
        Dim VL_F6 As XName = "NF6"
        Dim VL_NA As XName = "NEA"
        Dim VL_NI1 As XName = "NEI1"
        Dim VL_NI2 As XName = "NEI2"
        Dim VL_Start As XName = "動解開始時刻"
        Dim VL_New As XName = "Newmark法"
        Dim VL_BR As XName = "BetaR"
        Dim VL_Del As XName = "Delta"
        Dim VL_Ray As XName = "レーリー減衰"
        Dim VL_RA As XName = "RayleighA"
        Dim VL_RB As XName = "RayleighB"
        Dim VL_Time As XName = "時間依存要素"
        Dim VL_eq As XName = "地震波"
        Dim VL_No As XName = "関数番号"
        Dim VL_TYPE As XName = "関数タイプ"
        Dim VL_TITLE As XName = "関数タイトル"
        Dim VL_Xi As XName = "Xi"
        Dim VL_Yi As XName = "Yi"
        Dim VL_FN1 As XName = "F1"
        Dim VL_FN2 As XName = "F2"
        Dim I, J As Integer
        Dim LINE() As String
        ReDim LINE(63)
        For Each MEM In CFREE.Elements
            ' The flag becomes 1 only for the exact value 行う; any other text, including empty,
            ' gives 0. DLOAD0 below follows the same rule.
            If MEM.Name = "大変形" Then
                If MEM.Value = "行う" Then
                    LageDISP = 1
                Else
                    LageDISP = 0
                End If
            ElseIf MEM.Name = "構造番号" Then
                ST_NO = CInt(MEM.Value)
            ElseIf MEM.Name = "拘束番号" Then
                SPC_NO = CInt(MEM.Value)
            ElseIf MEM.Name = "荷重増分" Then
                dT = CDbl(MEM.Value)
            ElseIf MEM.Name = "慣らし解析" Then
                If MEM.Value = "行う" Then
                    DLOAD0 = 1
                Else
                    DLOAD0 = 0
                End If
            ElseIf MEM.Name = "最大解析回数" Then
                MAXCALC = CInt(MEM.Value)
            ElseIf MEM.Name = "最大収束回数" Then
                MAXSYU = CInt(MEM.Value)
            ElseIf MEM.Name = "収束判定値" Then
                SYUSOKU1 = CDbl(MEM.Value)
            ElseIf MEM.Name = "結果出力間隔" Then
                PICH_OUT = CInt(MEM.Value)
            ElseIf MEM.Name = "ディバッグ出力" Then
                For Each ME1 In MEM.Elements
                    If ME1.Name = "スタート" Then
                        Start_Stage_DB = CInt(ME1.Value)
                    ElseIf ME1.Name = "終了" Then
                        End_Stage_DB = CInt(ME1.Value)
                    End If
                Next
            ElseIf MEM.Name = "弧長法" Then
                For Each ME1 In MEM.Elements
                    If ME1.Name = "着目点" Then
                        NOD_SNAP = CInt(ME1.Value)
                    ElseIf ME1.Name = "着目変位方向" Then
                        Fre_SNAP = CInt(ME1.Value)
                    ElseIf ME1.Name = "変位制御量" Then
                        DLL_SNAP = CDbl(ME1.Value)
                    ElseIf ME1.Name = "弧長スタート" Then
                        TIME_SNAP = CDbl(ME1.Value)
                    ElseIf ME1.Name = "収束判定値" Then
                        SYU_SNAP = CDbl(ME1.Value)
                    End If
                Next
            ElseIf MEM.Name = "荷重" Then
                For Each ME1 In MEM.Elements
                    If ME1.Name = "荷重番号" Then
                        ' Load numbers and progress function numbers go into separate lists.
                        ' Nothing checks that their counts match, and the lists are never cleared,
                        ' so several 荷重 elements accumulate.
                        LCase.Add(CInt(ME1.Value))
                    ElseIf ME1.Name = "進行関数番号" Then
                        LoadFuncNO.Add(CInt(ME1.Value))
                    End If
                Next
                ' LoadNu counts 荷重番号 entries only, across every 荷重 element read so far.
                LoadNu = LCase.Count
            ElseIf MEM.Name = "非線形要素" Then
                For Each ME1 In MEM.Elements
                    If ME1.Name = "PBUSH" And ME1.HasAttributes = True Then
                        ' A PBUSH entry holds 7 integers: PRO_NO at index 0, then NF1 to NF6 at
                        ' indices 1 to 6. Elements without attributes are skipped.
                        ReDim NoF(6)
                        NoF(0) = CInt(CStr(ME1.Attribute(VL)))
                        NoF(1) = CInt(CStr(ME1.Attribute(VL_F1)))
                        NoF(2) = CInt(CStr(ME1.Attribute(VL_F2)))
                        NoF(3) = CInt(CStr(ME1.Attribute(VL_F3)))
                        NoF(4) = CInt(CStr(ME1.Attribute(VL_F4)))
                        NoF(5) = CInt(CStr(ME1.Attribute(VL_F5)))
                        NoF(6) = CInt(CStr(ME1.Attribute(VL_F6)))
                        PBUSH_Has.Add(NoF(0), NoF)
                    ElseIf ME1.Name = "PBER" And ME1.HasAttributes = True Then
                        ' A PBER entry holds 4 integers: PRO_NO, then NEA, NEI1 and NEI2.
                        ReDim NoF(3)
                        NoF(0) = CInt(CStr(ME1.Attribute(VL)))
                        NoF(1) = CInt(CStr(ME1.Attribute(VL_NA)))
                        NoF(2) = CInt(CStr(ME1.Attribute(VL_NI1)))
                        NoF(3) = CInt(CStr(ME1.Attribute(VL_NI2)))

                        PBER_Has.Add(NoF(0), NoF)
                    End If
                Next
            ElseIf MEM.Name = "動的解析" Then
                ' The Newmark and Rayleigh values come from the first matching child of each named
                ' sub-element.
                DynStart = CDbl(MEM.Elements(VL_Start).Value)
                BetaR = CDbl(MEM.Elements(VL_New).Elements(VL_BR).Value)
                Delta = CDbl(MEM.Elements(VL_New).Elements(VL_Del).Value)
                RayleighA = CDbl(MEM.Elements(VL_Ray).Elements(VL_RA).Value)
                RayleighB = CDbl(MEM.Elements(VL_Ray).Elements(VL_RB).Value)
                For Each ME1 In MEM.Elements(VL_Time).Elements
                    If ME1.Name = "TimePBUSH" And ME1.HasAttributes = True Then
                        ' TimePBUSH uses the same 7-slot layout as PBUSH, but is stored in
                        ' TimeFUNC_Has.
                        ReDim NoF(6)
                        NoF(0) = CInt(CStr(ME1.Attribute(VL)))
                        NoF(1) = CInt(CStr(ME1.Attribute(VL_F1)))
                        NoF(2) = CInt(CStr(ME1.Attribute(VL_F2)))
                        NoF(3) = CInt(CStr(ME1.Attribute(VL_F3)))
                        NoF(4) = CInt(CStr(ME1.Attribute(VL_F4)))
                        NoF(5) = CInt(CStr(ME1.Attribute(VL_F5)))
                        NoF(6) = CInt(CStr(ME1.Attribute(VL_F6)))
                        TimeFUNC_Has.Add(NoF(0), NoF)
                    End If
                Next
                ' Every child of 地震波 becomes one SPCSpectrum, which reads itself and is appended
                ' in document order.
                For Each ME1 In MEM.Elements(VL_eq).Elements
                    Dim SS As New SPCSpectrum
                    SS.XMLREAD(ME1)
                    SPCSPCT.Add(SS)
                Next
            ElseIf MEM.Name = "関数" Then
                Dim H As New HOKAN3
                H.ID = CInt(MEM.Elements(VL_No).Value)
                H.IHOK = CInt(MEM.Elements(VL_TYPE).Value)
                H.TITLE = MEM.Elements(VL_TITLE).Value
                ' The point count comes from the number of Xi elements. The Xi and Yi values are
                ' paired by position into 1-based X and Y slots, so the first pair lands in X(1)
                ' and Y(1).
                H.NP = MEM.Elements(VL_Xi).Count
                For I = 1 To H.NP
                    H.X(I) = CDbl(MEM.Elements(VL_Xi)(I - 1).Value)
                    H.Y(I) = CDbl(MEM.Elements(VL_Yi)(I - 1).Value)
                Next
                ' CALL1 runs after all points are set and before the function is listed, so it
                ' works on the complete point set.
                H.CALL1()
                BANEFUNC.Add(H)
            ElseIf MEM.Name = "軸力変動関数" Then
                Dim F1, F2 As Integer
                F1 = CInt(MEM.Elements(VL_FN1).Value)
                F2 = CInt(MEM.Elements(VL_FN2).Value)
                ' The whole element is stored, keyed by F1, so that it can later be passed to
                ' NHendou as XF2. F2 is read here but not used otherwise.
                NFUNC_Has.Add(F1, MEM)
                ' BukSet is called only on the first function already listed with ID F1. If that
                ' 関数 element appears later in the document, no BukSet happens.
                For Each JJ1 In BANEFUNC
                    If JJ1.ID = F1 Then
                        JJ1.BukSet()
                        Exit For
                    End If
                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adjusts function F1 using function F2's value at NNN and returns a stiffness-like figure. It
    ''' returns 0 unless both IDs are positive and both are found in BANEFUNC.
    ''' </summary>
    Public Function NHendou(F1 As Integer, XF2 As XElement, NNN As Double) As Double
        Dim F2, I, J, K, LL, IND1, IND2 As Integer
        Dim TT, A As Double
        Dim VL_F2 As XName = "F2"
        Dim VL_FTYPE As XName = "FTYPE"
        IND1 = -1 : IND2 = -1
        F2 = CInt(XF2.Elements(VL_F2).Value)
        ' The type defaults to 1 when FTYPE is absent. Type 1 also rescales the X values, while
        ' other types change only Y values.
        If XF2.Elements(VL_FTYPE).Any Then
            I = CInt((XF2.Elements(VL_FTYPE).Value))
        Else
            I = 1
        End If
        If F1 > 0 And F2 > 0 Then
            ' The loop doesn't stop at a match, so with duplicate IDs the last one wins.
            For J = 1 To BANEFUNC.Count
                If BANEFUNC(J - 1).ID = F1 Then IND1 = J - 1
                If BANEFUNC(J - 1).ID = F2 Then IND2 = J - 1
            Next
            If IND1 > -1 And IND2 > -1 Then
                ' With five points, the curve is made symmetric at ±Yout, with Y(3) and X(1), X(3)
                ' and X(5) left unchanged.
                If BANEFUNC(IND1).NP = 5 Then
                    ' A is the slope taken before any change. Example: X(4)=2 and Y(4)=10 give
                    ' A=5. If Yout=20, Y(1)=Y(2)=-20 and Y(4)=Y(5)=20. Type 1 then gives X(2)=-4
                    ' and X(4)=4, so TT=5; any other type keeps X(4)=2, so TT=10.
                    A = BANEFUNC(IND1).Y(4) / BANEFUNC(IND1).X(4)
                    BANEFUNC(IND1).Y(1) = -BANEFUNC(IND2).Yout(NNN)
                    BANEFUNC(IND1).Y(2) = BANEFUNC(IND1).Y(1)
                    BANEFUNC(IND1).Y(4) = -BANEFUNC(IND1).Y(1)
                    BANEFUNC(IND1).Y(5) = -BANEFUNC(IND1).Y(1)
                    If I = 1 Then
                        ' Dividing by the old slope keeps the line through X(2) and X(4) at the
                        ' original slope A.
                        BANEFUNC(IND1).X(2) = BANEFUNC(IND1).Y(2) / A
                        BANEFUNC(IND1).X(4) = BANEFUNC(IND1).Y(4) / A
                    End If
                    BANEFUNC(IND1).CALL1()
                    TT = BANEFUNC(IND1).Y(4) / BANEFUNC(IND1).X(4)
                Else
                    ' BukGet runs before scaling, so the scaling works on whatever points it
                    ' leaves. XMLREAD called BukSet only on functions named as F1.
                    BANEFUNC(IND1).BukGet()
                    For K = 1 To BANEFUNC(IND1).NP
                        If I = 1 Then
                            ' Each X (type 1 only) and each Y is multiplied by F2's value at NNN.
                            ' Yout is evaluated again for every point.
                            BANEFUNC(IND1).X(K) = BANEFUNC(IND1).X(K) * BANEFUNC(IND2).Yout(NNN)
                        End If
                        BANEFUNC(IND1).Y(K) = BANEFUNC(IND1).Y(K) * BANEFUNC(IND2).Yout(NNN)
                    Next
                    BANEFUNC(IND1).CALL1()
                    ' This branch always returns the fixed value 10000, whatever the points are.
                    TT = 10000
                End If
            End If
        End If
        Return TT
    End Function

End Class
