''' <summary>
''' TimeARCS's jobs, Form1 driven as a user does (a display is needed: Xvfb in CI) in a process of
''' Driver, beside the other programs.
''' </summary>
Public Class Form1Tests
    Private Const Started As String = " で解析プログラムを実行開始しました。"
    Private Const Ended As String = " の解析プロセスが終了しました。"

    ''' <summary>Runs the driver on the workbook with the steps given; returns the log box's text.</summary>
    Private Shared Function Drive(workbook As String, ParamArray steps() As String) As String
        Dim out As String = Run.Program("TimeARCS.Tests.exe", """" & workbook & """ " & String.Join(" ", steps), Path.GetDirectoryName(workbook))
        Assert.True(Run.ExitCode = 0, out)
        Return File.ReadAllText(workbook & ".log")
    End Function

    <Fact>
    Public Sub AnalysisFromWorkbookThenResultsToFemap()
        Dim dir As String = Run.Folder("beam.xlsx")
        Dim log As String = Drive(Path.Combine(dir, "beam.xlsx"), "Button2", "ended", "Button4", "written")
        Assert.Contains("システム　CSVtoXML", log)
        Assert.Contains(Started, log)
        Assert.Contains(Ended, log)
        Assert.True(File.Exists(Path.Combine(dir, "beam.csv")))
        Assert.True(File.Exists(Path.Combine(dir, "beam.xml")))
        Assert.Contains("T3=""-0.0013333333333333333""", File.ReadAllText(Path.Combine(dir, "beam", "S000001.xml")))
        ' FEMAPへ解析結果の書き込み: the stand-in's lines stream into the log box.
        Assert.Contains("FEMAP: set 1 vector 1003 ""変位 T3"" at nodes: 1=0 2=-0.00041666666666666664 3=-0.0013333333333333333", log)
    End Sub

    <Fact>
    Public Sub AnalysisInConsoleMode()
        ' The console run waits for Enter at its end; Stop ends it if it still does.
        Dim dir As String = Run.Folder("beam.xlsx")
        Dim log As String = Drive(Path.Combine(dir, "beam.xlsx"), "DOS", "Button2", "result", "Button5", "ended")
        Assert.True(File.Exists(Path.Combine(dir, "beam", "S000001.xml")))
        Assert.Contains(Started, log)
        Assert.Contains(Ended, log)
    End Sub

    <Fact>
    Public Sub StopEndsTheRunningAnalysis()
        Dim dir As String = Run.Folder("beam.xlsx")
        Dim log As String = Drive(Path.Combine(dir, "beam.xlsx"), "Button2", "Button5", "ended")
        Assert.Contains(Ended, log)
        Assert.False(File.Exists(Path.Combine(dir, "beam", "S000001.xml")))
    End Sub

    <Fact>
    Public Sub ModelToFemap()
        Dim dir As String = Run.Folder("beam.xlsx")
        Dim log As String = Drive(Path.Combine(dir, "beam.xlsx"), "Button3")
        Assert.Contains("FEMAP: read Nastran " & Path.Combine(dir, "beam.nas") & ": 3 nodes, 2 elements", log)
        Assert.Contains("　モデル作成に成功しました", log)
        Assert.StartsWith("SOL 101", File.ReadAllText(Path.Combine(dir, "beam.nas")))
    End Sub

    <Fact>
    Public Sub WorkbookThatCannotBeConverted()
        Dim dir As String = Run.Folder()
        File.WriteAllText(Path.Combine(dir, "bad.xlsx"), "not a workbook")
        Assert.Equal("データファイルに誤りがあります!!!", Drive(Path.Combine(dir, "bad.xlsx"), "Button2"))
        Assert.False(File.Exists(Path.Combine(dir, "bad.xml")))
    End Sub

    <Fact>
    Public Sub WorkbookPathIsKeptInTheSettings()
        Dim workbook As String = Path.Combine(Run.Folder(), "kept.xlsx")
        Using f As New Form1()
            f.Show()
            f.Controls("TextBox1").Text = workbook
        End Using
        ' A new Form1 (as at the next start) reads TextBox1 back from the XLSXNAME setting.
        Using f As New Form1()
            Assert.Equal(workbook, f.Controls("TextBox1").Text)
        End Using
    End Sub
End Class
