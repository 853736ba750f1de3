using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace XMLOUTtoFEMAP.Tests
{
    /// <summary>
    /// XMLOUTtoFEMAP.exe run as its users run it, against the FEMAP stand-in: each test reads the
    /// lines that tell what reached FEMAP.
    /// </summary>
    public class XMLOUTtoFEMAPTests
    {
        /// <summary>
        /// Both the executables and the data samples are looked up under this folder.
        /// </summary>
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;

        static string Folder(params string[] samples)
        {
            // The GUID in the name keeps tests from sharing a folder.
            string dir = Path.Combine(Path.GetTempPath(), "fetest_" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            // With no samples the folder stays empty, as the neutral-file and empty-folder tests
            // need.
            foreach (string s in samples) File.Copy(Path.Combine(Bin, "data", s), Path.Combine(dir, s));
            return dir;
        }

        /// <summary>Runs a program of the project in dir with FEMAP's model dir/model.mod; fails on a non-zero exit.</summary>
        static string[] Run(string exe, string args, string dir)
        {
            // Only the exe path is quoted here, so callers quote any path inside args themselves.
            var si = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, exe) + "\" " + args)
            {
                WorkingDirectory = dir, UseShellExecute = false, RedirectStandardOutput = true,
                RedirectStandardError = true, StandardOutputEncoding = System.Text.Encoding.UTF8
            };
            // Mono's IOMAP setting lets the program use backslash separators and paths that differ
            // in case.
            si.EnvironmentVariables["MONO_IOMAP"] = "all";
            si.EnvironmentVariables["FEMAP_MODEL"] = Path.Combine(dir, "model.mod");
            using (var p = Process.Start(si))
            {
                // Standard error is drained in the background while standard output is read to the
                // end, so neither pipe can fill and block the child before WaitForExit.
                var err = p.StandardError.ReadToEndAsync();
                string out1 = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                Assert.True(p.ExitCode == 0, out1 + err.Result);
                // Splitting on LF and trimming CR gives the same lines for LF and CRLF line
                // endings.
                return out1.Split('\n').Select(l => l.TrimEnd('\r')).ToArray();
            }
        }

        [Fact]
        public void ModelToNastranAndStageGroups()
        {
            string dir = Folder("creep.xml");
            string xml = Path.Combine(dir, "creep.xml");
            // Replace adds a 部材番号 of 1 after every 材料番号 1 in the copied sample before it is
            // converted.
            File.WriteAllText(xml, File.ReadAllText(xml).Replace("<材料番号>1</材料番号>", "<材料番号>1</材料番号><部材番号>1</部材番号>"));
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/XMLtoNAS creep.xml", dir);
            Assert.True(File.Exists(Path.Combine(dir, "creep.nas")));
            Assert.Contains("FEMAP: read Nastran creep.nas: 3 nodes, 2 elements", out1);
            Assert.Contains("FEMAP: group 1 \"Step1\" properties 1", out1);
            Assert.Equal(3, out1.Count(l => l.StartsWith("FEMAP: group")));
        }

        [Fact]
        public void LinearResultsEveryFileWithoutTime()
        {
            string dir = Folder("beam.xml");
            // The analysis runs first, in the same folder, so that results named beam exist to be
            // read.
            Run("BRILATO.exe", "/xt beam.xml", dir);
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/xml beam /No_MSG", dir);
            // Without times, the set title ends after "Time : " and its value is 0.
            Assert.Contains("FEMAP: output set 1 \"Time : \" value 0", out1);
            Assert.Contains("FEMAP: set 1 vector 1003 \"変位 T3\" at nodes: 1=0 2=-0.00041666666666666664 3=-0.0013333333333333333", out1);
            Assert.Contains("FEMAP: set 1 vector 4005 \"反力 M2\" at nodes: 1=-20 2=0 3=0", out1);
            Assert.Contains("FEMAP: set 1 vector 5006 \"梁断面力 Mzi\" at elements: 2=10 1=20", out1);
            Assert.Contains(" FEMAPへの結果書き込みが終了しました。", out1);
        }

        [Fact]
        public void CreepResultsListedWithTheirTimes()
        {
            string dir = Folder("creep.xml");
            Run("BRILATO.exe", "/xt creep.xml", dir);
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/xml creep /No_MSG", dir);
            var sets = out1.Where(l => l.StartsWith("FEMAP: output set")).ToArray();
            // The indexed Select gives set 1 "Time : 7" with value 7, through set 6 at 90.
            // Comparing whole sequences also checks the order and that no other set was written.
            Assert.Equal(new[] { 7, 14, 21, 28, 59, 90 }.Select((t, n) => "FEMAP: output set " + (n + 1) + " \"Time : " + t + "\" value " + t), sets);
            // The creep Young's modulus of each bar comes as its OUTELM vector.
            Assert.Single(out1, l => l.StartsWith("FEMAP: set 6 vector 70001 \"Beam EC\" at elements: 2="));
            Assert.Contains("creep\\S01_000003.50.xmlを書き込んでいます", out1);
            // The listed files are found in the result folder when run from another one.
            string[] out2 = Run("XMLOUTtoFEMAP.exe", "/xml \"" + Path.Combine(dir, "creep") + "\" /No_MSG", Folder());
            Assert.Equal(sets, out2.Where(l => l.StartsWith("FEMAP: output set")));
        }

        [Fact]
        public void PrintFileResults()
        {
            string dir = Folder("beam.xml");
            Run("BRILATO.exe", "beam.xml", dir);
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/out beam.out /No_MSG", dir);
            Assert.Contains("FEMAP: output set 1 \"Time : 1\" value 1", out1);
            // These values keep the print file's digits: -0.00041667 parsed and printed with R
            // comes back unchanged.
            Assert.Contains("FEMAP: set 1 vector 1003 \"変位 T3\" at nodes: 1=0 2=-0.00041667 3=-0.0013333", out1);
            Assert.Contains("FEMAP: set 1 vector 4003 \"反力 F3\" at nodes: 1=10 2=0 3=-10", out1);
            Assert.Contains("FEMAP: set 1 vector 5012 \"梁断面力 Mzj\" at elements: 2=0 1=-10", out1);
        }

        [Fact]
        public void NonlinearPrintFileOneSetPerTime()
        {
            string dir = Folder("dynamic_step.xml");
            Run("BRILATO.exe", "dynamic_step.xml", dir);
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/out dynamic_step.out /No_MSG", dir);
            // Every tenth of the 100 steps is printed; the third, at 0.3 s, is near the peak.
            Assert.Equal(10, out1.Count(l => l.StartsWith("FEMAP: output set")));
            // Velocity and acceleration of a dynamic run come as vectors of their own.
            Assert.Single(out1, l => l.StartsWith("FEMAP: set 3 vector 1001 \"変位 T1\" at nodes: 1=0 2=0.0198"));
            Assert.Single(out1, l => l.StartsWith("FEMAP: set 3 vector 2001 \"速度 T1\""));
            Assert.Single(out1, l => l.StartsWith("FEMAP: set 3 vector 3001 \"加速度 T1\""));
        }

        [Fact]
        public void NeutralFilesAndElementCsv()
        {
            string dir = Folder();
            string results = Path.Combine(dir, "model");
            Directory.CreateDirectory(results);
            File.WriteAllText(Path.Combine(results, "r1.neu"), "neutral");
            File.WriteAllLines(Path.Combine(results, "e1.csv"), new[] { "ID,IP,EMAX,EMIN,C1,C2,S", "1,1,5,6,120,-135,7", "2,0,8,9,30,40,10" });
            // One result time, 3.5, lists its neutral file and its element CSV by name.
            File.WriteAllText(Path.Combine(results, "FOUT.xml"), "<出力履歴><OUTFILE Time=\"3.5\"><FNO>r1.neu</FNO><EOUT>e1.csv</EOUT></OUTFILE></出力履歴>");
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/RUN8 model /No_MSG", dir);
            Assert.Single(out1, l => l.StartsWith("FEMAP: read neutral ") && l.EndsWith("r1.neu as output set 1"));
            Assert.Contains("FEMAP: output set 1 \"Time : 3.5\" value 3.5", out1);
            // EMAX where IP is 1, EMIN where it is 0; angles folded into -90 to 90 where IP is 1.
            Assert.Contains("FEMAP: set 1 vector 890002 \"EMAX\" at elements: 1=5 2=0", out1);
            Assert.Contains("FEMAP: set 1 vector 890003 \"EMIN\" at elements: 1=0 2=9", out1);
            // Folding by 180 turns 120 into -60 and -135 into 45. Element 2 has IP 0, so its
            // angles 30 and 40 come out as 0.
            Assert.Contains("FEMAP: set 1 vector 890004 \"C1\" at elements: 1=-60 2=0", out1);
            Assert.Contains("FEMAP: set 1 vector 890005 \"C2\" at elements: 1=45 2=0", out1);
            // S is written for both elements whatever their IP.
            Assert.Contains("FEMAP: set 1 vector 890006 \"S\" at elements: 1=7 2=10", out1);
        }

        [Fact]
        public void EmptyResultFolderWritesNothing()
        {
            string dir = Folder();
            Directory.CreateDirectory(Path.Combine(dir, "empty"));
            // An existing but empty result folder must still finish normally, with the completion
            // message and no output set.
            string[] out1 = Run("XMLOUTtoFEMAP.exe", "/xml empty /No_MSG", dir);
            Assert.DoesNotContain(out1, l => l.StartsWith("FEMAP: output set"));
            Assert.Contains(" FEMAPへの結果書き込みが終了しました。", out1);
        }
    }
}
