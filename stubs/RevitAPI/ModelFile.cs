// Plain stand-in for Autodesk Revit 2019's API, not Autodesk's code: only the members this
// project calls. A model is a small text file, one element per line (see README.md):
//   id <TAB> class <TAB> category <TAB> name <TAB> type <TAB> location <TAB> views <TAB> params <TAB> link
// "-" marks an empty field. params are "key=value" pairs split by ";": keys starting with "@"
// are the element's own properties (view scale, orientation, bounding box, ...), the others are
// Revit parameters ("Name" text, "Name:length" feet, "Name:number", "Name:integer").
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace Autodesk.Revit.DB
{
    /// <summary>One line of a model file: the data an element wrapper reads and writes.</summary>
    internal class Record
    {
        public int Id;
        public string Class, Category = "-", Name = "", Location = "-", Link = "-";
        public int TypeId = -1;
        public List<int> Views = new List<int>();
        public List<KeyValuePair<string, string>> Params = new List<KeyValuePair<string, string>>();

        public string Get(string key)
        {
            foreach (var p in Params) if (p.Key == key) return p.Value;
            return null;
        }

        public void Set(string key, string value)
        {
            int i = Params.FindIndex(p => p.Key == key);
            if (value == null) { if (i >= 0) Params.RemoveAt(i); return; }
            var kv = new KeyValuePair<string, string>(key, value);
            if (i >= 0) Params[i] = kv; else Params.Add(kv);
        }

        public bool Flag(string key) { return string.Equals(Get(key), "true", StringComparison.OrdinalIgnoreCase); }

        public static Record Parse(string line)
        {
            var f = line.Split('\t');
            if (f.Length < 8) throw new FormatException("A model line needs at least 8 TAB-separated fields: " + line);
            var r = new Record
            {
                Id = int.Parse(f[0], CultureInfo.InvariantCulture),
                Class = f[1],
                Category = f[2],
                Name = f[3] == "-" ? "" : f[3],
                TypeId = f[4] == "-" ? -1 : int.Parse(f[4], CultureInfo.InvariantCulture),
                Location = f[5],
                Link = f.Length > 8 ? f[8] : "-"
            };
            if (f[6] != "-") r.Views = f[6].Split(',').Select(v => int.Parse(v, CultureInfo.InvariantCulture)).ToList();
            if (f[7] != "-")
                foreach (var p in f[7].Split(';'))
                {
                    int eq = p.IndexOf('=');
                    if (eq > 0) r.Params.Add(new KeyValuePair<string, string>(p.Substring(0, eq), p.Substring(eq + 1)));
                }
            return r;
        }

        public override string ToString()
        {
            return string.Join("\t", new[] {
                Id.ToString(CultureInfo.InvariantCulture), Class, Category, Name == "" ? "-" : Name,
                TypeId < 0 ? "-" : TypeId.ToString(CultureInfo.InvariantCulture), Location,
                Views.Count == 0 ? "-" : string.Join(",", Views),
                Params.Count == 0 ? "-" : string.Join(";", Params.Select(p => p.Key + "=" + p.Value)), Link });
        }
    }

    internal static class ModelFile
    {
        public static List<Record> Read(string path)
        {
            var list = new List<Record>();
            foreach (var line in File.ReadAllLines(path))
            {
                if (line.Trim() == "" || line.StartsWith("#")) continue;
                list.Add(Record.Parse(line));
            }
            return list;
        }

        public static void Write(string path, IEnumerable<Record> records, string header)
        {
            var lines = new List<string>();
            if (header != null) lines.Add("# " + header);
            lines.AddRange(records.Select(r => r.ToString()));
            File.WriteAllLines(path, lines);
        }

        public static string Num(double d) { return Math.Round(d, 6).ToString("0.######", CultureInfo.InvariantCulture); }

        public static XYZ Point(string text)
        {
            var p = text.Split(',').Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
            return new XYZ(p[0], p[1], p[2]);
        }

        public static string Point(XYZ p) { return Num(p.X) + "," + Num(p.Y) + "," + Num(p.Z); }
    }
}
