// Plain stand-in for Windows Explorer (C:\WINDOWS\explorer.exe), which Open Project Folder starts
// with a folder. It shows the folder's contents.
using System;
using System.IO;
using System.Linq;

static class Explorer
{
    static int Main(string[] args)
    {
        string folder = args.Length > 0 ? args[0] : Environment.CurrentDirectory;
        if (!Directory.Exists(folder))
        {
            Console.WriteLine("Explorer: no such folder " + folder);
            return 1;
        }
        Console.WriteLine("Explorer: " + folder);
        foreach (var entry in Directory.GetFileSystemEntries(folder).OrderBy(e => e)) Console.WriteLine("  " + Path.GetFileName(entry));
        return 0;
    }
}
