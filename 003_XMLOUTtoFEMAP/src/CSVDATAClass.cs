/*
 * Loads a comma-separated text file, decoded with code page 932 (Shift_JIS), into memory with one
 * entry per line, and hands out rows and cells by 1-based index. Set CSVNAME, call CSVREAD, then
 * read through CSDAT or CScard; MaxCARD holds the row count, header line included.
 */
using System;
using System.Collections;
using System.Linq;
using Microsoft.VisualBasic;

namespace XMLOUTtoFEMAP
{
    public class CSVDATAClass
    {
        public string CSVNAME;
        public int MaxCARD = 0;
        /// <summary>
        /// Maps the 0-based line number to that line's fields, split at every comma with quote
        /// characters kept.
        /// </summary>
        Hashtable CSV1 = null;

        public CSVDATAClass()
        {
            CSV1 = new Hashtable();
        }

        public void CSVREAD()
        {
            // Clearing first lets CSVREAD be called again on the same object without duplicate-key
            // failures from Hashtable.Add.
            MaxCARD = 0;
            CSV1.Clear();
            using (System.IO.StreamReader sr = new System.IO.StreamReader(CSVNAME, System.Text.Encoding.GetEncoding(932)))
            {
                // An empty file gives no rows.
                while (sr.Peek() != -1)
                {
                    string tmpST = sr.ReadLine();
                    string[] STArray = tmpST.Split(',');

                    CSV1.Add(MaxCARD, STArray);
                    MaxCARD += 1;
                }
            }
        }

        public string CSDAT(int i, int j)
        {
            // Returned when row i or column j lies past the data, e.g. CSDAT(3, 1) on a two-line
            // file.
            string tmpString = "NO_DATA";
            if (CSV1.Count >= i)
            {
                string[] tmparray = (string[])CSV1[i - 1];
                if (tmparray.Count() >= j)
                {
                    tmpString = tmparray[j - 1];
                    tmpString = tmpString.Replace(@"""", "");

                }
            }

            return tmpString;
        }

        public string[] CScard(int i)
        {
            // Null when i exceeds the row count.
            string[] tmparray = null;
            if (CSV1.Count >= i)
            {
                tmparray = (string[])CSV1[i - 1];
            }

            return tmparray;
        }
    }
}
