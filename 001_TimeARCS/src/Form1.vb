' Runs helper executables from the application folder against a spreadsheet the user picks, and
' shows their output in TextBox2. Every action first converts the chosen .xlsx through
' XLSXtoCSVtoXML, which runs synchronously and returns False on a nonzero exit code. Only then do
' the buttons start the analysis run or the XML conversion. The analysis process is kept in
' myProcess2 so that Button5 can stop it. Lines from background runs reach TextBox2 through
' Received, and the end of an analysis run is reported by Process_Exited.
Imports System.IO.Stream

Public Class Form1
    ''' <summary>
    ''' Holds the latest analysis run for Button5. Until the first run, its StartInfo.FileName is
    ''' empty, and Button5 tests for exactly that.
    ''' </summary>
    Public myProcess2 As New Process
    Public Delegate Sub AppendTextInvoker(ByVal S As String)
    Private iFF As Integer = 0

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim ofd As New OpenFileDialog()
        ofd.Filter = "xlsx files (*.xlsx)|*.xlsx|All files (*.*)|*.*"
        'オブジェクト・グループのどれを初期表示するかを指定する
        'インデックスは1から始まる
        ofd.FilterIndex = 1
        ofd.RestoreDirectory = True

        If ofd.ShowDialog() = DialogResult.OK Then
            'OKボタンがクリックされたとき、選択されたファイル名を表示する
            TextBox1.Text = ofd.FileName
        End If

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

        ' The analysis reads the .xml written beside the spreadsheet, so a failed conversion must
        ' stop here. For example, C:\d\model.xlsx becomes C:\d\model.xml.
        If Not XLSXtoCSVtoXML() Then Exit Sub

        ' When checked, the analysis gets the extra argument p and its own console window, with
        ' output not redirected and start errors shown in a dialog owned by this form. When
        ' unchecked, the window is hidden and each output line is streamed into TextBox2.
        If CheckBox1.Checked = True Then

            ' Each click replaces the reference, so Button5 only ever acts on the most recent run.
            myProcess2 = New Process
            Dim commandline = Application.StartupPath + "\BRILATO.exe"
            Dim datafilename As String = IO.Path.ChangeExtension(TextBox1.Text, ".xml")
            Dim myProcessStartInfo2 As New ProcessStartInfo(commandline, " /xt """ & datafilename & """ p")
            myProcessStartInfo2.UseShellExecute = False
            myProcessStartInfo2.CreateNoWindow = False
            myProcessStartInfo2.RedirectStandardOutput = False
            myProcessStartInfo2.ErrorDialog = True
            myProcessStartInfo2.ErrorDialogParentHandle = Me.Handle
            myProcess2.StartInfo = myProcessStartInfo2
            myProcess2.Start()
            TextBox2.AppendText("プロセスID：" & myProcess2.Id.ToString & " で解析プログラムを実行開始しました。" & vbNewLine)
            'イベントを発生させるようにする
            myProcess2.EnableRaisingEvents = True
            'SynchronizingObjectを指定する
            myProcess2.SynchronizingObject = Me
            'Exitedイベントハンドラを追加
            AddHandler myProcess2.Exited, AddressOf Process_Exited
        Else

            myProcess2 = New Process
            Dim commandline = Application.StartupPath + "\BRILATO.exe"
            Dim datafilename As String = IO.Path.ChangeExtension(TextBox1.Text, ".xml")
            Dim myProcessStartInfo2 As New ProcessStartInfo(commandline, " /xt """ & datafilename & """")
            myProcessStartInfo2.UseShellExecute = False
            myProcessStartInfo2.CreateNoWindow = True
            myProcessStartInfo2.RedirectStandardOutput = True
            myProcess2.StartInfo = myProcessStartInfo2
            myProcess2.Start()
            TextBox2.AppendText("プロセスID：" & myProcess2.Id.ToString & " で解析プログラムを実行開始しました。" & vbNewLine)
            ' The handler is attached before BeginOutputReadLine, because asynchronous reading
            ' only begins with that call, so no line is lost.
            AddHandler myProcess2.OutputDataReceived, AddressOf Received
            myProcess2.BeginOutputReadLine()
            'イベントを発生させるようにする
            myProcess2.EnableRaisingEvents = True
            'SynchronizingObjectを指定する
            myProcess2.SynchronizingObject = Me
            'Exitedイベントハンドラを追加
            AddHandler myProcess2.Exited, AddressOf Process_Exited
        End If

    End Sub

    Public Function XLSXtoCSVtoXML() As Boolean
        Dim converted As Boolean = True
        ' Combined, not joined with "\": Mono finds the converter's libraries beside it only then.
        Dim commandline As String = IO.Path.Combine(Application.StartupPath, "CSVtoXMLforJR.exe")    'DOS窓でコマンドを入力してくれるアプリの絶対パスを指定

        Dim myProcess As Process = New Process  'プロセスオブジェクトを作成
        ' Passing Nothing removes the extension, so C:\d\model.xlsx becomes C:\d\model.
        Dim datafilename As String = IO.Path.ChangeExtension(TextBox1.Text, Nothing)

        Dim myProcessStartInfo As New ProcessStartInfo(commandline, " /xlsx_to_csv """ & datafilename & """ /to_xml ")
        myProcessStartInfo.UseShellExecute = False
        myProcessStartInfo.CreateNoWindow = True
        myProcessStartInfo.RedirectStandardOutput = True
        myProcess.StartInfo = myProcessStartInfo
        myProcess.Start()

        ''StandardOutputはReadToEnd()時必須
        TextBox2.Text = myProcess.StandardOutput.ReadToEnd()

        ' ReadToEnd must come before this wait, or the converter could block on a full output pipe
        ' while this thread waits forever. Both calls block the form until the converter ends.
        myProcess.WaitForExit()
        If myProcess.ExitCode <> 0 Then
            ' On failure, this message overwrites the converter's output rather than adding to it.
            TextBox2.Text = "データファイルに誤りがあります!!!"
            converted = False
        End If

        myProcess.Close()
        Return converted
    End Function


    ''' <summary>
    ''' Appends each line that a started program writes to TextBox2, on the form's thread.
    ''' </summary>
    Private Sub Received(ByVal sender As Object, ByVal e As DataReceivedEventArgs)
        ' A null Data marks the end of the stream, and skipping it keeps a trailing blank line out
        ' of TextBox2.
        If e.Data Is Nothing Then Exit Sub
        ' Invoke runs the append on the form's thread and blocks the reader thread until it is
        ' done.
        Me.Invoke(New AppendTextInvoker(AddressOf TextBox2.AppendText), e.Data & vbNewLine)
    End Sub

    '終了した時に実行されるメソッド
    Private Sub Process_Exited(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Because SynchronizingObject was set to the form, Exited arrives on the form's thread,
        ' and TextBox2 can be updated directly.
        Dim p As Process = CType(sender, Process)
        '終了コードとか、色々とれる
        TextBox2.AppendText("プロセスID：" & p.Id.ToString & " の解析プロセスが終了しました。" & vbNewLine)
    End Sub


    ''' <summary>
    ''' Runs the output converter on the extensionless path without converting first and without
    ''' waiting. It is not stored in myProcess2, so Button5 cannot stop it.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        Dim myProcess As New Process
        Dim commandline As String = Application.StartupPath + "\XMLOUTtoFEMAP.exe"
        Dim datafilename As String = IO.Path.ChangeExtension(TextBox1.Text, Nothing)
        'ProcessStartInfoオブジェクトを作成する
        '第１引数：実行するファイルのパス
        '第２引数：コマンドライン引数（ファイル名）
        Dim myProcessStartInfo2 As New ProcessStartInfo(commandline, " /xml """ & datafilename & """ /No_MSG")
        myProcessStartInfo2.UseShellExecute = False
        myProcessStartInfo2.CreateNoWindow = True
        myProcessStartInfo2.RedirectStandardOutput = True
        myProcess.StartInfo = myProcessStartInfo2
        myProcess.Start()
        AddHandler myProcess.OutputDataReceived, AddressOf Received
        myProcess.BeginOutputReadLine()
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        ' An empty FileName means no analysis has been started yet.
        If myProcess2.StartInfo.FileName = "" Then Exit Sub

        ' A run that has already ended has nothing to stop.
        If myProcess2.HasExited = True Then Exit Sub
        ' Only the hidden-window mode started asynchronous reading, so only that mode has reading
        ' to cancel.
        If myProcess2.StartInfo.RedirectStandardOutput Then
            myProcess2.CancelOutputRead()
        End If
        myProcess2.Kill()
        ' Waiting ensures the process is gone before the handler returns. Process_Exited still
        ' reports the end.
        myProcess2.WaitForExit()


    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click

        If Not XLSXtoCSVtoXML() Then Exit Sub

        Dim commandline As String = Application.StartupPath + "\XMLOUTtoFEMAP.exe"
        ' This path keeps a .xml extension, unlike the extensionless path used by Button4.
        Dim datafilename As String = IO.Path.ChangeExtension(TextBox1.Text, ".xml")

        Dim myProcess As Process = New Process  'プロセスオブジェクトを作成

        Dim myProcessStartInfo As New ProcessStartInfo(commandline, " /XMLtoNAS """ & datafilename & """")
        myProcessStartInfo.UseShellExecute = False
        myProcessStartInfo.CreateNoWindow = True
        myProcessStartInfo.RedirectStandardOutput = True
        myProcess.StartInfo = myProcessStartInfo
        myProcess.Start()

        ''StandardOutputはReadToEnd()時必須
        TextBox2.Text = myProcess.StandardOutput.ReadToEnd()

        myProcess.WaitForExit()
        ' On a nonzero exit code, the output is replaced by the failure text and the success lines
        ' below are skipped.
        If myProcess.ExitCode <> 0 Then
            TextBox2.Text = "Nastranデータに変換できませんでした!!!"
            myProcess.Close()
            Exit Sub
        End If

        ' The success lines are appended after the converter's own output.
        TextBox2.AppendText("　モデル作成に成功しました" & vbNewLine)
        TextBox2.AppendText("　FEMAPを表示させ、Ctrl+G で再作画してください" & vbNewLine)
        TextBox2.AppendText("　新規モデルが表示されます" & vbNewLine)

        myProcess.Close()


    End Sub
End Class
