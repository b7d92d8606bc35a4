/*
 * Tests of the ribbon application and its commands, run in a host and mostly from a wiped profile.
 * Settings and Updates point at the settings file and the updates folder in Documents, and
 * Shutdown builds a host holding only the ribbon to call its shut-down, where versions are
 * compared and updates offered. The Ui helper answers the message boxes each test expects, and its
 * Waiting property shows whether all of them came; Run.Started captures the Mono log of programs
 * the ribbon starts. Parallel runs are turned off because every test shares the profile folders,
 * the updater path in the temp folder and Console.Out.
 */
using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Revit.GARRILOR;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class RibbonTests
{
    static string Settings { get { return Run.Documents + "/RFTools Files/RFSettings.ini"; } }
    static string Updates { get { return Run.Documents + "/RFTools Files/Updates/"; } }
    /// <summary>
    /// Temp-folder path the updater program is written to before it starts; tests delete it first
    /// so its bytes prove it was written anew.
    /// </summary>
    static string Updater { get { return Path.GetTempPath() + "2019RFToolsWebUpdtr.exe"; } }

    /// <summary>
    /// Creates the parent folder first, since a wiped profile has no RFTools Files folder.
    /// </summary>
    static void Write(string file, params string[] lines)
    {
        Directory.CreateDirectory(Path.GetDirectoryName(file));
        File.WriteAllLines(file, lines);
    }

    /// <summary>
    /// A fresh host per call; OnShutdown is called on its single application without OnStartup ever
    /// running.
    /// </summary>
    static Result Shutdown(Ui ui)
    {
        var h = Run.Host("2019Ribbon.dll Revit.GARRILOR.GARRILORRibbon");
        return h.Applications.Single().Value.OnShutdown(h.UIControlled);
    }

    [Fact]
    public void StartupAfterTheInstallManagerWasRemovedDeletesItsSettingsAndManifest()
    {
        Run.Profile();
        // A settings line like the one the install manager writes, plus a manifest, but no manager
        // library installed.
        Write(Settings, "[CreatedByInstallManager2019]=True");
        string manifest = Run.AppData + "/Autodesk/Revit/Addins/2019/ZenvarexToolsForRevit2019.addin";
        Write(manifest, "<RevitAddIns />");
        var h = Run.Host("2019Ribbon.dll Revit.GARRILOR.GARRILORRibbon");
        h.Startup();
        Assert.Contains("OnStartup Revit.GARRILOR.GARRILORRibbon (" + Run.Bin + "2019Ribbon.dll): Succeeded", h.Out.ToString());
        // The ribbon's start-up removes both files and builds no ribbon, yet still reports
        // success.
        Assert.False(File.Exists(Settings));
        Assert.False(File.Exists(manifest));
        Assert.Equal("", h.Ribbon());
    }

    /// <summary>
    /// Cases: an import in the past with the file present counts as changed; an import time far
    /// ahead with the file present does not; a missing file counts as changed whatever the time.
    /// </summary>
    [Theory]
    [InlineData("2020_01_01_00_00_00", true, true)]
    [InlineData("2099_01_01_00_00_00", false, true)]
    [InlineData("2099_01_01_00_00_00", true, false)]
    public void TheDraftXlCheckFindsFilesChangedSinceTheirImportOrMissing(string imported, bool fileThere, bool expected)
    {
        string dir = Run.Fresh("Tower.rvt");
        if (fileThere) File.WriteAllText(dir + "Schedule.xlsx", "x");
        // One tab-separated line: file path, sheet, draft name, a dash, and the import time in
        // underscore-separated parts.
        File.WriteAllLines(dir + "DraftXLProjectFiles_Tower.txt", new[] { dir + "Schedule.xlsx\tSheet1\tDraft 1\t-\t" + imported });
        var doc = Run.Host().Open(dir + "Tower.rvt");
        // A ribbon created without start-up is enough; the check works from the open document
        // alone.
        Assert.Equal(expected, new GARRILORRibbon().CheckIfUpdatedExcelFilesExist(doc));
    }

    [Fact]
    public void OpeningAModelWithChangedExcelFilesOffersDraftXl()
    {
        string dir = Run.Fresh("Tower.rvt");
        // The list is in the project's shared folder, which the model stores.
        Directory.CreateDirectory(dir + "shared");
        // Appends a project information row to the model whose stored value gives the shared
        // folder path.
        File.AppendAllText(dir + "Tower.rvt", "60\tProjectInfo\tProject Information\t-\t-\t-\t-\t@es:DF0080CB-DA99-40DC-9415-E53F280AA1FD:RFSharedFilesPath=" + dir + "shared\t-\n");
        // The listed file does not exist, so every open finds a change to offer.
        File.WriteAllLines(dir + "shared/DraftXLProjectFiles_Tower.txt", new[] { "%UserProfile%/missing.xlsx\tSheet1\tDraft 1\t-\t2020_01_01_00_00_00" });
        var h = Run.Host("2019Ribbon.dll Revit.GARRILOR.GARRILORRibbon");
        // OnStartup registers this handler once the ribbon is built; the ribbon's images need WPF,
        // which is not here, so the handler is registered as OnStartup would.
        h.UIControlled.ControlledApplication.DocumentOpened += ((GARRILORRibbon)h.Applications.Single().Value).OnOpen;
        // One No answer for each of the two opens.
        using (var ui = new Ui().Answer("Would you like to open DraftXL to review?", "No").Answer("Would you like to open DraftXL to review?", "No"))
        {
            // Revit makes the first model active only after DocumentOpened; a later open finds the
            // stored folder's schema known to the session.
            h.Open(dir + "Tower.rvt");
            h.Open(dir + "Tower.rvt");
            Assert.Equal("", ui.Waiting);
            // Two windows with this title, one per open.
            Assert.Equal(2, ui.Seen.Count(s => s.StartsWith("DraftXL: Updated Excel Files Found")));
        }
    }

    [Fact]
    public void ShutdownCreatesTheVersionIniAndStaysQuietWhenNothingIsNewer()
    {
        Run.Profile();
        using (var ui = new Ui())
        {
            // With no updates file and nothing newer, no window may appear.
            Assert.Equal(Result.Succeeded, Shutdown(ui));
            Assert.Empty(ui.Seen);
        }
        // The created file lists all five libraries with their built versions, in this order.
        Assert.Equal(new[] { "[2019ParameterXfmr]=2.0.0.12", "[2019AddIns]=2.0.0.12", "[2019Bridge]=2.0.0.04", "[2019FormGraph]=1.0.0.01", "[2019Ribbon]=2.0.0.04" },
                     File.ReadAllLines(Updates + "Updates2019.ini"));
    }

    [Fact]
    public void ShutdownOffersNewerLibrariesAndYesWritesAndStartsTheUpdater()
    {
        Run.Profile();
        // Add-ins 2.0.0.9 are older than the 2.0.0.12 on offer: versions compare part by part.
        Write(Updates + "Updates2019.ini", "[2019ParameterXfmr]=2.0.0.12", "[2019AddIns]=2.0.0.9", "[2019Bridge]=2.0.0.04", "[2019FormGraph]=1.0.0.01", "[2019Ribbon]=2.0.0.04");
        // Deleting the updater first makes the byte check afterwards prove that the shut-down
        // wrote it.
        File.Delete(Updater);
        using (var ui = new Ui().Answer("Would you like to update now?", "Yes"))
        {
            // The updater is a WPF program, so here it starts and stops at once for want of WPF.
            Assert.Contains("probing location: '" + Updater + "'", Run.Started(() => Shutdown(ui), "PresentationFramework"));
            Assert.Equal("", ui.Waiting);
        }
        // The updater written to the temp folder is a copy of the built 2019DaltaZa.exe.
        Assert.Equal(File.ReadAllBytes(Run.Bin + "2019DaltaZa.exe"), File.ReadAllBytes(Updater));
    }

    [Fact]
    public void ASkippedUpdateIsNotOfferedAgainButAnotherOneIs()
    {
        Run.Profile();
        Write(Updates + "Updates2019.ini", "[2019AddIns]=2.0.0.04");
        // Three answers in order: decline now, skip this update, then acknowledge the skipped
        // note.
        using (var ui = new Ui().Answer("Would you like to update now?", "No").Answer("Would you like to skip this update?", "Yes").Answer("Skipped.", "OK"))
        {
            Shutdown(ui);
            Assert.Equal("", ui.Waiting);
            // With no web version file, the versions on offer are named "Temp".
            Assert.Equal("Temp", GARRILORRibbon.ReadValueFromIni("2019UpdateVersionToSkip", Settings));
            // The second shut-down offers nothing: all three windows seen came from the first.
            Shutdown(ui);
            Assert.Equal(3, ui.Seen.Count);
        }
        // The skipped value is now a run of version numbers, not Temp, so it no longer matches the
        // offer and the two prompts come back.
        Write(Settings, "[2019UpdateVersionToSkip]=2.0.0.122.0.0.122.0.0.041.0.0.012.0.0.04");
        using (var ui = new Ui().Answer("Would you like to update now?", "No").Answer("Would you like to skip this update?", "No"))
        {
            Shutdown(ui);
            Assert.Equal("", ui.Waiting);
        }
    }

    [Fact]
    public void GetUpdatesWritesAndStartsTheUpdater()
    {
        File.Delete(Updater);
        var h = Run.Host();
        h.Open(Run.Fresh("Tower.rvt") + "Tower.rvt");
        string msg = "";
        // Runs the manual update command and waits until the started updater's log mentions the
        // WPF library.
        Assert.Contains("probing location: '" + Updater + "'", Run.Started(() => h.Run(Run.Bin + "2019Ribbon.dll", "Revit.GARRILOR.ManualUpdatesCheck", ref msg), "PresentationFramework"));
        Assert.Equal(File.ReadAllBytes(Run.Bin + "2019DaltaZa.exe"), File.ReadAllBytes(Updater));
    }

    [Fact]
    public void DocumentationOpensTheHelpPageBesideTheRibbon()
    {
        var h = Run.Host();
        h.Open(Run.Fresh("Tower.rvt") + "Tower.rvt");
        var output = new StringWriter();
        // Console.Out is redirected to catch the help page line and restored in the finally block,
        // so later tests write to the real console.
        var console = Console.Out;
        Console.SetOut(output);
        string msg = "";
        try { h.Run(Run.Bin + "2019Ribbon.dll", "Revit.GARRILOR.DocumentationOpen", ref msg); }
        finally { Console.SetOut(console); }
        // The ribbon's folder is that of the 2019Ribbon.dll loaded first (the one built, or an installed one).
        string ribbonFolder = Path.GetDirectoryName(typeof(GARRILORRibbon).Assembly.Location) + "/";
        // Only the start of the output is checked, so anything printed after the page path does
        // not matter.
        Assert.StartsWith("Help page: " + ribbonFolder + "Help/ZenvarexToolsForRevit2019Help.htm", output.ToString());
    }
}
