using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Autodesk.Revit.DB;
using RevitHost;

/// <summary>
/// Answers the program's windows the way a user would: a WinForms timer on the test's thread
/// presses the button of the first waiting step on the window that shows its text. Any other
/// window is noted and closed, so a test never hangs on one it did not expect, and a step whose
/// window never comes is named by Waiting once the run is over.
/// </summary>
class Ui : IDisposable
{
    private readonly Queue<KeyValuePair<string, string>> steps = new Queue<KeyValuePair<string, string>>();
    private readonly Timer clock = new Timer { Interval = 40 };
    public readonly List<string> Seen = new List<string>();
    private int done;

    public Ui() { clock.Tick += Tick; clock.Start(); }

    public Ui Answer(string message, string button) { steps.Enqueue(new KeyValuePair<string, string>(message, button)); return this; }

    /// <summary>The window's title, its message and the texts of its controls, one per line.</summary>
    public static string Texts(Control f)
    {
        var text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance)?.GetValue(f);
        return string.Join("\n", new[] { f.Text, (string)text }.Concat(f.Controls.Cast<Control>().Select(Texts)).Where(t => !string.IsNullOrEmpty(t)));
    }

    private void Tick(object sender, EventArgs e)
    {
        foreach (var f in Application.OpenForms.Cast<Form>().Where(f => f.Visible).ToList())
        {
            string texts = Texts(f);
            Seen.Add(texts);
            string button = "OK";
            if (steps.Count > 0 && texts.Contains(steps.Peek().Key)) { button = steps.Dequeue().Value; done++; }
            var b = f.Controls.OfType<Button>().FirstOrDefault(c => c.Text == button);
            f.BeginInvoke(new Action(() => { if (b != null) b.PerformClick(); else f.Close(); }));
            return;
        }
    }

    /// <summary>The step still waiting for its window, or "" when every step was answered.</summary>
    public string Waiting { get { return steps.Count == 0 ? "" : "step " + (done + 1) + ", a window saying \"" + steps.Peek().Key + "\""; } }

    public void Dispose() { clock.Dispose(); }
}

static class Run
{
    /// <summary>The tests work in the folder tests/run names (RF_RUN), not where the runner puts them.</summary>
    static Run()
    {
        string work = Environment.GetEnvironmentVariable("RF_RUN");
        if (string.IsNullOrEmpty(work)) work = Path.Combine(Path.GetTempPath(), "rf-run-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(work);
        Environment.CurrentDirectory = work;
    }

    public static string Bin { get { return Path.GetDirectoryName(typeof(Run).Assembly.Location) + "/"; } }
    public static string Data { get { return Path.GetFullPath(Bin + "../tests/data") + "/"; } }
    public static string Documents { get { return Environment.GetFolderPath(Environment.SpecialFolder.Personal); } }
    public static string AppData { get { return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData); } }

    public static string Fresh(params string[] models)
    {
        string dir = Path.Combine(Path.GetTempPath(), "rf-" + Guid.NewGuid().ToString("N")) + "/";
        Directory.CreateDirectory(dir);
        foreach (var m in models) File.Copy(Data + m, dir + m);
        return dir;
    }

    /// <summary>A fresh profile: no RFTools Files and no installed add-in.</summary>
    public static void Profile()
    {
        foreach (var d in new[] { Documents + "/RFTools Files", AppData + "/Autodesk" })
            if (Directory.Exists(d)) Directory.Delete(d, true);
    }

    public static Host Host(params string[] apps)
    {
        var h = new Host { Out = new StringWriter() };
        foreach (var a in apps) h.AddApplication(Bin + a.Split(' ')[0], a.Split(' ')[1]);
        return h;
    }

    /// <summary>
    /// Runs the action and returns the assembly log of the Mono programs it started (Mono writes it
    /// to MONO_LOG_DEST, which they inherit), waiting until one mentions the awaited text.
    /// </summary>
    public static string Started(Action action, string awaited)
    {
        string log = Path.GetTempPath() + "started-" + Guid.NewGuid().ToString("N") + ".log";
        var vars = new[] { "MONO_LOG_DEST", log, "MONO_LOG_LEVEL", "info", "MONO_LOG_MASK", "asm" };
        for (int i = 0; i < vars.Length; i += 2) Environment.SetEnvironmentVariable(vars[i], vars[i + 1]);
        try { action(); }
        finally { for (int i = 0; i < vars.Length; i += 2) Environment.SetEnvironmentVariable(vars[i], null); }
        for (int i = 0; i < 100; i++)
        {
            string text = File.Exists(log) ? File.ReadAllText(log) : "";
            if (text.Contains(awaited)) return text;
            System.Threading.Thread.Sleep(100);
        }
        return File.Exists(log) ? File.ReadAllText(log) : "";
    }
}
