''' <summary>
''' Converts the XML file named on the command line into a NASTRAN text file with the same path and
''' a .nas extension. Main loads the XML into an XMLtoNASTRANClass instance, gives it the Shift_JIS
''' writer, and calls XtoN, XtoS and XtoL in that order. Without /ADD, XtoConT runs first and
''' ENDDATA closes the file.
''' </summary>
Module Module1

    Sub Main(ByVal CmdArgs() As String)
        Dim Command As String = ""
        Dim OutputNASTRANFile As String
        Dim InputXMLFile As String


        ' "/ADD" is matched exactly and only as the first argument, and then the XML path is taken
        ' from the second.
        If CmdArgs(0) = "/ADD" Then
            Command = "ADD"
            InputXMLFile = CmdArgs(1)
        Else
            InputXMLFile = CmdArgs(0)
        End If

        Dim F As New XMLtoNASTRANClass
        F.XMLDATA = System.Xml.Linq.XDocument.Load(InputXMLFile)
        Console.WriteLine("VALLAREN Tool XMLtoNASTRAN Ver 2011.01.23")

        '------------------------------------------------------------
        ' 出力ファイル名を設定
        '------------------------------------------------------------
        OutputNASTRANFile = IO.Path.ChangeExtension(InputXMLFile, ".nas")
        ' The writer must be set before any Xto call, since they write through F.Sw. False
        ' overwrites an existing .nas file.
        F.Sw = New IO.StreamWriter(OutputNASTRANFile, False, System.Text.Encoding.GetEncoding("Shift_JIS"))

        If Command = "ADD" Then
            F.XtoN()
            F.XtoS()
            F.XtoL()
        Else
            F.XtoConT()
            F.XtoN()
            F.XtoS()
            F.XtoL()
            ' Output made in ADD mode has neither the XtoConT part nor this closing line.
            F.Sw.WriteLine("ENDDATA")
        End If

        F.Sw.Close()
        Console.WriteLine(OutputNASTRANFile + "を作成しました")
        If Command = "ADD" Then
            Console.WriteLine("キーを押してください")
            Console.ReadKey()

        End If

    End Sub

    Sub MOJITEST()
        Dim i As Double = 123456789.0
        Dim string01 As String = "123456789.0"
        Console.WriteLine("[{0}]", string01.PadLeft(18, " "c))
        Console.WriteLine("[{0}]", string01.PadRight(18, " "c))
        Console.WriteLine("[{0,18}]", i)
        Console.WriteLine("[{0,18:0.0}]", i)
        Console.WriteLine("[{0,18:#.###E000}]", i)
        ' This makes i about -5.06E-12, so the formats below print a negative value with a
        ' negative exponent.
        i = -1.11111 / (i * 1777.3333)
        Console.WriteLine("[{0,18:#.###E000}]", i)
        Console.WriteLine("[{0,18:#.###E00}]", i)
        Console.WriteLine("[{0,18:#.######E00}]", i)
    End Sub
End Module
