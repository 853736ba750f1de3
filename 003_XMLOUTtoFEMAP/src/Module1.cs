/*
 * Main reads command-line switches, attaches to the running FEMAP session and asks for a source
 * file or folder by dialog when none was given. It then takes one of three paths. In the first, it
 * reads the neutral files listed in FOUT.xml and adds element results taken from CSV files. In the
 * second, it runs an external converter, imports the resulting .nas file and builds one group per
 * analysis stage. In the third, it writes result XML files, or a print file opened by /out,
 * through WriteOutputSet. Every method works through the static FE handle, which Main sets before
 * any of them run.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Linq;
using System.Xml.Linq;
namespace XMLOUTtoFEMAP
{
    static class Module1
    {

        private static string DNAME;
        /// <summary>
        /// FEMAP model reached through COM; set in Main before any writer runs and released at the
        /// end.
        /// </summary>
        private static femap.model FE;

        [STAThread()]
        public static void Main(string[] CmdArgs)
        {
            string DirName;
            int FolderSource;
            string Option1 = "";

            int FileNo, Mode;
            string URL = "";

            XName OutFile = "OUTFILE";
            XName FileNO = "FNO";
            XName Time = "Time";
            XName EOUT = "EOUT";
            XName CRP = "クリープ解析";
            XName ST = "解析ステージ";
            XName EL = "部材番号";
            XName ST_NO = "ST_NO";
            XName XMLName = "XML";

            // Mode carries state from one argument to the next: 1 and 2 mean the next argument is
            // the path for /out or /xml, 8 and 18 choose the run, and -1 means none; e.g. "/out
            // a.out /RUN8" opens a.out as FileNo and ends with Mode 8.
            Mode = -1;
            FileNo = -1;
            foreach (string arg in CmdArgs)
            {
                if (arg.Trim() == "/out")
                {
                    // A free file number is reserved here and opened once the following argument
                    // supplies the path; FileNo stays -1 if "/out" is never given.
                    FileNo = FileSystem.FreeFile();
                    Mode = 1;
                }
                else if (arg.Trim() == "/xml")
                {
                    Mode = 2;
                }
                else if (arg.Trim() == "/No_MSG")
                {
                    Option1 = "No_MSG";
                }
                else if (Mode == 1)
                {
                    DNAME = arg;
                    URL = DNAME;
                    FileSystem.FileOpen(FileNo, DNAME, OpenMode.Input, OpenAccess.Default, OpenShare.Default, -1);
                    Mode = -1;
                }
                else if (Mode == 2)
                {
                    URL = arg;
                    Mode = -1;
                }
                else if (arg.Trim() == "/RUN8")
                {
                    Mode = 8;
                }
                else if (arg.Trim() == "/XMLtoNAS")
                {
                    Mode = 18;
                }
                else
                {
                    // Any other argument is the source path; a later one replaces an earlier one.
                    URL = arg;
                }
            }
            // Binds to the FEMAP instance already running; all later FE calls act on its open
            // model.
            FE = (femap.model)Interaction.GetObject(null, "femap.model");
            FolderSource = 0;
            if (URL == "")
            {
                if (Mode == 18)
                {
                    var f = new System.Windows.Forms.OpenFileDialog();
                    f.FileName = "default.xml";
                    f.Filter = "XMLファイル(*.xml)|*.xml|すべてのファイル(*.*)|*.*";
                    f.FilterIndex = 1;
                    f.Title = "NastranデータとなるXMLファイルを選択してください";
                    f.RestoreDirectory = true;
                    f.CheckFileExists = true;
                    f.CheckPathExists = true;
                    if (f.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        URL = f.FileName;
                        // Main waits for the converter to exit, because the Mode 18 branch then
                        // reads the .nas file of the same name.
                        var r = System.Diagnostics.Process.Start(My.MyProject.Application.Info.DirectoryPath + @"\XMLtoNASTRAN.exe", "\"" + f.FileName + "\"");
                        r.WaitForExit();
                        r.Close();
                    }
                    else
                    {
                        ProjectData.EndApp();
                    }
                }
                else
                {
                    var d = new System.Windows.Forms.FolderBrowserDialog();
                    d.Description = "結果の入ったフォルダを指定してください。";
                    d.RootFolder = Environment.SpecialFolder.MyComputer;
                    // Starts browsing at the model path in lower case, minus ".mod", e.g.
                    // C:\Work\Beam.MOD gives c:\work\beam.
                    d.SelectedPath = FE.ModelName.ToLower().Replace(".mod", "");
                    d.ShowNewFolderButton = false;
                    if (d.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                    {
                        URL = d.SelectedPath;
                        // FolderSource 2 marks that the folder came from the dialog, so the run-8
                        // branch reads results from it instead of deriving the folder from the model
                        // name.
                        FolderSource = 2;
                    }
                    else
                    {
                        ProjectData.EndApp();
                    }
                }
            }
            else
            {
                if (Mode == 18)
                {
                    // A workbook path is swapped for the XML of the same name before conversion.
                    URL = URL.Replace(".xlsx", ".xml");
                    var r = System.Diagnostics.Process.Start(My.MyProject.Application.Info.DirectoryPath + @"\XMLtoNASTRAN.exe", "\"" + URL + "\"");
                    r.WaitForExit();
                    r.Close();
                }
            }
            if (Mode != 18)
            {
                // Unless /No_MSG is given, the user confirms the target model, and feDeleteAll
                // runs before anything is written.
                if (Option1 == "")
                {
                    if (Interaction.MsgBox(FE.ModelName + "に書き込みます", MsgBoxStyle.YesNo) == MsgBoxResult.No)
                    {
                        FE = null;
                        ProjectData.EndApp();
                    }
                    FE.feWindowMaximize(0);
                    FE.feDeleteAll(false, false, true, false);

                }
            }
            if (Mode == 8)
            {
                // The folder defaults to the model path with ".mod" or ".MOD" removed.
                DirName = FE.ModelName.Replace(".mod", "");
                if (FolderSource == 2)
                {
                    DirName = URL;
                }
                else
                {
                    DirName = DirName.Replace(".MOD", "");
                }

                // FOUT.xml lists one OUTFILE per step, giving its neutral file (FNO), a Time
                // attribute and, optionally, an EOUT CSV.
                var fo = XElement.Load(DirName + @"\FOUT.xml");
                int tcol = 0;
                foreach (var n in fo.Elements(OutFile))
                {
                    string NeuName = DirName + @"\" + (string)n.Element(FileNO);
                    FE.feFileReadNeutral2(0, NeuName, false, false, true, false, false, true, 0);



                    // The output set active after the neutral read is retitled and given the
                    // step's time as its value.
                    var OutS = FE.feOutputSet;
                    OutS.Get(OutS.Active);

                    OutS.title = "Time : " + n.Attribute(Time).Value;

                    OutS.Value = Conversions.ToDouble(n.Attribute(Time).Value);
                    OutS.Put(OutS.ID);

                    if (n.Elements(EOUT).Any())
                    {
                        int i0 = OutS.ID;
                        var OutD = FE.feOutput;
                        CSVDATAClass CSV1 = new CSVDATAClass();
                        CSV1.CSVNAME = DirName + @"\" + (string)n.Element(EOUT);
                        CSV1.CSVREAD();

                        // Row 1 is the header and rows 2..MaxCARD are data stored at index j - 2;
                        // column 1 holds element IDs, and filling it sets tcol to the data-row
                        // count, which limits how many entries FEMAP reads.
                        string[] HeadName = CSV1.CScard(1);// 変数ヘッダー部
                        tcol = 0;
                        int[] IDN = new int[CSV1.MaxCARD + 1];
                        double[] EDT = new double[CSV1.MaxCARD + 1];
                        int[] IPD = new int[CSV1.MaxCARD + 1];

                        for (int m = 0; m <= HeadName.Count() - 1; m++)
                        {
                            if (m == 0)
                            {
                                for (int j = 2; j <= CSV1.MaxCARD; j++)
                                {
                                    IDN[j - 2] = Conversions.ToInteger(CSV1.CSDAT(j, m + 1));
                                    tcol += 1;
                                }
                            }
                            else if (HeadName[m].Trim() == "IP")
                            {
                                for (int j = 2; j <= CSV1.MaxCARD; j++)
                                {
                                    IPD[j - 2] = Conversions.ToInteger(CSV1.CSDAT(j, m + 1));
                                }
                            }
                            else if (HeadName[m].Trim() == "EMAX" | HeadName[m].Trim() == "EMIN")
                            {

                                // EMAX keeps values on rows whose IP is 1 and EMIN on rows whose
                                // IP is 0; other rows get 0.0.
                                int i1 = 0;
                                if (HeadName[m].Trim() == "EMAX")
                                    i1 = 1;
                                for (int j = 2; j <= CSV1.MaxCARD; j++)
                                {
                                    if (IPD[j - 2] == i1)
                                    {
                                        EDT[j - 2] = Conversions.ToDouble(CSV1.CSDAT(j, m + 1));
                                    }
                                    else
                                    {
                                        EDT[j - 2] = 0.0;
                                    }
                                }
                                // The vector ID is 890000 plus the column index, e.g. the fourth
                                // column (m = 3) gives 890003, so each column gets its own vector.
                                OutD.InitScalarAtElem(i0, 890000 + m, HeadName[m], femap.zOutputType.FOT_ANY, true);

                                OutD.PutScalarAtElem(tcol, IDN, EDT);
                                OutD.Put(-1);
                            }
                            else if (HeadName[m].Trim() == "C1" | HeadName[m].Trim() == "C2")
                            {

                                for (int j = 2; j <= CSV1.MaxCARD; j++)
                                {
                                    if (IPD[j - 2] == 1)
                                    {
                                        EDT[j - 2] = Conversions.ToDouble(CSV1.CSDAT(j, m + 1));
                                        // Folds angles into [-90, 90] by a half turn: 120 becomes
                                        // -60 and -135 becomes 45; only rows with IP 1 keep a
                                        // value.
                                        if (EDT[j - 2] > 90.0)
                                        {
                                            EDT[j - 2] = EDT[j - 2] - 180.0;
                                        }
                                        else if (EDT[j - 2] < -90.0)
                                        {
                                            EDT[j - 2] = EDT[j - 2] + 180.0;
                                        }
                                    }
                                    else
                                    {
                                        EDT[j - 2] = 0.0;
                                    }
                                }
                                OutD.InitScalarAtElem(i0, 890000 + m, HeadName[m], femap.zOutputType.FOT_ANY, true);

                                OutD.PutScalarAtElem(tcol, IDN, EDT);
                                OutD.Put(-1);
                            }
                            else
                            {
                                for (int j = 2; j <= CSV1.MaxCARD; j++)
                                {
                                    EDT[j - 2] = Conversions.ToDouble(CSV1.CSDAT(j, m + 1));
                                }
                                OutD.InitScalarAtElem(i0, 890000 + m, HeadName[m], femap.zOutputType.FOT_ANY, true);

                                OutD.PutScalarAtElem(tcol, IDN, EDT);
                                OutD.Put(-1);
                            }

                        }

                    }
                }
            }

            else if (Mode == 18)
            {
                string NasFile = System.IO.Path.ChangeExtension(URL, ".nas");

                // Imports the converter's .nas output, then reads the stage data from the same
                // XML.
                FE.feFileReadNastran(1, NasFile);
                XElement XD = XElement.Load(URL);
                // Groups are built only for an XML with a creep-analysis element: each analysis
                // stage adds its member numbers as property ranges, and the group is stored under
                // that stage's ST_NO.
                if (XD.Descendants(CRP).Any())
                {
                    femap.Group grp = FE.feGroup;
                    foreach (var stage in XD.Descendants(ST))
                    {
                        foreach (var member in stage.Elements(EL))
                        {
                            int propID = Conversions.ToInteger(member.Value);
                            grp.RangeAdd(femap.zGroupDefinitionType.FGD_ELEM_BYPROP, propID, propID, 1, 1);
                        }
                        grp.title = "Step" + (string)stage.Attribute(ST_NO);
                        grp.Put(Conversions.ToInteger((string)stage.Attribute(ST_NO)));
                    }
                }
                // The process ends here, so the closing FE release is never reached on this path.
                ProjectData.EndApp();
            }
            else
            {
                // A print file opened with /out takes precedence over a folder path.
                if (FileNo != -1)
                {
                    RTRItoFEMAP(FileNo);

                }
                else if (URL != "")
                {
                    // With FOUT.xml, only the listed files are written, each with its time;
                    // without it, every file in the folder is loaded as result XML with an empty
                    // time.
                    if (System.IO.File.Exists(System.IO.Path.Combine(URL, "FOUT.xml")))
                    {
                        XElement FO = XElement.Load(URL + @"\FOUT.xml");
                        foreach (var n in FO.Elements(OutFile))
                        {
                            Console.WriteLine((string)n.Element(XMLName) + "を書き込んでいます");
                            // The listed file lies in the result folder, beside FOUT.xml.
                            XMLOUTtoFEMAP(System.IO.Path.Combine(URL, System.IO.Path.GetFileName((string)n.Element(XMLName))), (string)n.Attribute(Time));
                        }
                        Console.WriteLine(" FEMAPへの結果書き込みが終了しました。");
                    }
                    else
                    {
                        foreach (string fp in My.MyProject.Computer.FileSystem.GetFiles(URL))
                        {
                            XMLOUTtoFEMAP(fp, "");
                        }
                        Console.WriteLine(" FEMAPへの結果書き込みが終了しました。");
                    }
                }
            }

            // Drops the COM reference to the FEMAP model.
            FE = null;
        }

        /// <summary>
        /// Writes one of BRILATO's result XML files into a new output set titled "Time : " + time.
        /// </summary>
        private static void XMLOUTtoFEMAP(string xmlPath, string time)
        {
            WriteOutputSet(XElement.Load(xmlPath), time);
        }

        /// <summary>
        /// Writes the print file open as fileNo (BRILATO's .out): one output set for each " Time:"
        /// block, its 変位, 速度, 加速度, 反力 and 梁断面力 rows turned into the result XML's shape.
        /// </summary>
        private static void RTRItoFEMAP(int fileNo)
        {
            XElement X = null;
            string time = "", kind = "";
            string[] names = null;
            while (!FileSystem.EOF(fileNo))
            {
                string line = FileSystem.LineInput(fileNo);
                // Trimmed cells are used for matching; the raw line is kept for the Time prefix
                // test, which includes its leading space.
                string[] cells = line.Split(',').Select(c => c.Trim()).ToArray();
                // A Time line writes the previous block as its own output set and starts a new
                // one; the text after the six-character prefix is the time, e.g. " Time: 0.25"
                // gives "0.25".
                if (line.StartsWith(" Time:"))
                {
                    if (X != null) WriteOutputSet(X, time);
                    X = new XElement("線形解析");
                    time = line.Substring(6).Trim();
                    kind = "";
                }
                else if (cells.Length == 2 && (cells[0] == "変位" || cells[0] == "速度" || cells[0] == "加速度" || cells[0] == "反力" || cells[0] == "梁断面力"))
                {
                    kind = cells[0];
                    // The column header that follows names the components (T1' and T1'' as T1).
                    names = FileSystem.LineInput(fileNo).Split(',').Select(c => c.Trim().Replace("'", "")).ToArray();
                }
                else if (kind != "" && cells.Length > 1)
                {
                    var row = new XElement(kind, new XAttribute("NO", cells[0]));
                    for (int m = 1; m < cells.Length && m < names.Length; m++)
                        row.SetAttributeValue(names[m], cells[m]);
                    X.Add(row);
                }
            }
            // The last block has no following Time line, so it is written here after end of file.
            if (X != null) WriteOutputSet(X, time);
            FileSystem.FileClose(fileNo);
        }

        /// <summary>
        /// One output vector per result component. Vector IDs: 1000 × (1 変位, 2 速度, 3 加速度,
        /// 4 反力 at nodes; 5 梁断面力, 6 シェル断面力 at elements) plus the component's place among
        /// the row's attributes after NO (BRILATO writes them in a fixed order: 変位 T1 is 1001, 反力
        /// F3 is 4003, 梁断面力 Mzj is 5012); an OUTELM vector takes its OUTNO and TITLE.
        /// </summary>
        private static void WriteOutputSet(XElement X, string time)
        {
            string[] kinds = { "変位", "速度", "加速度", "反力", "梁断面力", "シェル断面力" };
            var OutS = FE.feOutputSet;
            OutS.title = "Time : " + time;
            // With an empty time, the title ends in "Time : " and Value is not set here.
            if (time != "") OutS.Value = Conversions.ToDouble(time);
            // Stored under the next free ID, so each call adds a set instead of replacing one.
            OutS.Put(OutS.NextEmptyID());
            int i0 = OutS.ID;
            var OutD = FE.feOutput;
            for (int c = 0; c < kinds.Length; c++)
            {
                var rows = X.Elements(kinds[c]).ToList();
                if (rows.Count == 0) continue;
                int[] IDN = rows.Select(r => Conversions.ToInteger(r.Attribute("NO").Value)).ToArray();
                // Components follow the first row's attribute order; a later row that lacks one
                // reads as 0.
                var comps = rows[0].Attributes().Where(a => a.Name != "NO").Select(a => a.Name).ToList();
                for (int m = 0; m < comps.Count; m++)
                {
                    double[] EDT = rows.Select(r => Conversions.ToDouble((string)r.Attribute(comps[m]) ?? "0")).ToArray();
                    string title = kinds[c] + " " + comps[m];
                    // Kinds 0 to 3 are node results, and kinds 4 and 5 are element results.
                    if (c < 4)
                    {
                        OutD.InitScalarAtNode(i0, (c + 1) * 1000 + m + 1, title, femap.zOutputType.FOT_ANY, true);
                        OutD.PutScalarAtNode(IDN.Length, IDN, EDT);
                    }
                    else
                    {
                        OutD.InitScalarAtElem(i0, (c + 1) * 1000 + m + 1, title, femap.zOutputType.FOT_ANY, true);
                        OutD.PutScalarAtElem(IDN.Length, IDN, EDT);
                    }
                    OutD.Put(-1);
                }
            }
            // Each OUTELM carries its own vector ID and title; its V1 children give element
            // numbers and their values.
            foreach (var oe in X.Elements("OUTELM"))
            {
                var v1 = oe.Elements("V1").ToList();
                OutD.InitScalarAtElem(i0, Conversions.ToInteger(oe.Attribute("OUTNO").Value), (string)oe.Attribute("TITLE"), femap.zOutputType.FOT_ANY, true);
                OutD.PutScalarAtElem(v1.Count, v1.Select(v => Conversions.ToInteger(v.Attribute("ElmNO").Value)).ToArray(), v1.Select(v => Conversions.ToDouble(v.Value)).ToArray());
                OutD.Put(-1);
            }
        }

    }
}
