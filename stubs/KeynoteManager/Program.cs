// Plain stand-in for Keynote Manager (C:\Revit\Common\Keynote Manager.exe), the keynote editor
// that Edit Keynotes starts. It opens the keynote file named by LastUsed= in its ini
// (%APPDATA%\Keynote Manager\Keynote Manager.ini) and shows its keynotes.
using System;
using System.IO;
using System.Linq;

static class KeynoteManager
{
    static int Main()
    {
        string ini = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Keynote Manager", "Keynote Manager.ini");
        string file = File.Exists(ini) ? File.ReadAllLines(ini).Where(l => l.StartsWith("LastUsed=")).Select(l => l.Substring(9)).FirstOrDefault() : null;
        if (file == null || !File.Exists(file))
        {
            Console.WriteLine("Keynote Manager: no keynote file to open (" + (file ?? ini) + ")");
            return 1;
        }
        Console.WriteLine("Keynote Manager: " + file);
        foreach (var line in File.ReadAllLines(file)) Console.WriteLine("  " + line.Replace("\t", " | "));
        return 0;
    }
}
