using System;
using System.IO;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Get Updates button: extracts and starts the web updater now, as the update check at shutdown
    /// does when the user agrees to update.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class ManualUpdatesCheck : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            string UpdatesFolderPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + "\\RFTools Files\\Updates\\";
            Directory.CreateDirectory(UpdatesFolderPath);
            GARRILORRibbon.StartWebUpdater(UpdatesFolderPath);
            return Result.Succeeded;
        }
    }

    /// <summary>
    /// Documentation button: opens the help page that the ribbon's buttons give as their contextual help.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class DocumentationOpen : IExternalCommand
    {
        public Result Execute(ExternalCommandData commandData, ref string message, ElementSet elements)
        {
            string HelpPath = typeof(GARRILORRibbon).Assembly.Location.Replace("2019Ribbon.dll", "Help/ZenvarexToolsForRevit2019Help.htm");
            new ContextualHelp(ContextualHelpType.Url, HelpPath).Launch();
            return Result.Succeeded;
        }
    }
}
