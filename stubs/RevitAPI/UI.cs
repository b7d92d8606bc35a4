// Plain stand-in for Autodesk Revit 2019's API (RevitAPIUI), not Autodesk's code: commands,
// documents in the UI, dialogs and the ribbon, which is only recorded for the host to print.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public enum Result { Failed = -1, Succeeded = 0, Cancelled = 1 }

    public interface IExternalCommand
    {
        Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements);
    }

    public interface IExternalApplication
    {
        Result OnStartup(UIControlledApplication application);
        Result OnShutdown(UIControlledApplication application);
    }

    public class ExternalCommandData
    {
        internal ExternalCommandData(UIApplication app) { Application = app; }
        public UIApplication Application { get; }
    }

    public class UIApplication
    {
        private readonly ApplicationServices.Application app;
        public UIApplication(ApplicationServices.Application application) { app = application; }
        public ApplicationServices.Application Application { get { return app; } }
        public UIDocument ActiveUIDocument { get { return app.ActiveDocument == null ? null : new UIDocument(app.ActiveDocument); } }
        /// <summary>
        /// The id is only recorded, and the host prints it after the command; Revit runs the posted
        /// command once the external command has returned.
        /// </summary>
        public void PostCommand(RevitCommandId commandId) { app.Posted.Add(commandId); }

        public UIDocument OpenAndActivateDocument(ModelPath modelPath, OpenOptions openOptions, bool detachAndPrompt)
        {
            return new UIDocument(app.OpenAndActivate(ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath), openOptions.DetachFromCentralOption != DetachFromCentralOption.DoNotDetach));
        }

        public event EventHandler<Events.DialogBoxShowingEventArgs> DialogBoxShowing
        {
            add { app.DialogBoxShowing += value; }
            remove { app.DialogBoxShowing -= value; }
        }
    }

    public class UIDocument
    {
        internal UIDocument(Document d) { Document = d; }
        public Document Document { get; }
        public Selection.Selection Selection { get { return new Selection.Selection(Document); } }

        public View ActiveView
        {
            get { return Document.ActiveView; }
            set
            {
                if (value.Document != Document || Document.inTransaction) throw new InvalidOperationException("The view can't be activated.");
                Document.info.Set("@activeview", value.Id.ToString());
            }
        }
    }

    public enum TaskDialogResult { None, Ok, Cancel, Retry, Yes, No, Close }

    public class TaskDialog
    {
        public static TaskDialogResult Show(string title, string mainInstruction)
        {
            System.Windows.Forms.MessageBox.Show(mainInstruction, title);
            return TaskDialogResult.Close;
        }
    }

    public enum PostableCommand { }

    public class RevitCommandId
    {
        private RevitCommandId(int id) { Id = id; }
        public int Id { get; }
        public static RevitCommandId LookupPostableCommandId(PostableCommand postableCommand) { return new RevitCommandId((int)postableCommand); }
    }

    public enum ContextualHelpType { Url, ChmFile, Context, ContextId }

    public class ContextualHelp
    {
        /// <summary>
        /// The help type is ignored here; Revit uses it to decide how the path is read (as a URL, a
        /// CHM file or a context id).
        /// </summary>
        public ContextualHelp(ContextualHelpType helpType, string helpPath) { HelpPath = helpPath; }
        public string HelpPath { get; }

        /// <summary>Revit shows the page in the browser; here the host's output notes it.</summary>
        public void Launch()
        {
            Console.WriteLine("Help page: " + HelpPath + (System.IO.File.Exists(HelpPath) ? "" : " (not found)"));
        }
    }

    public class UIControlledApplication
    {
        internal readonly List<KeyValuePair<string, RibbonPanel>> Panels = new List<KeyValuePair<string, RibbonPanel>>();
        internal readonly List<string> Tabs = new List<string>();
        internal UIControlledApplication(ApplicationServices.Application app) { ControlledApplication = app.Controlled; }
        public ApplicationServices.ControlledApplication ControlledApplication { get; }

        public void CreateRibbonTab(string tabName)
        {
            if (Tabs.Contains(tabName)) throw new ArgumentException("Tab " + tabName + " already exists.");
            Tabs.Add(tabName);
        }

        /// <summary>
        /// Panel names are not checked for duplicates here, unlike Revit, which throws when the tab
        /// already has a panel of that name.
        /// </summary>
        public RibbonPanel CreateRibbonPanel(string tabName, string panelName)
        {
            if (!Tabs.Contains(tabName)) throw new ArgumentException("Tab " + tabName + " does not exist.");
            var p = new RibbonPanel(panelName);
            Panels.Add(new KeyValuePair<string, RibbonPanel>(tabName, p));
            return p;
        }
    }

    public class RibbonPanel
    {
        internal readonly List<RibbonItem> Items = new List<RibbonItem>();
        internal RibbonPanel(string name) { Name = name; }
        public string Name { get; }
        public RibbonItem AddItem(RibbonItemData itemData) { var i = RibbonItem.From(itemData); Items.Add(i); return i; }
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2) { return new[] { AddItem(item1), AddItem(item2) }; }
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2, RibbonItemData item3) { return new[] { AddItem(item1), AddItem(item2), AddItem(item3) }; }
    }

    public class RibbonItemData
    {
        internal ContextualHelp Help;
        internal RibbonItemData(string name, string text) { Name = name; Text = text; }
        public string Name { get; }
        public string Text { get; set; }
        public string ToolTip { get; set; }
        public void SetContextualHelp(ContextualHelp help) { Help = help; }
    }

    /// <summary>Images are kept as given (WPF image sources in Revit).</summary>
    public class ButtonData : RibbonItemData
    {
        internal ButtonData(string name, string text) : base(name, text) { }
        public object Image { get; set; }
        public object LargeImage { get; set; }
    }

    public class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text) { AssemblyName = assemblyName; ClassName = className; }
        public string AssemblyName { get; }
        public string ClassName { get; }
    }

    public class PulldownButtonData : ButtonData
    {
        public PulldownButtonData(string name, string text) : base(name, text) { }
    }

    public class RibbonItem
    {
        internal RibbonItemData Data;
        internal ContextualHelp Help;

        internal static RibbonItem From(RibbonItemData d)
        {
            RibbonItem i = d is PushButtonData ? new PushButton() : d is PulldownButtonData ? (RibbonItem)new PulldownButton() : new RibbonItem();
            i.Data = d;
            i.ToolTip = d.ToolTip;
            i.Help = d.Help;
            if (i is RibbonButton b && d is ButtonData bd) { b.Image = bd.Image; b.LargeImage = bd.LargeImage; }
            return i;
        }

        public string Name { get { return Data.Name; } }
        public string ItemText { get { return Data.Text; } }
        public string ToolTip { get; set; }
        public string LongDescription { get; set; }
        public void SetContextualHelp(ContextualHelp help) { Help = help; }

        internal virtual string Describe()
        {
            var p = Data as PushButtonData;
            return Name + " \"" + ItemText.Replace("\n", " ") + "\"" + (p != null ? " -> " + p.ClassName + " in " + System.IO.Path.GetFileName(p.AssemblyName) : "");
        }
    }

    public class RibbonButton : RibbonItem
    {
        public object Image { get; set; }
        public object LargeImage { get; set; }
    }

    public class PushButton : RibbonButton { }

    public class PulldownButton : RibbonButton
    {
        internal readonly List<PushButton> Buttons = new List<PushButton>();
        public PushButton AddPushButton(PushButtonData buttonData) { var b = (PushButton)From(buttonData); Buttons.Add(b); return b; }
        internal override string Describe() { return base.Describe() + string.Concat(Buttons.Select(b => "\n      " + b.Describe())); }
    }
}

namespace Autodesk.Revit.UI.Selection
{
    public class Selection
    {
        private readonly Document doc;
        internal Selection(Document d) { doc = d; }
        /// <summary>The ids listed as "@selection" on the model's Document line; the object is a List.</summary>
        public ICollection<ElementId> GetElementIds() { return new List<ElementId>(doc.Selection); }
    }
}

namespace Autodesk.Revit.UI.Events
{
    public class DialogBoxShowingEventArgs : EventArgs
    {
        internal bool Answered;
        internal DialogBoxShowingEventArgs(string dialogId) { DialogId = dialogId; }
        public string DialogId { get; }
        /// <summary>
        /// The result code is ignored and true is always returned; in Revit the code becomes the
        /// answer given to the dialog.
        /// </summary>
        public bool OverrideResult(int resultCode) { Answered = true; return true; }
    }

    public class TaskDialogShowingEventArgs : DialogBoxShowingEventArgs
    {
        internal TaskDialogShowingEventArgs(string dialogId, string message) : base(dialogId) { Message = message; }
        public string Message { get; }
    }
}
