''' <summary>XMLtoNASTRAN.exe [/ADD] model.xml, read back from the deck field by field.</summary>
Public Class XMLtoNASTRANTests

    ''' <summary>The deck's lines, each split into its 8-character fields (blanks trimmed).</summary>
    Private Shared Function Deck(dir As String) As List(Of String())
        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "beam.nas"), Text.Encoding.GetEncoding("Shift_JIS"))
        ' Each line is cut into (length + 7) \ 8 fields, so the last field may be shorter than
        ' eight characters: a 20-character line gives fields at 0–7, 8–15 and 16–19.
        Return lines.Select(Function(l) Enumerable.Range(0, (l.Length + 7) \ 8).Select(Function(i) l.Substring(i * 8, Math.Min(8, l.Length - i * 8)).Trim()).ToArray()).ToList()
    End Function

    Private Shared Function Card(deck As List(Of String()), ParamArray start() As String) As String()
        ' Single throws unless exactly one card begins with the given fields, so calling Card also
        ' asserts that the card occurs exactly once.
        Return deck.Single(Function(f) f.Take(start.Length).SequenceEqual(start))
    End Function

    <Fact>
    Public Sub WholeDeck()
        Dim dir As String = Run.Folder("beam.xml")
        Dim out As String = Run.Program("XMLtoNASTRAN.exe", "beam.xml", dir)
        Assert.Equal(0, Run.ExitCode)
        Assert.Contains("beam.nasを作成しました", out)
        Dim text As String() = File.ReadAllLines(Path.Combine(dir, "beam.nas"))
        Assert.Equal({"SOL 101", "CEND"}, text.Take(2))
        Assert.Contains("  LOAD = 1000001", text)
        Assert.Equal("ENDDATA", text.Last())
        Dim d = Deck(dir)
        ' The first eight-character field of "BEGIN BULK" is "BEGIN BU", and it must be the deck's
        ' eighth line.
        Assert.Equal(7, d.FindIndex(Function(f) f(0) = "BEGIN BU"))
        For g As Integer = 1 To 3
            Card(d, "GRID", g.ToString())
        Next
        ' Standard CBAR layout: element 2, property 1, end grids 2 and 3, orientation vector (0,
        ' 0, 1).
        Assert.Equal({"CBAR", "2", "1", "2", "3", "0.", "0.", "1."}, Card(d, "CBAR", "2"))
        Card(d, "MAT1", "1")
        Card(d, "PBAR", "1")
        Assert.Equal({"SPC1", "1", "123456", "1"}, Card(d, "SPC1"))
        Assert.Equal({"FORCE", "1", "3", "0", "1.", "0.", "0.", "-10."}, Card(d, "FORCE"))
        Assert.Equal({"LOAD", "1000001", "1.", "1.", "1"}, Card(d, "LOAD"))
    End Sub

    <Fact>
    Public Sub UpperCaseExtensionKeepsTheModel()
        Dim dir As String = Run.Folder()
        File.Copy(Path.Combine(Run.Bin, "data", "beam.xml"), Path.Combine(dir, "BEAM.XML"))
        Run.Program("XMLtoNASTRAN.exe", "BEAM.XML", dir)
        ' The upper-case input must still load as the model, with root ROOT, while the deck goes
        ' to BEAM.nas.
        Assert.Equal("ROOT", XDocument.Load(Path.Combine(dir, "BEAM.XML")).Root.Name.LocalName)
        Assert.Equal("ENDDATA", File.ReadAllLines(Path.Combine(dir, "BEAM.nas")).Last())
    End Sub

    <Fact>
    Public Sub AddWritesTheBulkDataOnly()
        Dim dir As String = Run.Folder("beam.xml")
        ' In /ADD mode the program waits for a key, so the "x" line fed to standard input lets it
        ' finish.
        Dim out As String = Run.Program("XMLtoNASTRAN.exe", "/ADD beam.xml", dir, "x" & vbLf)
        Assert.Equal(0, Run.ExitCode)
        Assert.Contains("キーを押してください", out)
        Dim d = Deck(dir)
        Assert.Equal("GRID", d.First()(0))
        Assert.Equal("LOAD", d.Last()(0))
        Assert.DoesNotContain(d, Function(f) f(0).StartsWith("SOL") Or f(0) = "ENDDATA" Or f(0).StartsWith("BEGIN"))
    End Sub

    <Fact>
    Public Sub RealFieldsFitEightCharacters()
        Dim dir As String = Run.Folder("beam.xml")
        Dim xml As String = Path.Combine(dir, "beam.xml")
        ' Only the FORCE direction components are changed, so this test exercises the real-number
        ' formatting.
        File.WriteAllText(xml, File.ReadAllText(xml).Replace("N1=""0"" N2=""0"" N3=""-10""", "N1=""-0.00041667"" N2=""123456789"" N3=""-10"""))
        Run.Program("XMLtoNASTRAN.exe", "beam.xml", dir)
        Dim d = Deck(dir)
        ' A value that needs an exponent, a negative one, zero, and an empty G left blank.
        Assert.Equal({"MAT1", "1", "2.+8", "", "0.3", "7.85", "1.2-5"}, Card(d, "MAT1"))
        ' Small-field reals drop the E so they fit eight characters: -0.00041667 becomes
        ' "-4.167-4" and 123456789 becomes "1.2346+8".
        Assert.Equal({"FORCE", "1", "3", "0", "1.", "-4.167-4", "1.2346+8", "-10."}, Card(d, "FORCE"))
        Assert.Equal("0.", Card(d, "GRID", "1")(3))
    End Sub
End Class
