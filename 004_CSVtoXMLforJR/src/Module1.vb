' Command-line entry point that picks a conversion by its first argument, sets file names on a
' converter and runs it. CSVtoXMLClass1 instances held in the table use key 11.
Imports System.IO

Module Module1

    Private Instances As New Hashtable
    ''' <summary>
    ''' Reading a missing key gives Nothing, and setting a key adds it or replaces its value.
    ''' </summary>
    Public Property CSVtoXMLClass1(ByVal i As Integer) As CSVtoXMLClass1
        Get
            Return Instances(i)
        End Get
        Set(ByVal value As CSVtoXMLClass1)
            If Not Instances.ContainsKey(i) Then
                Instances.Add(i, value)
            Else
                Instances(i) = value
            End If
        End Set
    End Property
    Sub Main(ByVal CmdArgs() As String)
        Dim fiA As FileInfo

        ' /xml BASE reads BASE.csv and writes BASE.xml.
        If CmdArgs(0) = "/xml" Then
            CSVtoXMLClass1(11) = New CSVtoXMLClass1
            CSVtoXMLClass1(11).CSVFILENAME = CmdArgs(1) & ".csv"
            CSVtoXMLClass1(11).XMLFILENAME = CmdArgs(1) & ".xml"

            CSVtoXMLClass1(11).CALC1()

        ElseIf CmdArgs(0) = "/xlsx_to_csv" Then
            ' The copy's name is the base path with tmpfile0001101.xlsx appended. An old copy is
            ' deleted first, because CopyFile without overwrite fails on an existing target. The
            ' copy is removed again at the end.
            fiA = New FileInfo(CmdArgs(1) & "tmpfile0001101.xlsx")
            If fiA.Exists Then
                My.Computer.FileSystem.DeleteFile(fiA.FullName)
            End If

            My.Computer.FileSystem.CopyFile(CmdArgs(1) & ".xlsx", fiA.FullName)
            Dim XL As XlsxToCSVClass = New XlsxToCSVClass()

            XL.XLSX_FILE_NAME = fiA.FullName
            XL.OUT_FILE_NAME = CmdArgs(1) & ".csv"
            XL.CSVMAKE()

            ' A third argument /to_xml also turns the CSV into XML.
            If CmdArgs.Length > 2 AndAlso CmdArgs(2) = "/to_xml" Then
                Dim C1 As CSVtoXMLClass1 = New CSVtoXMLClass1

                C1.CSVFILENAME = CmdArgs(1) & ".csv"
                C1.XMLFILENAME = CmdArgs(1) & ".xml"
                C1.CALC1()

            End If
            My.Computer.FileSystem.DeleteFile(fiA.FullName)

        ElseIf CmdArgs(0) = "/ncxml" Then
            Dim NC As NCXML_BUNKATU_Class = New NCXML_BUNKATU_Class

            NC.XMLFILENAME = CmdArgs(1) & ".xml"
            NC.RUN1()

        ElseIf CmdArgs(0) = "/add" Then
            'ファイルを分割する時使用します。

            CSVtoXMLClass1(11) = New CSVtoXMLClass1

            ' /add CSV XML removes the first 波形検査 child of the loaded XML, then appends the CSV
            ' rows under its root and saves back to the same path.
            CSVtoXMLClass1(11).CSVFILENAME = CmdArgs(1)

            CSVtoXMLClass1(11).XMLFILENAME = CmdArgs(2)
            CSVtoXMLClass1(11).XFILE = XDocument.Load(CmdArgs(2))
            If CSVtoXMLClass1(11).XFILE.Root.Elements("波形検査").Count > 0 Then
                CSVtoXMLClass1(11).XFILE.Root.Element("波形検査").Remove()

            End If

            CSVtoXMLClass1(11).CALC1()

        Else
            CSVtoXMLClass1(11) = New CSVtoXMLClass1

            ' Otherwise the first argument is the CSV path and the second is the XML path, both
            ' used as given.
            CSVtoXMLClass1(11).CSVFILENAME = CmdArgs(0)
            CSVtoXMLClass1(11).XMLFILENAME = CmdArgs(1)


            CSVtoXMLClass1(11).CALC1()


        End If
    End Sub
    Public Function GetAppPath() As String
        Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
    End Function

End Module
