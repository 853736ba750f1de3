''' <summary>
''' Reads command-line switches and an input XML path, picks an output mode, loads the XML into
''' LANDATOR_MainClass, opens the matching text output files, runs RUN01 and then closes those
''' files. The switches "/x" and "/xt" send results only to an XOUT file inside a folder named after
''' the input, "/d" writes a .out text file, and "/OUTDBEAM" writes that file plus a DBEAM CSV. IOUT
''' and IOUT_DBEAM use -99 to mean "not opened", and each open and close checks it, so RUN01 always
''' runs between them. XOutFileName and the version labels are module-wide state set here before
''' RUN01.
''' </summary>
Module LANDATOR_Main
    Public XOutFileName = ""
    Public SoftVer As String = "線路構造解析ツール"
    Public SoftVerCreep As String = "クリープ解析プログラム"

    Public SUNIT As Integer = 1

    Sub Main(ByVal CmdArgs() As String)
        Dim MainLANDATOR As New LANDATOR_MainClass
        Dim Console_ReadOUT As Integer = 0

        Dim Conv As String = "/d"
        Dim FileName = "XMLFILE_Name.xml"
        ' Arguments are matched exactly, in order; any argument that is not a known switch becomes
        ' the input path, so with several such arguments the last one wins, and with none the
        ' default name stays.
        For Each CmdArg As String In CmdArgs
            If CmdArg = "/constop" Or CmdArg = "p" Then
                Console_ReadOUT = 1

                '製品版ATRS／開発用ATRS切り替え用
            ElseIf CmdArg = "/x" Then
                SoftVer = "線路構造解析ツール_ATRS_(Ver.11.07)"
                SoftVerCreep = "クリープ解析プログラム"
                Conv = "/x"
            ElseIf CmdArg = "/xt" Then
                SoftVer = "構造解析ツールVer.11.01"
                SoftVerCreep = "クリープ解析プログラム_TimeARCS_(Ver.1.1)"
                Conv = "/x"

                'ダブルベースのOut 
            ElseIf CmdArg = "/d" Then
                Conv = "/d"

            ElseIf CmdArg = "/OUTDBEAM" Then
                Conv = "/OUTDBEAM"

            Else
                FileName = CmdArg

            End If
        Next
        ' -99 marks a file number as unopened; only the /OUTDBEAM branch replaces it, so the DBEAM
        ' CSV is written in that mode alone.
        MainLANDATOR.IOUT_DBEAM = -99
        'XOUTファイル
        ' The PLOT files take their names from it in every mode.
        XOutFileName = FileName.Replace(".xml", "\OUT.xml")
        ' In /x mode no .out file is written; the folder that will hold the XOUT file is created
        ' here if it does not exist.
        If Conv = "/x" Then
            '汎用しかないのでXOUTは一本
            MainLANDATOR.IOUT = -99

            Dim DirInfo As System.IO.DirectoryInfo
            If My.Computer.FileSystem.DirectoryExists(FileName.Replace(".xml", "")) = True Then
                DirInfo = My.Computer.FileSystem.GetDirectoryInfo(FileName.Replace(".xml", ""))
            Else
                My.Computer.FileSystem.CreateDirectory(FileName.Replace(".xml", ""))
            End If

            MainLANDATOR.XBASE = XDocument.Load(FileName)
        Else
            If Conv = "/d" Then
                MainLANDATOR.XBASE = XDocument.Load(FileName)
                MainLANDATOR.IOUT = FreeFile()
            ElseIf Conv = "/OUTDBEAM" Then
                MainLANDATOR.XBASE = XDocument.Load(FileName)
                MainLANDATOR.IOUT = FreeFile()
                MainLANDATOR.IOUT_DBEAM = FreeFile()
            End If
        End If
        If MainLANDATOR.IOUT <> -99 Then FileOpen(MainLANDATOR.IOUT, FileName.Replace(".xml", ".out"), OpenMode.Output)
        If MainLANDATOR.IOUT_DBEAM <> -99 Then
            MainLANDATOR.IOUT_DBEAM = FreeFile()
            FileOpen(MainLANDATOR.IOUT_DBEAM, FileName.Replace(".xml", "DBEAM.csv"), OpenMode.Output)
        End If
        MainLANDATOR.RUN01()

        If MainLANDATOR.IOUT <> -99 Then FileClose(MainLANDATOR.IOUT)
        If MainLANDATOR.IOUT_DBEAM <> -99 Then FileClose(MainLANDATOR.IOUT_DBEAM)
        ' "/constop" or "p" keeps the console window open until Enter is pressed.
        If Console_ReadOUT = 1 Then
            Console.WriteLine("終了しました。キーを押してください")
            Console.ReadLine()
        End If

    End Sub

End Module
