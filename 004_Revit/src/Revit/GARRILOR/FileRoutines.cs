using System;
using System.IO;
using System.Collections.Generic;
using System.Text;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Helpers for the key/value settings files that the install manager reads and writes.
    /// </summary>
    static class FileRoutines
    {


        public static void CreateOrUpdateIni()
        {

        }

        /// <summary>
        /// Sets the line "[ParameterName]=ValueToWrite" in the file. The first line containing that
        /// key is replaced; if none does, the line is appended. A missing file is created with only
        /// that line. The file is always rewritten in Unicode (UTF-16) whatever its old encoding.
        /// </summary>
        public static void WriteorCreateValueAndIni(string IniFilePath, string ParameterName, string ValueToWrite)
        {
            Array Lines;
            List<string> test = new List<string>();

            if (File.Exists(IniFilePath))
            {
                Lines = File.ReadAllLines(IniFilePath);

                test.AddRange(Lines as ICollection<string>);
                Array.Clear(Lines, 0, Lines.Length);

                int i;
                int Found = -1;
                for (i = 0; i <= test.Count - 1; i++)
                {
                    // This is a substring match, so a line holding the key anywhere in it counts
                    // as a hit.
                    if (test[i].Contains("[" + ParameterName + "]="))
                    {
                        Found = i;
                        break;
                    }
                }

                if (Found == -1)
                {
                    test.Insert(test.Count, ("[" + ParameterName + "]=" + ValueToWrite));
                }
                else
                {
                    test[Found] = ("[" + ParameterName + "]=" + ValueToWrite);
                }

                Lines = test.ToArray();

                IEnumerable<string> collection = Lines as IEnumerable<string>;
                System.IO.File.WriteAllLines(IniFilePath, collection, Encoding.Unicode);

            }

            else
            {

                test.Add("[" + ParameterName + "]=" + ValueToWrite);

                Lines = test.ToArray();

                IEnumerable<string> collection = Lines as IEnumerable<string>;
                System.IO.File.WriteAllLines(IniFilePath, collection, Encoding.Unicode);
            }
        }
    }
}
