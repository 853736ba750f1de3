// Stand-in for FEMAP's "femap" automation types (FEMAP is a pre/post-processor, a host program that
// is not rebuilt here). It keeps what XMLOUTtoFEMAP hands it (output sets, output vectors, groups,
// the Nastran and neutral files read) and prints one plain line for each change, so that a run shows
// what reached FEMAP. The model that FEMAP has open is named by the environment variable FEMAP_MODEL.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace femap
{
    public enum zOutputType { FOT_ANY = 0 }

    public enum zGroupDefinitionType { FGD_ELEM_BYPROP = 0 }

    [ProgId("femap.model")]
    public class model
    {
        internal readonly Dictionary<int, OutputSet> Sets = new Dictionary<int, OutputSet>();
        internal int ActiveSet;
        public readonly List<string> FilesRead = new List<string>();

        public string ModelName
        {
            get { return Environment.GetEnvironmentVariable("FEMAP_MODEL") ?? ""; }
        }

        public OutputSet feOutputSet { get { return new OutputSet(this); } }
        public Output feOutput { get { return new Output(this); } }
        public Group feGroup { get { return new Group(); } }

        public void feWindowMaximize(int how)
        {
        }

        public void feDeleteAll(bool geometry, bool model, bool output, bool groups)
        {
            if (output) Sets.Clear();
            Console.WriteLine("FEMAP: deleted all" + (output ? " output" : ""));
        }

        public void feFileReadNastran(int format, string path)
        {
            // Only counts GRID lines and a few element cards to print a summary. FEMAP itself
            // builds the nodes and elements from the deck.
            string[] deck = System.IO.File.ReadAllLines(path);
            FilesRead.Add(path);
            Console.WriteLine("FEMAP: read Nastran " + path + ": " + deck.Count(l => l.StartsWith("GRID")) + " nodes, "
                + deck.Count(l => l.StartsWith("CBAR") || l.StartsWith("CBUSH") || l.StartsWith("CQUAD4") || l.StartsWith("RBE2") || l.StartsWith("CONM2")) + " elements");
        }

        /// <summary>
        /// Records the path and opens a new, empty output set titled with the file name. Nothing is
        /// read from the file and the boolean and int arguments are ignored, whereas FEMAP loads
        /// the neutral file's data into the model.
        /// </summary>
        public void feFileReadNeutral2(int format, string path, bool a, bool b, bool c, bool d, bool e, bool f, int g)
        {
            FilesRead.Add(path);
            var set = new OutputSet(this) { title = System.IO.Path.GetFileName(path) };
            set.Put(set.NextEmptyID());
            ActiveSet = set.ID;
            Console.WriteLine("FEMAP: read neutral " + path + " as output set " + set.ID);
        }
    }

    public class OutputSet
    {
        private readonly model FE;
        public int ID;
        public string title = "";
        public double Value;

        internal OutputSet(model fe) { FE = fe; }

        public int Active { get { return FE.ActiveSet; } }

        public int NextEmptyID() { return FE.Sets.Count == 0 ? 1 : FE.Sets.Keys.Max() + 1; }

        public void Get(int id)
        {
            OutputSet s = FE.Sets[id];
            ID = s.ID; title = s.title; Value = s.Value;
        }

        public void Put(int id)
        {
            ID = id;
            FE.Sets[id] = this;
            Console.WriteLine("FEMAP: output set " + id + " \"" + title + "\" value " + Value);
        }
    }

    public class Output
    {
        private readonly model FE;
        public int setID, vecID;
        public string title;
        public bool AtNodes;
        public readonly Dictionary<int, double> Values = new Dictionary<int, double>();

        internal Output(model fe) { FE = fe; }

        public void InitScalarAtNode(int setID, int vecID, string title, zOutputType type, bool nonlinear)
        {
            Init(setID, vecID, title, true);
        }

        public void InitScalarAtElem(int setID, int vecID, string title, zOutputType type, bool nonlinear)
        {
            Init(setID, vecID, title, false);
        }

        private void Init(int set, int vec, string name, bool atNodes)
        {
            setID = set; vecID = vec; title = name; AtNodes = atNodes;
            Values.Clear();
        }

        public void PutScalarAtNode(int count, int[] ids, double[] values) { PutScalar(count, ids, values); }

        public void PutScalarAtElem(int count, int[] ids, double[] values) { PutScalar(count, ids, values); }

        private void PutScalar(int count, int[] ids, double[] values)
        {
            for (int n = 0; n < count; n++) Values[ids[n]] = values[n];
        }

        public void Put(int id)
        {
            if (!FE.Sets.ContainsKey(setID)) throw new InvalidOperationException("FEMAP: no output set " + setID);
            Console.WriteLine("FEMAP: set " + setID + " vector " + vecID + " \"" + title + "\" at " + (AtNodes ? "nodes" : "elements") + ": "
                + string.Join(" ", Values.Select(v => v.Key + "=" + v.Value.ToString("R", System.Globalization.CultureInfo.InvariantCulture))));
        }
    }

    public class Group
    {
        public string title = "";
        public readonly List<int[]> Ranges = new List<int[]>();

        public void RangeAdd(zGroupDefinitionType type, int from, int to, int step, int how)
        {
            Ranges.Add(new[] { from, to });
        }

        public void Put(int id)
        {
            Console.WriteLine("FEMAP: group " + id + " \"" + title + "\" properties " + string.Join(" ", Ranges.Select(r => r[0] == r[1] ? r[0].ToString() : r[0] + "-" + r[1])));
        }
    }
}
