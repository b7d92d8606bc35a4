// Plain stand-in for UpdateKeynoteDB (C:\Revit\Common\UpdateKeynoteDB.exe), which Refresh Keynote
// DB starts to load the project's keynotes into the keynote database. It reads the keynote file
// named in C:\Revit\Common\KeynotePath.ini and reports the keynotes it loaded.
using System;
using System.IO;
using System.Linq;

static class UpdateKeynoteDB
{
    static int Main()
    {
        string ini = "C:\\Revit\\Common\\KeynotePath.ini", file = null;
        try { file = File.ReadAllLines(ini).FirstOrDefault(); }
        catch (IOException) { }
        if (file == null || !File.Exists(file))
        {
            Console.WriteLine("UpdateKeynoteDB: no keynote file (" + (file ?? ini) + ")");
            return 1;
        }
        var keys = File.ReadAllLines(file).Where(l => l.Trim() != "").Select(l => l.Split('\t')[0]).ToList();
        Console.WriteLine("UpdateKeynoteDB: loaded " + keys.Count + " keynotes from " + file + ": " + string.Join(", ", keys));
        return 0;
    }
}
