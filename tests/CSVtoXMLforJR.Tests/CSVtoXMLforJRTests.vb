''' <summary>CSVtoXMLforJR.exe in each of its modes, run as TimeARCS and its users run it.</summary>
Public Class CSVtoXMLforJRTests
    ''' <summary>
    ''' The CSV files are written and read in Shift_JIS both here and by CSVtoXMLforJR.
    ''' </summary>
    Private Shared ReadOnly SJIS As Text.Encoding = Text.Encoding.GetEncoding("Shift_JIS")

    ''' <summary>
    ''' A non-zero exit code fails the test, and the program's output becomes the failure message.
    ''' </summary>
    Private Shared Function Convert(dir As String, args As String) As String
        Dim out As String = Run.Program("CSVtoXMLforJR.exe", args, dir)
        Assert.True(Run.ExitCode = 0, out)
        Return out
    End Function

    ''' <summary>Writes lines as the Shift_JIS CSV that CALC1 reads.</summary>
    Private Shared Sub Csv(dir As String, name As String, ParamArray lines() As String)
        ' Each line is written exactly as given, so a line without a trailing comma tests a row
        ' that runs to the line end.
        File.WriteAllLines(Path.Combine(dir, name), lines, SJIS)
    End Sub

    <Fact>
    Public Sub WorkbookToCsvToXmlThatBrilatoRuns()
        Dim dir As String = Run.Folder("beam.xlsx", "beam.xml")
        ' The sample model is renamed so the beam.xml made by the conversion does not replace it,
        ' and both models can then be analysed.
        File.Move(Path.Combine(dir, "beam.xml"), Path.Combine(dir, "given.xml"))
        ' One call converts the workbook to CSV and then the CSV to XML.
        Convert(dir, "/xlsx_to_csv beam /to_xml")
        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "beam.csv"), SJIS)
        Assert.StartsWith("構造物形状,", lines(0))
        Assert.All(lines, Sub(l) Assert.EndsWith(",", l))
        ' Numbers are written in the invariant culture, so the expansion coefficient appears as
        ' "1.2E-05".
        Assert.Contains(",,,1,steel,200000000,0.3,1.2E-05,7.85,", lines(5))
        ' The row at index 6 is empty in the workbook and comes out as commas only, as many as on
        ' the first line.
        Assert.Equal(New String(","c, lines(0).Count(Function(c) c = ","c)), lines(6))
        ' The conversion leaves no extra workbook behind.
        Assert.Single(Directory.GetFiles(dir, "*.xlsx"))
        ' The analysis of the converted model prints what the model as given prints.
        Run.Program("BRILATO.exe", "beam.xml", dir)
        Dim converted As String = File.ReadAllText(Path.Combine(dir, "beam.out"))
        Run.Program("BRILATO.exe", "given.xml", dir)
        ' The tip deflection here is the same one that BrilatoTests.LinearPrintFile checks.
        Assert.Contains("-1.3333E-03", converted)
        ' The two print files must match in every character.
        Assert.Equal(File.ReadAllText(Path.Combine(dir, "given.out")), converted)
    End Sub

    <Fact>
    Public Sub WorkbookToCsvOnly()
        Dim dir As String = Run.Folder("beam.xlsx")
        Convert(dir, "/xlsx_to_csv beam")
        Assert.True(File.Exists(Path.Combine(dir, "beam.csv")))
        ' /xlsx_to_csv alone writes no XML.
        Assert.False(File.Exists(Path.Combine(dir, "beam.xml")))
        Assert.Equal({Path.Combine(dir, "beam.xlsx")}, Directory.GetFiles(dir, "*.xlsx"))
    End Sub

    <Fact>
    Public Sub CsvToXmlByBaseName()
        Dim dir As String = Run.Folder()
        ' ReadAllText reads the sample as UTF-8, its default, and the text is rewritten in
        ' Shift_JIS for the program.
        File.WriteAllText(Path.Combine(dir, "beam.csv"), File.ReadAllText(Path.Combine(Run.Bin, "data", "beam.csv")), SJIS)
        Convert(dir, "/xml beam")
        Dim root As XElement = XDocument.Load(Path.Combine(dir, "beam.xml")).Root
        Assert.Equal("-10", root.<荷重>.<節点集中荷重>.<FORCE>.@N3)
        ' The last 汎用 entry is the second bar, between nodes 2 and 3.
        Assert.Equal({"2", "3"}, root...<汎用>.Last().<GN>.Select(Function(g) g.Value))
        Assert.Equal("1", root.<解析コントロール>.<線形解析>.<CASE>.<倍率>.Value)
    End Sub

    <Fact>
    Public Sub Opt1RowSwitchesToAttributePairs()
        Dim dir As String = Run.Folder()
        ' After the OPT1 row, each name/value pair becomes an attribute, even when the row has no
        ' trailing comma.
        Csv(dir, "m.csv", "構造物形状,", "OPT1,", ",FORCE,G_NO,3,N1,0,", ",MOMENT,G_NO,3,N1,5", ",構造番号,1,")
        Convert(dir, "/xml m")
        Dim root As XElement = XDocument.Load(Path.Combine(dir, "m.xml")).Root
        ' The OPT1 row itself produces no element.
        Assert.Empty(root...<OPT1>)
        Assert.Equal("0", root.<構造物形状>.<FORCE>.@N1)
        Assert.Equal("5", root.<構造物形状>.<MOMENT>.@N1)
        Assert.Equal("1", root.<構造物形状>.<構造番号>.Value)
    End Sub

    <Fact>
    Public Sub RowsThatRunToTheLineEnd()
        Dim dir As String = Run.Folder()
        ' A lone "," row ends a block. The "GN()" header reads that column's values to the line
        ' end as repeated GN children.
        Csv(dir, "r.csv", "構造物形状,", ",構造番号,1", ",名前", ",テーブル", ",,x,1,2", ",,y,3,4", ",", ",テーブル", ",,x,5", ",,y,6,8", ",",
            ",格点,", ",,GRID,", ",,,G_NO,X,GN()", ",,,1,5,7,8", ",,,2")
        Convert(dir, "/xml r")
        Dim shape As XElement = XDocument.Load(Path.Combine(dir, "r.xml")).Root.<構造物形状>.Single()
        Assert.Equal("1", shape.<構造番号>.Value)
        Assert.Single(shape.<名前>)
        ' A second table block adds its own tables, and a longer row adds more.
        Assert.Equal({"1", "2", "5", Nothing}, shape.<テーブル>.Select(Function(t) t.<x>.Value))
        Assert.Equal({"3", "4", "6", "8"}, shape.<テーブル>.Select(Function(t) t.<y>.Value))
        ' A list to the line's end, and a record shorter than its header: its X is blank.
        Dim grids = shape.<格点>.<GRID>.ToList()
        Assert.Equal({"7", "8"}, grids(0).<GN>.Select(Function(g) g.Value))
        ' The short record still gets an X attribute, and its value is empty.
        Assert.Equal({"2", ""}, {grids(1).@G_NO, grids(1).@X})
    End Sub

    <Fact>
    Public Sub NcXmlSplitsByMark()
        Dim dir As String = Run.Folder()
        ' Each マーク_Attribute child produces one 区間. The x values are dealt out by position, and
        ' the single y is copied into each.
        File.WriteAllText(Path.Combine(dir, "n.xml"), "<ROOT><波形検査><区間><マーク_Attribute>A</マーク_Attribute><マーク_Attribute>B</マーク_Attribute><x>1</x><x>2</x><y>z</y></区間></波形検査></ROOT>")
        Convert(dir, "/ncxml n")
        Dim parts = XDocument.Load(Path.Combine(dir, "n_NC.xml")).Root.<波形検査>.<区間>.ToList()
        Assert.Equal({"A", "B"}, parts.Select(Function(p) p.@マーク))
        Assert.Equal({"1", "2"}, parts.Select(Function(p) p.<x>.Value))
        Assert.Equal({"z", "z"}, parts.Select(Function(p) p.<y>.Value))
    End Sub

    <Fact>
    Public Sub AddReplacesTheFirstWaveCheck()
        Dim dir As String = Run.Folder()
        File.WriteAllText(Path.Combine(dir, "a.xml"), "<ROOT><波形検査><old>1</old></波形検査><構造番号>7</構造番号></ROOT>")
        Csv(dir, "a.csv", "波形検査,", ",new,2,")
        ' Only the first 波形検査 is replaced; the other elements of a.xml stay as they were.
        Convert(dir, "/add a.csv a.xml")
        Dim root As XElement = XDocument.Load(Path.Combine(dir, "a.xml")).Root
        Assert.Empty(root...<old>)
        Assert.Equal("7", root.<構造番号>.Value)
        Assert.Equal("2", root.<波形検査>.<new>.Value)
    End Sub

    <Fact>
    Public Sub FullPathsAsGiven()
        Dim dir As String = Run.Folder()
        Csv(dir, "in.csv", "構造物形状,", ",構造番号,1,")
        ' Two quoted full paths with no mode switch. The quotes are needed because Run.Folder puts
        ' a space in the folder name.
        Convert(dir, """" & Path.Combine(dir, "in.csv") & """ """ & Path.Combine(dir, "out.xml") & """")
        Assert.Equal("1", XDocument.Load(Path.Combine(dir, "out.xml")).Root.<構造物形状>.<構造番号>.Value)
    End Sub

    <Fact>
    Public Sub EmptyCsvGivesAnEmptyRoot()
        Dim dir As String = Run.Folder()
        ' With no lines given, the file is empty.
        Csv(dir, "e.csv")
        Convert(dir, "/xml e")
        Assert.Empty(XDocument.Load(Path.Combine(dir, "e.xml")).Root.Elements())
    End Sub
End Class
