// RevitHost: a short console program doing Revit's part for the stand-in API in stubs/RevitAPI.
// As Revit would, it loads add-ins from .addin manifests (or an assembly and class), calls each
// application's OnStartup and prints the ribbon it built, opens a model file as the active
// document, runs a command with a message, prints the model (saving it on --save), and calls
// OnShutdown. Forms the add-ins show are real windows.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using RevitApp = Autodesk.Revit.ApplicationServices.Application;

namespace RevitHost
{
    public class Host
    {
        public readonly RevitApp App = new RevitApp();
        public readonly UIControlledApplication UIControlled;
        public readonly UIApplication UIApp;
        public readonly List<KeyValuePair<string, IExternalApplication>> Applications = new List<KeyValuePair<string, IExternalApplication>>();
        private readonly Dictionary<string, string> commands = new Dictionary<string, string>();
        public TextWriter Out = Console.Out;

        public Host()
        {
            UIControlled = new UIControlledApplication(App);
            UIApp = new UIApplication(App);
        }

        private static string Local(string path) { return path.Replace('\\', Path.DirectorySeparatorChar); }

        /// <summary>Reads the AddIn entries of a manifest; assembly paths are relative to it.</summary>
        public void LoadManifest(string manifest)
        {
            string dir = Path.GetDirectoryName(Path.GetFullPath(manifest));
            foreach (var a in XDocument.Load(manifest).Descendants("AddIn"))
            {
                string asm = Path.Combine(dir, Local((string)a.Element("Assembly")));
                string cls = (string)a.Element("FullClassName");
                if ((string)a.Attribute("Type") == "Application") AddApplication(asm, cls);
                else commands[cls] = asm;
            }
        }

        public void AddApplication(string assembly, string className)
        {
            var app = (IExternalApplication)Assembly.LoadFrom(Local(assembly)).CreateInstance(className);
            if (app == null) throw new TypeLoadException(className + " is not in " + assembly);
            Applications.Add(new KeyValuePair<string, IExternalApplication>(className + " (" + Local(assembly) + ")", app));
        }

        public void Startup()
        {
            foreach (var a in Applications) Out.WriteLine("OnStartup " + a.Key + ": " + Call(() => a.Value.OnStartup(UIControlled)));
        }

        public void Shutdown()
        {
            foreach (var a in Applications) Out.WriteLine("OnShutdown " + a.Key + ": " + Call(() => a.Value.OnShutdown(UIControlled)));
        }

        private Result Call(Func<Result> f)
        {
            try { return f(); }
            catch (Exception e) { Out.WriteLine(e); return Result.Failed; }
        }

        public string Ribbon()
        {
            var lines = new List<string>();
            foreach (var tab in UIControlled.Tabs)
            {
                lines.Add("Tab \"" + tab + "\"");
                foreach (var p in UIControlled.Panels.Where(p => p.Key == tab))
                {
                    lines.Add("  Panel \"" + p.Value.Name + "\"");
                    lines.AddRange(p.Value.Items.Select(i => "    " + i.Describe()));
                }
            }
            return string.Join(Environment.NewLine, lines);
        }

        /// <summary>Opens the model as the active document; DocumentOpened is raised.</summary>
        public Document Open(string model) { return App.OpenAndActivate(model, false); }

        /// <summary>Runs a command from a loaded manifest, or from the given assembly.</summary>
        public Result Run(string assembly, string className, ref string message)
        {
            if (assembly == null && !commands.TryGetValue(className, out assembly)) throw new ArgumentException("No manifest names the command " + className);
            var cmd = (IExternalCommand)Assembly.LoadFrom(Local(assembly)).CreateInstance(className);
            if (cmd == null) throw new TypeLoadException(className + " is not in " + assembly);
            // Posts from earlier commands are cleared so that only this command's posts are
            // printed.
            App.Posted.Clear();
            var result = cmd.Execute(new ExternalCommandData(UIApp), ref message, new ElementSet());
            // Posted commands are only printed and never run, whereas Revit runs a posted command
            // after the external command returns.
            foreach (var p in App.Posted) Out.WriteLine("Posted command: " + p.Id);
            return result;
        }

        public static string Describe(Document doc) { return string.Join(Environment.NewLine, doc.records.Select(r => r.ToString())); }

        [STAThread]
        public static int Main(string[] args)
        {
            var host = new Host();
            string model = null, assembly = null, command = null, message = "";
            bool save = false;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--addin": host.LoadManifest(args[++i]); break;
                    case "--app": host.AddApplication(args[i + 1], args[i + 2]); i += 2; break;
                    case "--model": model = args[++i]; break;
                    case "--assembly": assembly = args[++i]; break;
                    case "--command": command = args[++i]; break;
                    case "--message": message = args[++i]; break;
                    case "--save": save = true; break;
                    default:
                        Console.Error.WriteLine("usage: RevitHost [--addin FILE.addin]... [--app ASSEMBLY CLASS]... [--model MODEL.rvt] [--assembly ASSEMBLY] [--command CLASS] [--message TEXT] [--save]");
                        return 2;
                }
            }
            host.Startup();
            host.Out.WriteLine("Ribbon:" + Environment.NewLine + host.Ribbon());
            Document doc = null;
            if (model != null)
            {
                doc = host.Open(model);
                host.Out.WriteLine("Opened " + doc.PathName);
            }
            int code = 0;
            if (command != null)
            {
                Result r;
                try { r = host.Run(assembly, command, ref message); }
                catch (Exception e) { host.Out.WriteLine(e); r = Result.Failed; }
                host.Out.WriteLine("Command " + command + ": " + r);
                host.Out.WriteLine("Message: " + message);
                code = r == Result.Failed ? 1 : 0;
            }
            if (doc != null)
            {
                host.Out.WriteLine("Model " + doc.PathName + ":" + Environment.NewLine + Describe(doc));
                if (save) { doc.Save(new Autodesk.Revit.DB.SaveOptions()); host.Out.WriteLine("Saved " + doc.PathName); }
            }
            host.Shutdown();
            return code;
        }
    }
}
