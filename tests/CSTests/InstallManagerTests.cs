/*
 * Tests of the install manager add-in, each from a profile wiped by Run.Profile so no earlier
 * install is left behind. StartInstallManager loads the manager into a host and runs its start-up,
 * which copies the built libraries, a manifest, the help and a settings file into the per-user
 * Revit 2019 add-in folder. The later tests run that first install and then change it. One
 * rewrites installed libraries with other versions to see which ones a second start replaces, and
 * one loads the installed manifest as Revit would, then runs a bridge command up to its licence
 * window.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using Autodesk.Revit.UI;
using Xunit;

public class InstallManagerTests
{
    /// <summary>
    /// Per-user Revit 2019 add-in folder under the profile's application data; the installed
    /// manifest sits directly in it.
    /// </summary>
    static string Addins { get { return Run.AppData + "/Autodesk/Revit/Addins/2019/"; } }
    static string Contents { get { return Addins + "ZenvarexToolsForRevit2019.bundle/Contents/"; } }
    /// <summary>
    /// The five libraries expected to be copied from the build folder; the replacement test also
    /// uses this list to find which installed files a second start rewrote.
    /// </summary>
    static readonly string[] Libraries = { "2019AddIns.dll", "2019Bridge.dll", "2019FormGraph.dll", "2019ParameterXfmr.dll", "2019Ribbon.dll" };

    static string StartInstallManager()
    {
        // The argument names the library file and the application class, split on the space by
        // Run.Host; the host's output writer collects the start-up result lines that the tests
        // search.
        var h = Run.Host("RFInstallManager.dll Revit.GARRILOR.RFInstallManager");
        h.Startup();
        return h.Out.ToString();
    }

    [Fact]
    public void TheFirstStartInstallsTheLibrariesManifestAndHelp()
    {
        Run.Profile();
        Assert.Contains("OnStartup Revit.GARRILOR.RFInstallManager (" + Run.Bin + "RFInstallManager.dll): Succeeded", StartInstallManager());
        // Each installed library must be a byte-for-byte copy of the one in the build folder.
        foreach (var l in Libraries) Assert.Equal(File.ReadAllBytes(Run.Bin + l), File.ReadAllBytes(Contents + l));
        Assert.Contains("<FullClassName>Revit.GARRILOR.GARRILORRibbon</FullClassName>", File.ReadAllText(Addins + "ZenvarexToolsForRevit2019.addin"));
        Assert.Contains("Element Tagger", File.ReadAllText(Contents + "Help/ZenvarexToolsForRevit2019Help.htm"));
        Assert.True(File.Exists(Contents + "Help/Resources/appstore-combined.min.css"));
        Assert.StartsWith("%PDF", File.ReadAllText(Contents + "Help/Resources/ZenvarexToolsForRevitUserGuide.pdf"));
        // The settings file must hold exactly this one line.
        Assert.Equal(new[] { "[CreatedByInstallManager2019]=True" }, File.ReadAllLines(Run.Documents + "/RFTools Files/RFSettings.ini"));
    }

    [Fact]
    public void ALaterStartReplacesOnlyALibraryOlderThanItsOwnAndRecordsItsVersion()
    {
        Run.Profile();
        // The first start installs everything, so the files below exist to be overwritten.
        StartInstallManager();
        // An older build of the bridge (file version 1.0.0.01), add-ins numbered 2.0.0.9, older than
        // 2.0.0.12 part by part, and a newer form library (2.0.0.12).
        File.Copy(Run.Bin + "2019FormGraph.dll", Contents + "2019Bridge.dll", true);
        // An empty dynamic assembly, so only its file version tells the manager what it is.
        LibraryOfVersion("2.0.0.9", Contents + "2019AddIns.dll");
        File.Copy(Run.Bin + "2019ParameterXfmr.dll", Contents + "2019FormGraph.dll", true);
        var old = new DateTime(2020, 1, 1);
        // One shared old write time lets the check after the second start tell rewritten files
        // apart from untouched ones.
        foreach (var l in Libraries) File.SetLastWriteTimeUtc(Contents + l, old);
        StartInstallManager();
        Assert.Equal(File.ReadAllBytes(Run.Bin + "2019Bridge.dll"), File.ReadAllBytes(Contents + "2019Bridge.dll"));
        Assert.Equal(File.ReadAllBytes(Run.Bin + "2019AddIns.dll"), File.ReadAllBytes(Contents + "2019AddIns.dll"));
        // Only the two older libraries were rewritten; the newer form library and the libraries
        // equal to the build keep the old time.
        Assert.Equal(new[] { "2019AddIns.dll", "2019Bridge.dll" }, Libraries.Where(l => File.GetLastWriteTimeUtc(Contents + l) != old));
        // The updates file records the build's versions of the replaced libraries, bridge first,
        // and nothing else.
        Assert.Equal(new[] { "[2019Bridge]=2.0.0.04", "[2019AddIns]=2.0.0.12" }, File.ReadAllLines(Run.Documents + "/RFTools Files/Updates/Updates2019.ini"));
    }

    /// <summary>Writes an empty library whose file version is the given one.</summary>
    static void LibraryOfVersion(string version, string file)
    {
        // Save access with the target's folder as output directory lets Save write the file
        // straight to its final path.
        var ab = AppDomain.CurrentDomain.DefineDynamicAssembly(new AssemblyName("Library" + version), AssemblyBuilderAccess.Save, Path.GetDirectoryName(file));
        ab.SetCustomAttribute(new CustomAttributeBuilder(typeof(AssemblyFileVersionAttribute).GetConstructor(new[] { typeof(string) }), new object[] { version }));
        ab.DefineDynamicModule("Library", Path.GetFileName(file));
        // Builds the Win32 version resource from the assembly's attributes, so the file version
        // can be read from the file itself.
        ab.DefineVersionInfoResource();
        // Save takes a file name relative to the directory given when the assembly was defined.
        ab.Save(Path.GetFileName(file));
    }

    [Fact]
    public void TheInstalledManifestLoadsTheRibbonAndItsBridgeStopsAtTheLicence()
    {
        Run.Profile();
        StartInstallManager();
        // Revit starts the install manager from its own manifest in the per-computer plug-in folder.
        string manager = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "/Autodesk/ApplicationPlugins/ZenvaRexToolsInstallManager2019.bundle/";
        // Run.Profile clears only per-user folders, so the finally block deletes this per-computer
        // folder itself.
        Directory.CreateDirectory(manager);
        File.Copy(Run.Bin + "../RFInstallManager/ZenvaRexToolsInstallManager2019.addin", manager + "ZenvaRexToolsInstallManager2019.addin", true);
        try
        {
            // A host with no applications added; the only add-in comes from the manifest the
            // install wrote.
            var h = Run.Host();
            h.LoadManifest(Addins + "ZenvarexToolsForRevit2019.addin");
            // Two windows are expected in this order: the type load error from the ribbon's
            // start-up, then the licence information window from the bridge command.
            using (var ui = new Ui().Answer("System.TypeLoadException", "OK").Answer("License Information", "Close"))
            {
                // The ribbon is built with WPF images, so here its start-up ends there.
                h.Startup();
                // The failure names the ribbon library inside the bundle, showing the installed
                // manifest points there and not at the build folder.
                Assert.Contains("OnStartup Revit.GARRILOR.GARRILORRibbon (" + Contents + "2019Ribbon.dll): Failed", h.Out.ToString());
                h.Open(Run.Fresh("Tower.rvt") + "Tower.rvt");
                string msg = "";
                // The command is run from the installed bridge library and reports Succeeded even
                // though it stops at the licence window.
                Assert.Equal(Result.Succeeded, h.Run(Contents + "2019Bridge.dll", "Revit.GARRILOR.UpdateElementTag", ref msg));
                // Every queued answer was used, so both expected windows appeared.
                Assert.Equal("", ui.Waiting);
                Assert.Contains("License status: Not licensed", ui.Seen.Last());
            }
        }
        finally { Directory.Delete(manager, true); }
    }
}
