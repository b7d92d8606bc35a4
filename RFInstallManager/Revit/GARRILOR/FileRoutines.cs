using System;
using System.IO;
using System.Collections.Generic;
using System.Text;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Helpers for the key/value settings files that the install manager and the ribbon read and write.
    /// </summary>
    static class FileRoutines
    {

        /// <summary>
        /// Creates Documents\RFTools Files\Updates\Updates2019.ini with the five libraries at the versions
        /// the install manager ships (RFInstallManager.LoadRFTools).
        /// </summary>
        public static void CreateNewUpdateIni()
        {
            string IniFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\RFTools Files\\Updates\\";
            Directory.CreateDirectory(IniFolder);
            WriteorCreateValueAndIni(IniFolder + "Updates2019.ini", "2019ParameterXfmr", "2.0.0.12");
            WriteorCreateValueAndIni(IniFolder + "Updates2019.ini", "2019AddIns", "2.0.0.12");
            WriteorCreateValueAndIni(IniFolder + "Updates2019.ini", "2019Bridge", "2.0.0.04");
            WriteorCreateValueAndIni(IniFolder + "Updates2019.ini", "2019FormGraph", "1.0.0.01");
            WriteorCreateValueAndIni(IniFolder + "Updates2019.ini", "2019Ribbon", "2.0.0.04");
        }

        /// <summary>
        /// Compares two versions part by part as numbers, so "2.0.0.9" is older than "2.0.0.12";
        /// text that is not a version is compared as text. Less than 0: a is older than b.
        /// </summary>
        public static int CompareVersions(string a, string b)
        {
            Version va, vb;
            if (Version.TryParse(a, out va) && Version.TryParse(b, out vb)) return va.CompareTo(vb);
            return String.Compare(a, b);
        }

        /// <summary>
        /// Sets the line "[ParameterName]=ValueToWrite" in the file. The first line containing that
        /// key is replaced; if none does, the line is appended. A missing file is created with only
        /// that line. The file is always rewritten in Unicode (UTF-16) whatever its old encoding.
        /// </summary>
        public static void WriteorCreateValueAndIni(string IniFilePath, string ParameterName, string ValueToWrite)
        {
            string[] Lines;
            List<string> LineList = new List<string>();

            if (File.Exists(IniFilePath))
            {
                Lines = File.ReadAllLines(IniFilePath);

                LineList.AddRange(Lines);
                Array.Clear(Lines, 0, Lines.Length);

                int i;
                int Found = -1;
                for (i = 0; i <= LineList.Count - 1; i++)
                {
                    // This is a substring match, so a line holding the key anywhere in it counts
                    // as a hit.
                    if (LineList[i].Contains("[" + ParameterName + "]="))
                    {
                        Found = i;
                        break;
                    }
                }

                if (Found == -1)
                {
                    LineList.Insert(LineList.Count, ("[" + ParameterName + "]=" + ValueToWrite));
                }
                else
                {
                    LineList[Found] = ("[" + ParameterName + "]=" + ValueToWrite);
                }

                Lines = LineList.ToArray();

                System.IO.File.WriteAllLines(IniFilePath, Lines, Encoding.Unicode);

            }

            else
            {

                LineList.Add("[" + ParameterName + "]=" + ValueToWrite);

                Lines = LineList.ToArray();

                System.IO.File.WriteAllLines(IniFilePath, Lines, Encoding.Unicode);
            }
        }
    }
}
