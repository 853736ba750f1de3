''' <summary>
''' Writes BRILATO's model XML as Nastran bulk data in small-field format: 8-character fields, the
''' card name in field 1, at most eight data fields a line and continuation lines whose first
''' field is empty. Element and attribute names are BRILATO's (STR, ELM, LOAD, SPCX, AnaCont).
''' </summary>
Public Class XMLtoNASTRANClass
    ''' <summary>
    ''' XMLDATA and Sw must both be set before any Xto method runs, because every card goes out
    ''' through Sw. XtoConT writes BEGIN BULK as its last line, so the cards from XtoN, XtoS and
    ''' XtoL only land in the bulk section if they are written after it.
    ''' </summary>
    Public XMLDATA As XDocument
    Public Sw As IO.StreamWriter

    '制御部（ケースコントロール）
    Public Sub XtoConT()
        Sw.WriteLine("SOL 101")
        Sw.WriteLine("CEND")
        ' With no control element, FirstOrDefault gives Nothing and the ?. passes it on, so the
        ' line becomes "TITLE = " with nothing after it.
        Sw.WriteLine("TITLE = " & XMLDATA.Root.<解析コントロール>.FirstOrDefault()?.<タイトル>.Value)
        For Each LI As XElement In XMLDATA.Root.<解析コントロール>.<線形解析>
            For Each CA As XElement In LI.<CASE>
                Sw.WriteLine("SUBCASE " & CA.<CASE番号>.Value)
                Sw.WriteLine("  LABEL = " & CA.<タイトル>.Value)
                ' Every case in a linear analysis block uses the block's one constraint number,
                ' which is the same set id that XtoL gives the SPC1 cards.
                Sw.WriteLine("  SPC = " & LI.<拘束番号>.Value)
                ' The LOAD id is the case number plus 1000000, so case 1 uses 1000001. XtoL writes
                ' the combining LOAD card of that case under the same id, apart from the plain
                ' load numbers below 1000000.
                Sw.WriteLine("  LOAD = " & (CInt(CA.<CASE番号>.Value) + 1000000).ToString())
            Next
        Next
        Sw.WriteLine("BEGIN BULK")
    End Sub

    '格点と局所座標系
    Public Sub XtoN()
        For Each B As XElement In XMLDATA.Root.<構造物形状>.<格点>.<GRID>
            Dim CD As String = If(B.@CD, "").Trim()
            ' A CD of "0" or a missing CD is written blank, and Nastran reads a blank there as the
            ' basic system. The CP field is left blank too.
            Card("GRID", B.@G_NO, "", R(B.@X), R(B.@Y), R(B.@Z), If(CD = "0", "", CD), B.@PS)
        Next
        ' RID is "0", so each system is given in basic coordinates. The nine point values overflow
        ' the first line, and C1 to C3 go onto the continuation line.
        For Each B As XElement In XMLDATA.Root.<構造物形状>.<局所座標系>.<CORD2R>
            Card("CORD2R", B.@CID_NO, "0", R(B.@A1), R(B.@A2), R(B.@A3), R(B.@B1), R(B.@B2), R(B.@B3), R(B.@C1), R(B.@C2), R(B.@C3))
        Next
    End Sub

    '材質、プロパティ、要素
    Public Sub XtoS()
        ' Only MAT1 and MAT2 children are written; any other material element is skipped.
        For Each B As XElement In XMLDATA.Root.<構造物形状>.<材質>.Elements()
            If B.Name = "MAT1" Then
                Card("MAT1", B.@MAT_NO, R(B.@E), R(B.@G), R(B.@NU), R(B.@RHO), R(B.@A))
            ElseIf B.Name = "MAT2" Then
                Card("MAT2", B.@MAT_NO, R(B.@G11), R(B.@G12), R(B.@G13), R(B.@G22), R(B.@G23), R(B.@G33))
            End If
        Next
        For Each B As XElement In XMLDATA.Root.<構造物形状>.<PROPERTY>.Elements()
            If B.Name = "PBAR" Or B.Name = "PBAR_RC" Then
                ' PBAR_RC is written as a plain PBAR card. Its fields are PID, MID, A, I1, I2 and
                ' J.
                Dim F As New List(Of String) From {B.@PRO_NO, B.@MAT_NO, R(B.@A), R(B.@I1), R(B.@I2), R(B.@J)}
                ' The two blanks fill NSM and the unused eighth field, so Y1 and Z1 start the
                ' continuation line as C1 and C2.
                If If(B.@Y1, "") <> "" Then F.AddRange({"", "", R(B.@Y1), R(B.@Z1)})
                Card("PBAR", F.ToArray())
            ElseIf B.Name = "PBUSH" Then
                Card("PBUSH", B.@PRO_NO, "K", R(B.@K1), R(B.@K2), R(B.@K3), R(B.@K4), R(B.@K5), R(B.@K6))
            ElseIf B.Name = "PSHELL" Or B.Name = "PSHELL_RC" Then
                ' The material number is given twice, as MID1 and MID2, so the same material also
                ' carries bending.
                Card("PSHELL", B.@PRO_NO, B.@MAT_NO, R(B.@T), B.@MAT_NO)
            End If
        Next
        ' Entries with at most one attribute are skipped.
        For Each B As XElement In XMLDATA.Root.<構造物形状>.<要素>.<汎用>
            If B.Attributes.Count <= 1 Then Continue For
            ' Children are read by position, as ELM.CalSet reads them.
            Dim S As String() = B.Elements().Select(Function(x) x.Value.Trim()).ToArray()
            ' Slot 1 holds PRO_NO. RBE2 and CONM2 have no property field, so they overwrite slot 1
            ' with their first child.
            Dim F As New List(Of String) From {B.@E_NO, B.@PRO_NO}
            Select Case B.@ETYPE
                Case "CBAR", "CBUSH"
                    F.AddRange({S(0), S(1)})
                    ' With fewer than four children, or a fourth child of "GV", the third child is
                    ' the orientation node G0. Otherwise children three to five are the X1..X3
                    ' vector, so children 2,3,0,0,1 give the vector (0,0,1).
                    If S.Length <= 3 OrElse S(3) = "GV" Then
                        F.Add(S(2))
                    Else
                        F.AddRange({R(S(2)), R(S(3)), R(S(4))})
                    End If
                    ' Padding to eight fields makes the extra children start the continuation
                    ' line. The first two (PA, PB) are copied as they are and the rest pass
                    ' through R. F has five or seven fields at this point, so the padding is three
                    ' or one.
                    If B.@ETYPE = "CBAR" And S.Length > 5 Then
                        F.AddRange(Enumerable.Repeat("", 8 - F.Count))
                        F.AddRange(S.Skip(5).Select(Function(v, i) If(i < 2, v, R(v))))
                    End If
                Case "CQUAD4"
                    ' Any children after the fourth grid are ignored.
                    F.AddRange(S.Take(4))
                Case "RBE2"
                    F(1) = S(0)
                    ' The remaining children follow in document order and continue onto further
                    ' lines as needed.
                    F.AddRange(S.Skip(1))
                Case "CONM2"
                    F(1) = S(0)
                    F.AddRange({S(1), R(S(2))})
                Case Else
                    ' Element types not listed here produce no card.
                    Continue For
            End Select
            Card(B.@ETYPE, F.ToArray())
        Next
    End Sub

    '荷重、境界条件、荷重の組合せ
    Public Sub XtoL()
        ' Every card from one load element shares its load number as the set id.
        For Each L As XElement In XMLDATA.Root.<荷重>
            Dim SID As String = L.<荷重番号>.Value
            For Each B As XElement In L.<節点集中荷重>.Elements()
                If B.Name = "FORCE" Or B.Name = "MOMENT" Then
                    ' CID is 0 and the scale is 1., so N1..N3 are the basic components.
                    Card(B.Name.LocalName, SID, B.@G_NO, "0", "1.", R(B.@N1), R(B.@N2), R(B.@N3))
                End If
            Next
            For Each B As XElement In L.<重力荷重>.<GRAV>
                Card("GRAV", SID, B.@CID_NO, "1.", R(B.@N1), R(B.@N2), R(B.@N3))
            Next
            ' A TEMPPRB element is written under the card name TEMPRB, with eight fields that fit
            ' on one line.
            For Each B As XElement In L.<温度荷重>.<TEMPPRB>
                Card("TEMPRB", SID, B.@E_NO, R(B.@TA), R(B.@TB), R(B.@TP1A), R(B.@TP1B), R(B.@TP2A), R(B.@TP2B))
            Next
            For Each B As XElement In L.<強制運動値>.<SPCD>
                Card("SPCD", SID, B.@G_NO, B.@C1, R(B.@D1))
            Next
        Next
        For Each SP As XElement In XMLDATA.Root.<境界条件>
            For Each B As XElement In SP.<SPC>
                Dim F As New List(Of String) From {SP.<拘束番号>.Value, B.@C1_NO}
                F.AddRange(B.Elements().Select(Function(x) x.Value.Trim()))
                Card("SPC1", F.ToArray())
            Next
        Next
        For Each CA As XElement In XMLDATA.Root.<解析コントロール>.<線形解析>.<CASE>
            Dim F As New List(Of String) From {(CInt(CA.<CASE番号>.Value) + 1000000).ToString(), "1."}
            Dim LNO = CA.<荷重番号>.ToList()
            Dim BAI = CA.<倍率>.ToList()
            ' The load numbers and factors are paired by their position.
            For i As Integer = 0 To LNO.Count - 1
                F.AddRange({R(BAI(i).Value), LNO(i).Value.Trim()})
            Next
            Card("LOAD", F.ToArray())
        Next
    End Sub

    ''' <summary>Writes one card: the name, then the fields eight a line, continued with a blank first field.</summary>
    Private Sub Card(ByVal Name As String, ByVal ParamArray Fields() As String)
        Dim Line As String = Name.PadRight(8)
        For i As Integer = 0 To Fields.Length - 1
            ' After every eight fields a new line starts with an empty first field. For example,
            ' ten fields give a line with the name and eight fields, then a line with a blank
            ' field and two fields. With no fields, only the name is written.
            If i > 0 And i Mod 8 = 0 Then
                ' Trimming only removes trailing blank fields, which leaves the fixed columns
                ' unchanged.
                Sw.WriteLine(Line.TrimEnd())
                Line = Space(8)
            End If
            ' A missing attribute (Nothing) becomes an empty field.
            Line &= If(Fields(i), "").Trim().PadRight(8)
        Next
        Sw.WriteLine(Line.TrimEnd())
    End Sub

    ''' <summary>
    ''' A real within 8 characters, always with a decimal point: 2.0E8 as 2.+8, -0.00041667 as
    ''' -4.167-4, 0 as 0. An empty or missing value stays blank.
    ''' </summary>
    Public Shared Function R(ByVal Text As String) As String
        If Text Is Nothing OrElse Text.Trim() = "" Then Return ""
        ' The invariant culture keeps "." as the decimal separator whatever the machine's locale
        ' is. Text that is not numeric throws here.
        Dim V As Double = Double.Parse(Text, Globalization.CultureInfo.InvariantCulture)
        ' This also covers -0.
        If V = 0 Then Return "0."
        ' "R" gives the shortest string that round-trips, which can be in E notation.
        Dim S As String = V.ToString("R", Globalization.CultureInfo.InvariantCulture)
        If Not S.Contains("E") Then
            ' Integers get a point so they read as reals, so 200 becomes "200.".
            If Not S.Contains(".") Then S &= "."
            S = S.Replace("-0.", "-.")
            ' The leading zero is dropped only when the string is too long: 0.1234567 becomes
            ' ".1234567", eight characters.
            If S.StartsWith("0.") And S.Length > 8 Then S = S.Substring(1)
            If S.Length <= 8 Then Return S
        End If
        ' Exponent form: E is the decimal exponent, and M lies in [1,10) before rounding.
        Dim E As Integer = CInt(Math.Floor(Math.Log10(Math.Abs(V))))
        Dim M As Double = V / 10 ^ E
        ' Room is the digits left after the point. Take 8, then subtract the exponent sign, the
        ' exponent digits, a minus sign if there is one, and 2 for the leading digit and point.
        ' For 123456789: E=8, Room=4, M=1.2346, giving "1.2346+8".
        Dim Room As Integer = 8 - If(E < 0, "-", "+").Length - Math.Abs(E).ToString().Length - If(V < 0, 1, 0) - 2
        M = Math.Round(M, Room)
        ' Rounding can carry M up to 10. For 999996000, Room=4 and M rounds to 10, so E becomes 9,
        ' M becomes 1 and the result is "1.+9".
        If Math.Abs(M) >= 10 Then
            E += 1
            M /= 10
        End If
        ' The "#" digits drop trailing zeros, so a whole mantissa such as 2 prints as "2" and gets
        ' its point on the next line.
        S = M.ToString("0." & New String("#"c, Room), Globalization.CultureInfo.InvariantCulture)
        If Not S.Contains(".") Then S &= "."
        Return S & If(E < 0, "-", "+") & Math.Abs(E).ToString()
    End Function
End Class
