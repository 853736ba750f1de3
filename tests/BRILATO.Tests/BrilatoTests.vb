''' <summary>BRILATO's jobs, run as its users run it: BRILATO.exe [/xt|/OUTDBEAM] model.xml.</summary>
Public Class BrilatoTests

    Private Shared Function Brilato(dir As String, args As String) As String
        Dim out As String = Run.Program("BRILATO.exe", args, dir)
        Assert.True(Run.ExitCode = 0, out)
        Return out
    End Function

    ''' <summary>The print-file row of a node or element: its numbers after the first column.</summary>
    Private Shared Function Row(lines As String(), header As String, no As Integer) As Double()
        Dim at As Integer = Array.FindIndex(lines, Function(l) l.StartsWith(" " & header & " ,"))
        Dim line As String = lines.Skip(at + 2).First(Function(l) l.Split(","c)(0).Trim() = no.ToString())
        Return line.Split(","c).Skip(1).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()
    End Function

    Private Shared Function Disp(file As String, node As Integer, c As String) As Double
        Return CDbl(XDocument.Load(file).Root.Elements("変位").First(Function(e) e.@NO = node.ToString()).Attribute(c))
    End Function

    Private Shared Sub Edit(dir As String, name As String, ParamArray changes() As String)
        Dim text As String = File.ReadAllText(Path.Combine(dir, name))
        For i As Integer = 0 To changes.Length - 1 Step 2
            Assert.Contains(changes(i), text)
            text = text.Replace(changes(i), changes(i + 1))
        Next
        File.WriteAllText(Path.Combine(dir, name), text)
    End Sub

    Private Const Dbeam As String = "</節点集中荷重><初期変位><DBEAM E_NO=""2"" U1=""0"" U2=""0"" U3=""0"" U4=""0"" U5=""0"" U6=""0"" U7=""0.001"" U8=""0"" U9=""0"" U10=""0"" U11=""0"" U12=""0"" /></初期変位>"

    <Fact>
    Public Sub LinearPrintFile()
        Dim dir As String = Run.Folder("beam.xml")
        Brilato(dir, "beam.xml")
        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "beam.out"))
        Assert.Equal(-0.0013333, Row(lines, "変位", 3)(2), 7)
        Assert.Equal(10.0, Row(lines, "反力", 1)(2), 6)
        ' Both bars are counted in the header, and bar 1 carries the full moment at its fixed end.
        Assert.Contains(" 梁断面力 ,2", lines)
        Assert.Equal(20.0, Row(lines, "梁断面力", 1)(5), 6)
    End Sub

    <Fact>
    Public Sub LinearXmlPerCase()
        Dim dir As String = Run.Folder("beam.xml")
        Brilato(dir, "/xt beam.xml")
        Dim result As String = Path.Combine(dir, "beam", "S000001.xml")
        Assert.Equal("線形解析", XDocument.Load(result).Root.Name.LocalName)
        Assert.Equal(-0.0013333333, Disp(result, 3, "T3"), 9)
    End Sub

    <Fact>
    Public Sub OutDbeamWritesBarDisplacements()
        Dim dir As String = Run.Folder("beam.xml")
        Brilato(dir, "/OUTDBEAM beam.xml")
        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "beamDBEAM.csv"))
        Assert.Contains(" 梁部材系変位 ,2", lines)
        ' Element 2, end j, local y: the tip deflection.
        Assert.Equal(-0.0013333, Row(lines, "梁部材系変位", 2)(7), 7)
        Assert.True(File.Exists(Path.Combine(dir, "beam.out")))
    End Sub

    <Fact>
    Public Sub NodeInLocalCoordinateSystem()
        ' CORD2R 10: z along basic x, x along basic z, y against basic y; node 3 is given in it.
        Dim dir As String = Run.Folder("beam.xml")
        Edit(dir, "beam.xml", "<格点>", "<局所座標系><CORD2R CID_NO=""10"" A1=""0"" A2=""0"" A3=""0"" B1=""1"" B2=""0"" B3=""0"" C1=""0"" C2=""0"" C3=""1"" /></局所座標系><格点>",
             "G_NO=""3"" X=""2"" Y=""0"" Z=""0"" PS="""" CD=""""", "G_NO=""3"" X=""2"" Y=""0"" Z=""0"" PS="""" CD=""10""")
        Brilato(dir, "/xt beam.xml")
        Dim result As String = Path.Combine(dir, "beam", "S000001.xml")
        Assert.Equal(-0.0013333333, Disp(result, 3, "T1"), 9)
        Assert.Equal(0.0, Disp(result, 3, "T3"), 9)
        Assert.Equal(-0.001, Disp(result, 3, "C2"), 9)
        Assert.Equal(-0.00041666667, Disp(result, 2, "T3"), 9)
    End Sub

    <Fact>
    Public Sub PinnedEndOfAnInclinedBar()
        ' Two bars at 45 degrees, clamped at both far ends, bar 2 pinned at node 2: two cantilevers
        ' of length √2 share a load of 10 across them, P L³ / 6 E I.
        Dim dir As String = Run.Folder("beam.xml", "dynamic_step.xml")
        Edit(dir, "beam.xml", "G_NO=""2"" X=""1"" Y=""0"" Z=""0""", "G_NO=""2"" X=""1"" Y=""0"" Z=""1""", "G_NO=""3"" X=""2"" Y=""0"" Z=""0""", "G_NO=""3"" X=""2"" Y=""0"" Z=""2""",
             "<GN>2</GN><GN>3</GN><X1>0</X1><X2>0</X2><X3>1</X3>", "<GN>2</GN><GN>3</GN><X1>0</X1><X2>0</X2><X3>1</X3><PA>56</PA>",
             "<GN>1</GN></SPC>", "<GN>1</GN><GN>3</GN></SPC>", "<FORCE G_NO=""3"" N1=""0"" N2=""0"" N3=""-10"" />", "<FORCE G_NO=""2"" N1=""0"" N2=""10"" N3=""0"" />")
        Brilato(dir, "/xt beam.xml")
        Assert.Equal(0.00023570226, Disp(Path.Combine(dir, "beam", "S000001.xml"), 2, "T2"), 10)
        ' The same frame under the sudden load of dynamic_step: the pin releases no mass it lacks.
        Dim model As XDocument = XDocument.Load(Path.Combine(dir, "beam.xml"))
        model.Root.<解析コントロール>.Single().ReplaceWith(XDocument.Load(Path.Combine(dir, "dynamic_step.xml")).Root.<解析コントロール>.Single())
        model.Save(Path.Combine(dir, "dyn.xml"))
        ' Without a display, a run that stops on NaN ends with an error instead of a message box.
        Environment.SetEnvironmentVariable("DISPLAY", Nothing)
        Brilato(dir, "/xt dyn.xml")
        Assert.Equal(0.00020820159, Disp(Path.Combine(dir, "dyn", "S000030.xml"), 2, "T2"), 10)
    End Sub

    <Fact>
    Public Sub GravityOnAMassAtANodeInLocalAxes()
        ' As NodeInLocalCoordinateSystem, with the tip load as the weight of a mass of 10; nodes 1
        ' and 2 have no CD attribute at all.
        Dim dir As String = Run.Folder("beam.xml")
        Edit(dir, "beam.xml", "<格点>", "<局所座標系><CORD2R CID_NO=""10"" A1=""0"" A2=""0"" A3=""0"" B1=""1"" B2=""0"" B3=""0"" C1=""0"" C2=""0"" C3=""1"" /></局所座標系><格点>",
             "G_NO=""3"" X=""2"" Y=""0"" Z=""0"" PS="""" CD=""""", "G_NO=""3"" X=""2"" Y=""0"" Z=""0"" PS="""" CD=""10""", " CD="""" />", " />", "RHO=""7.85""", "RHO=""0""",
             "</要素>", "<汎用 ETYPE=""CONM2"" E_NO=""3"" PRO_NO=""0""><GN>3</GN><CID>0</CID><M>10</M></汎用></要素>",
             "<FORCE G_NO=""3"" N1=""0"" N2=""0"" N3=""-10"" />", "", "</節点集中荷重>", "</節点集中荷重><重力荷重><GRAV CID_NO=""0"" N1=""0"" N2=""0"" N3=""-1"" /></重力荷重>")
        Brilato(dir, "/xt beam.xml")
        Assert.Equal(-0.0013333333, Disp(Path.Combine(dir, "beam", "S000001.xml"), 3, "T1"), 9)
    End Sub

    <Fact>
    Public Sub CreepFromAnEarlyAgeThenALinearControl()
        ' Steps of half a day from day 0, then a linear control after the creep one.
        Dim dir As String = Run.Folder("creep.xml", "beam.xml")
        Dim linear As String = XDocument.Load(Path.Combine(dir, "beam.xml")).Root.<解析コントロール>.Single().ToString()
        Edit(dir, "creep.xml", "増分日=""7""", "増分日=""0.5""", "</ROOT>", linear & "</ROOT>")
        Brilato(dir, "/xt creep.xml")
        Assert.True(Disp(Path.Combine(dir, "creep", "S01_000000.75.xml"), 3, "T3") < 0)
        ' Numbering runs on from the creep stages.
        Assert.True(Disp(Path.Combine(dir, "creep", "S000003.xml"), 3, "T3") < 0)
    End Sub

    <Fact>
    Public Sub CreepWritesEachStepAndItsList()
        Dim dir As String = Run.Folder("creep.xml")
        Brilato(dir, "/xt creep.xml")
        Dim folder As String = Path.Combine(dir, "creep")
        Dim listed = XDocument.Load(Path.Combine(folder, "FOUT.xml")).Root.Elements("OUTFILE").ToList()
        Assert.Equal(6, listed.Count)
        Dim first As String = Path.Combine(folder, Path.GetFileName(listed(0).Element("XML").Value.Replace("\", "/")))
        Dim last As String = Path.Combine(folder, Path.GetFileName(listed(5).Element("XML").Value.Replace("\", "/")))
        Assert.Equal("3.5", XDocument.Load(first).Root.Attribute("経過日数").Value)
        ' Shrinkage shortens the bars and creep lets the tip sink further with time.
        Assert.Equal(-0.000201307, Disp(first, 3, "T1"), 8)
        Assert.True(Disp(last, 3, "T3") < Disp(first, 3, "T3") * 1.5)
        Assert.True(File.Exists(Path.Combine(folder, "CMAT1.csv")))
    End Sub

    <Fact>
    Public Sub CreepTemperatureIsAppliedOnce()
        Dim dir As String = Run.Folder("creep.xml")
        Edit(dir, "creep.xml", "</節点集中荷重>", "</節点集中荷重><温度荷重><TEMPPRB E_NO=""1"" TA=""20"" TB=""20"" TP1A=""0"" TP1B=""0"" TP2A=""0"" TP2B=""0"" /><TEMPPRB E_NO=""2"" TA=""20"" TB=""20"" TP1A=""0"" TP1B=""0"" TP2A=""0"" TP2B=""0"" /></温度荷重>")
        Brilato(dir, "/xt creep.xml")
        ' Shrinkage -0.201 mm plus thermal 2 x 1.0E-5 x 20 x 2 m = +0.800 mm at day 3.5.
        Assert.Equal(0.000598693, Disp(Path.Combine(dir, "creep", "S01_000003.50.xml"), 3, "T1"), 8)
    End Sub

    <Fact>
    Public Sub InitialDisplacementStaysConstant()
        Dim dir As String = Run.Folder("creep.xml", "nonlinear_static.xml", "beam.xml")
        Edit(dir, "nonlinear_static.xml", "N3=""-10""", "N3=""0""", "<進行関数番号>1<", "<進行関数番号>-1<", "</節点集中荷重>", Dbeam)
        Brilato(dir, "/xt nonlinear_static.xml")
        For i As Integer = 1 To 5
            Assert.Equal(0.001, Disp(Path.Combine(dir, "nonlinear_static", "S00000" & i & ".xml"), 3, "T1"), 9)
        Next
        ' Creep: the same 1 mm on top of the shrinkage of the bars without it, at every step.
        Dim plain As String = Run.Folder("creep.xml")
        Edit(dir, "creep.xml", "N3=""-100""", "N3=""0""", "</節点集中荷重>", Dbeam)
        Edit(plain, "creep.xml", "N3=""-100""", "N3=""0""")
        Brilato(dir, "/xt creep.xml")
        Brilato(plain, "/xt creep.xml")
        For Each f As String In Directory.GetFiles(Path.Combine(plain, "creep"), "S0*.xml")
            Dim withDbeam As String = Path.Combine(dir, "creep", Path.GetFileName(f))
            Assert.Equal(0.001, Disp(withDbeam, 3, "T1") - Disp(f, 3, "T1"), 9)
        Next
        ' Linear: two analyses on one structure each give 1 mm.
        Edit(dir, "beam.xml", "N3=""-10""", "N3=""0""", "</節点集中荷重>", Dbeam,
             "</線形解析>", "</線形解析><線形解析><構造番号>1</構造番号><拘束番号>1</拘束番号><CASE><CASE番号>2</CASE番号><荷重番号>1</荷重番号><倍率>1</倍率></CASE></線形解析>")
        Brilato(dir, "/xt beam.xml")
        Assert.Equal(0.001, Disp(Path.Combine(dir, "beam", "S000001.xml"), 3, "T1"), 9)
        Assert.Equal(0.001, Disp(Path.Combine(dir, "beam", "S000002.xml"), 3, "T1"), 9)
    End Sub

    <Fact>
    Public Sub NonlinearStaticPrintFileAndPlots()
        Dim dir As String = Run.Folder("nonlinear_static.xml")
        Brilato(dir, "nonlinear_static.xml")
        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "nonlinear_static.out"))
        Assert.Contains(" Time:5", lines)
        ' The ramp reaches half the load at time 5.
        Assert.Equal(-0.00066667, Row(lines.SkipWhile(Function(l) l <> " Time:5").ToArray(), "変位", 3)(2), 8)
        Dim plot = Function(n As Integer) File.ReadAllLines(Path.Combine(dir, "nonlinear_static_PLOT0" & n & ".txt"))
        Assert.Equal("5,-0.000666666666666667", plot(1).Last())
        ' 3006 is Mz at end i, 3016 Mz at end j (elements 1 and 2, at time 1: a tenth of the load).
        Assert.Equal("1,2,0.999999999999998", plot(3)(plot(3).Length - 5))
        Assert.Equal("1,-1,-1.77635683940025E-15", plot(4)(plot(4).Length - 5))
    End Sub

    <Fact>
    Public Sub DynamicStepLoadOvershootsTwice()
        ' Mass 10 on a spring of 1000 under a sudden force of 10: static 0.01, the undamped peak 0.02
        ' at half the period, pi / 10 s.
        Dim dir As String = Run.Folder("dynamic_step.xml")
        Brilato(dir, "/xt dynamic_step.xml")
        Assert.Equal(10, Directory.GetFiles(Path.Combine(dir, "dynamic_step"), "S*.xml").Length)
        Dim rows = File.ReadAllLines(Path.Combine(dir, "dynamic_step_PLOT01.txt")).Skip(8).Select(Function(l) l.Split(","c).Select(Function(v) Val(v)).ToArray()).ToList()
        Dim peak = rows.OrderByDescending(Function(r) r(1)).First()
        Assert.Equal(0.02, peak(1), 3)
        Assert.Equal(0.314, peak(0), 1)
        Assert.Equal(0.0198000758, Disp(Path.Combine(dir, "dynamic_step", "S000030.xml"), 2, "T1"), 9)
    End Sub

    <Fact>
    Public Sub Rbe2LinksDependentNodes()
        Dim dir As String = Run.Folder("rbe2_two.xml")
        Brilato(dir, "/xt rbe2_two.xml")
        ' As shipped: a ramp to 1 at time 10, so half the linear values at time 5.
        Dim half As String = Path.Combine(dir, "rbe2_two", "S000005.xml")
        Assert.Equal(-0.00020833, Disp(half, 3, "T3"), 8)
        Assert.Equal(-0.000625, Disp(half, 6, "T3"), 8)
        Edit(dir, "rbe2_two.xml", "<解析タイプ>非線形解析", "<解析タイプ>線形解析")
        Brilato(dir, "rbe2_two.xml")
        Dim lines As String() = File.ReadAllLines(Path.Combine(dir, "rbe2_two.out"))
        Dim expected = New Dictionary(Of Integer, Double()) From {
            {2, {0, 0, -0.00041667, 0, 0.00075, 0}}, {3, {0.000375, 0, -0.00041667, 0, 0.00075, 0}},
            {5, {-0.000375, 0, -0.00041667, 0, 0.00075, 0}}, {4, {0.000375, 0, -0.00125, 0, 0.000875, 0}},
            {6, {-0.000375, 0, -0.00125, 0, 0.000875, 0}}}
        For Each node In expected
            For c As Integer = 0 To 5
                Assert.Equal(node.Value(c), Row(lines, "変位", node.Key)(c), 8)
            Next
        Next
        Assert.Equal(10.0, Row(lines, "反力", 1)(2), 6)
        Assert.Equal(-20.0, Row(lines, "反力", 1)(4), 6)
        Assert.Equal(0.0, Row(lines, "反力", 2)(2), 6)
        Assert.Equal(0.0, Row(lines, "反力", 2)(4), 6)
    End Sub
End Class
