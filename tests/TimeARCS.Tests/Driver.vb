''' <summary>
''' Shows Form1 with TextBox1 holding the workbook (args(0)), then takes each further argument in
''' turn: a control's name clicks it, DOS ticks DOS窓実行, ended and written wait for the log box's
''' exit line and FEMAP's last line, result waits for the analysis's result file. The log box's
''' text is written last, to args(0) & ".log".
''' </summary>
Public Module Driver
    Private Const Ended As String = " の解析プロセスが終了しました。"

    Public Sub Main(args() As String)
        Dim f As New Form1()
        f.Show()
        f.Controls("TextBox1").Text = args(0)
        Dim log As Control = f.Controls("TextBox2")
        For Each a As String In args.Skip(1)
            Select Case a
                Case "DOS"
                    CType(f.Controls("CheckBox1"), CheckBox).Checked = True
                Case "ended"
                    WaitUntil(Function() log.Text.Contains(Ended))
                Case "written"
                    WaitUntil(Function() log.Text.Contains("FEMAPへの結果書き込みが終了しました。"))
                Case "result"
                    WaitUntil(Function() File.Exists(Path.Combine(args(0).Replace(".xlsx", ""), "S000001.xml")))
                Case Else
                    CType(f.Controls(a), Button).PerformClick()
            End Select
        Next
        File.WriteAllText(args(0) & ".log", log.Text)
    End Sub

    ''' <summary>Lets the form handle its events until done, or a minute passes.</summary>
    Private Sub WaitUntil(done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(60)
        While Not done() AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Module
