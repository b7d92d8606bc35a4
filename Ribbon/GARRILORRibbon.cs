/*
 * Builds this add-in's ribbon tab at host startup from per-user ini settings, watches each opened
 * document for changed Excel sources, and checks for component updates when the host shuts down.
 * OnStartup first removes the settings file and per-user manifest left behind once the install
 * manager's own manifest is gone. Otherwise CreateGARRILORRibbon reads RFSettings.ini, or a
 * network copy it points to, and adds buttons whose command classes load from a separate library,
 * normally 2019Bridge.dll beside this one. OnOpen asks CheckIfUpdatedExcelFilesExist, which reads
 * a tab-separated list located by GetDraftXLFilePath, and can then run a command from
 * 2019Addins.dll by reflection. OnShutdown compares versions from a downloaded ini with the
 * locally recorded ones, or on one user domain runs CheckRibbonUpdates against a network share,
 * and may launch an external updater. Every ini involved uses lines of the form [Key]=Value, read
 * by ReadValueFromIni.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Windows.Forms;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using System.Drawing;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB.ExtensibleStorage;
using System.Text;

using System.Windows.Interop;

using Microsoft.VisualBasic;
using System.Reflection;
using System.Linq;
using Ribbon;

namespace Revit.GARRILOR
{
    /// <summary>
    /// Registered with the host as an external application: the host calls OnStartup once when it
    /// starts and OnShutdown once when it closes. The class has no instance fields; the only state
    /// it shares is the static folder paths below, read from the current user's environment when
    /// the type is first used.
    /// </summary>
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class GARRILORRibbon : IExternalApplication
    {

        /// <summary>
        /// Year of the supported host release. It is built into file names, ini keys such as
        /// 2019Ribbon and the downloaded ini name, and CreateGARRILORRibbon compares it with the
        /// running host's VersionNumber, building no ribbon on a mismatch.
        /// </summary>
        const string VersionYear = "2019";
        /// <summary>
        /// Roaming application data of the current user; the per-user add-in manifest and the
        /// installed bundle folder sit under it.
        /// </summary>
        private static string UserAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        /// <summary>
        /// Machine-wide application data; OnStartup looks here for the install manager's own
        /// manifest.
        /// </summary>
        private static string AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        /// <summary>
        /// The user's Documents folder, parent of RFTools Files, which holds RFSettings.ini and the
        /// Updates folder.
        /// </summary>
        private static string MyDocsPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

        #region ActiveWindow

        //Get current Revit or other window title
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern IntPtr GetForegroundWindow();

        /// <summary>
        /// Copies at most count minus one characters of the window title into text and returns the
        /// number copied, which is zero for an empty title or a failed call.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        private static extern int GetWindowText(IntPtr hWnd, System.Text.StringBuilder text, int count);

        /// <summary>
        /// Return the title of current active window
        /// </summary>
        /// <returns></returns>
        private string GetActiveWindowTitle()
        {
            IntPtr hWnd = System.IntPtr.Zero;
            // A 256-character buffer caps the title at 255 characters plus the terminating null,
            // so a longer title comes back cut short.
            System.Text.StringBuilder sb = new System.Text.StringBuilder(256);
            hWnd = GetForegroundWindow();

            if (GetWindowText(hWnd, sb, 256) > 0)
            {
                return sb.ToString();
            }
            // A zero return, for no title or a failed call, gives null rather than an empty
            // string.
            return null;
        }
        #endregion
        //Called at startup
        public Result OnStartup(UIControlledApplication application)
        {
            // Everything in this block, ribbon creation included, is caught below, so a failure
            // shows the full exception text and reports Failed to the host.
            try
            {
                //Remove RF Tools settings and addin if the install manager created them but has since been removed
                string RFToolsInstallManagerAddInFilePath2019 = AppDataPath + "\\Autodesk\\ApplicationPlugins\\ZenvaRexToolsInstallManager2019.bundle" + "\\" + "ZenvaRexToolsInstallManager2019.addin";
                string RFToolsCU2019SettingsFilePath = MyDocsPath + "\\RFTools Files\\" + "RFSettings.ini";

                // The install manager's first-install branch writes
                // CreatedByInstallManager2019=True into this settings file. If the install
                // manager's manifest is now gone from the machine folder, the tools it installed
                // are treated as orphaned: the settings file and the per-user manifest are deleted
                // and no ribbon is built in this session. The compare is exact, so a missing
                // settings file, a missing key or a value such as true in lower case all lead to
                // ribbon creation instead.
                if (File.Exists(RFToolsInstallManagerAddInFilePath2019) == false && ReadValueFromIni("CreatedByInstallManager2019", RFToolsCU2019SettingsFilePath) == "True")
                {
                    //Delete RFTools settings ini and addin
                    try
                    {
                        // The settings file is deleted first; if that throws, the manifest delete
                        // below is skipped and the whole check repeats at the next start.
                        File.Delete(RFToolsCU2019SettingsFilePath);

                        // Same per-user manifest path that the install manager writes and checks
                        // for. File.Delete does not throw when the file is already absent.
                        string RFToolsCU2019AddInFilePath = UserAppDataPath + "\\Autodesk\\Revit\\Addins\\2019" + "\\" + "ZenvarexToolsForRevit2019" + ".addin";
                        File.Delete(RFToolsCU2019AddInFilePath);
                    }
                    catch (Exception)
                    {

                    }
                }

                else
                {
                    //Create the GARRILOR ribbon
                    CreateGARRILORRibbon(application);
                }

                //Register for Revit's OnOpen event 
                ControlledApplication ctrlApp = application.ControlledApplication;
                // The document-open handler is attached whether or not the ribbon was built, so
                // the Excel check in OnOpen also runs in the session in which the orphaned files
                // were just removed.
                if (null != ctrlApp)
                {
                    ctrlApp.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(this.OnOpen);
                }

                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // ex.ToString() includes the exception type and stack trace, so this message can
                // be long.
                System.Windows.Forms.MessageBox.Show(ex.ToString(), "Ribbon");
                return Result.Failed;
            }
        }

        /// <summary>
        /// Runs after every document opened in the session, since DocumentOpened is raised for each
        /// one, including documents opened by other add-ins.
        /// </summary>
        public void OnOpen(object obj, DocumentOpenedEventArgs args)
        {
            // The sender of this event is the Application; it is wrapped in a new UIApplication
            // only so it can be passed to the command invoked below.
            Autodesk.Revit.ApplicationServices.Application app = obj as Autodesk.Revit.ApplicationServices.Application;
            Autodesk.Revit.UI.UIApplication uiApp = new Autodesk.Revit.UI.UIApplication(app);

            Autodesk.Revit.DB.Document docTest = args.Document;

            // True when at least one listed Excel source is missing or was written after it was
            // last imported; the prompt below is therefore shown at most once per opened document.
            bool ReadyForDXL = CheckIfUpdatedExcelFilesExist(docTest);

            if (ReadyForDXL)
            {
                DialogResult dialogResultExcelCheck = System.Windows.Forms.MessageBox.Show("One or more Excel files has been updated since last imported.  Would you like to open DraftXL to review?", "DraftXL: Updated Excel Files Found", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);

                if (dialogResultExcelCheck == DialogResult.Yes)
                {
                    string TypeString1 = "Revit.GARRILOR.DXL";

                    // The companion library is found by swapping this assembly's file name inside
                    // its own location, so both files must sit in the same folder.
                    // Assembly.LoadFrom hands back the already loaded assembly when the same path
                    // was loaded before, so repeated opens reuse it.
                    string Path2019Addins = typeof(GARRILORRibbon).Assembly.Location.Replace("2019Ribbon.dll", "2019Addins.dll");

                    Assembly dllAssembly2019Addins = Assembly.LoadFrom(@Path2019Addins);
                    // CreateInstance uses the type's public parameterless constructor and returns
                    // null when no type of that full name exists in the library.
                    Object dllInstance2019Addins = dllAssembly2019Addins.CreateInstance(TypeString1);

                    // Late binding by name means a rename of DXL or ExecuteOnStartup in the other
                    // library shows up only here, at run time. The method receives the
                    // UIApplication as its single argument.
                    dllInstance2019Addins.GetType().InvokeMember("ExecuteOnStartup", System.Reflection.BindingFlags.InvokeMethod, null, dllInstance2019Addins, new object[] { uiApp });
                }
            }
        }

        /// <summary>
        /// Returns true on the first listed file that is missing or newer than its recorded import
        /// time, and false when the list cannot be found or every entry checks out.
        /// </summary>
        public bool CheckIfUpdatedExcelFilesExist(Document MyDoc)
        {
            //Check for updated Excel files
            string FilePathToRead = GetDraftXLFilePath(MyDoc);
            // GetDraftXLFilePath returns an empty string, not null, when no folder was found; both
            // cases mean there is nothing to check.
            if (FilePathToRead == null)
            {
                return false;
            }
            else if (FilePathToRead == "")
            {
                return false;
            }
            if (File.Exists(FilePathToRead))
            {
                // Each line is tab-separated: column 0 holds the Excel file path and column 4 a
                // timestamp in the form year_month_day_hour_minute_second. The columns between
                // them are not read here.
                string[] Filelines = System.IO.File.ReadAllLines(FilePathToRead);

                //Figure out updated files
                foreach (string line in Filelines)
                {
                    string[] ParamArray = line.Split(new char[] { '\t' });
                    string FilePath = ParamArray[0];
                    string DateString = "";
                    try
                    {
                        // A line with fewer than five columns leaves DateString empty; the date
                        // parsing below then fails inside its own try and the line is skipped,
                        // unless the file itself is missing.
                        DateString = ParamArray[4];
                    }
                    catch (Exception)
                    {

                    }

                    string FilePathFixed = FilePath;

                    // A path stored relative to the user profile begins with the literal token
                    // %UserProfile%, which is replaced with this user's profile folder; a path
                    // that only has the token further in is left as is.
                    if (FilePath.StartsWith("%UserProfile%"))
                    {
                        string UserProfilePath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
                        FilePathFixed = FilePath.Replace("%UserProfile%", UserProfilePath);
                    }

                    //Report if it doesn't exist
                    if (File.Exists(FilePathFixed) == false)
                    {
                        // A source that no longer exists counts as changed. A blank line also ends
                        // here, because its path is empty and File.Exists reports false for it.
                        return true;
                    }
                    else
                    {
                        try
                        {
                            FileInfo MyFileInfo = new FileInfo(FilePathFixed);
                            DateTime myDTLastWrite = MyFileInfo.LastWriteTime;

                            // The timestamp splits on underscores into six numeric parts.
                            // Convert.ToInt32 or the DateTime constructor throws on a non-number
                            // or an out-of-range part, and the catch below then skips the line.
                            string[] DateParam = DateString.Split(new char[] { '_' });

                            string DYear = DateParam[0];
                            string DMonth = DateParam[1];
                            string DDay = DateParam[2];

                            string DHour = DateParam[3];
                            string DMinute = DateParam[4];
                            string DSecond = DateParam[5];

                            // DateTime.Compare looks at ticks only and ignores Kind, so the
                            // recorded value must be written in local time to match LastWriteTime,
                            // which is local.
                            DateTime LastOpenedtime = new DateTime(Convert.ToInt32(DYear), Convert.ToInt32(DMonth), Convert.ToInt32(DDay), Convert.ToInt32(DHour), Convert.ToInt32(DMinute), Convert.ToInt32(DSecond));

                            // Compare gives -1 when the recorded import time is earlier than the
                            // file's last write, meaning the file changed after import. Example:
                            // recorded 14:30:00 against a write at 14:30:05 gives -1 and true;
                            // against a write at 14:29:59 it gives 1 and the loop goes on. The
                            // recorded time holds whole seconds while LastWriteTime keeps
                            // fractions, so a write later within the recorded second still counts
                            // as newer.
                            int value = DateTime.Compare(LastOpenedtime, myDTLastWrite);

                            switch (value)
                            {
                                case -1:
                                    //Old
                                    return true;
                                // A recorded time at or after the last write means the import is
                                // current, so the loop moves on to the next line.
                                case 1:
                                    //New
                                    break;
                                case 0:
                                    //Same
                                    break;
                                default:
                                    break;
                            }
                        }
                        catch (Exception)
                        {

                        }
                    }

                }

            }
            else
            {
                // No list file at the computed path means nothing was imported for this model, so
                // there is nothing to report.
                return false;
            }

            return false;
        }

        #region GetDXLFilePath

        /// <summary>
        /// Returns the full path of the per-model list file DraftXLProjectFiles_&lt;model
        /// name&gt;.txt, or an empty string when its folder does not exist. The folder is the
        /// model's own folder unless the project information carries a folder path in extensible
        /// storage, which then takes its place.
        /// </summary>
        private string GetDraftXLFilePath(Document MyDoc)
        {
            string FilesDirectory;
            //WORKSHARING - CHANGE PATHNAME
            string SharedCentralName = null;
            // For a workshared model the central model's path is used, so every local copy of one
            // central model resolves to the same list file.
            if (MyDoc.IsWorkshared)
            {
                ModelPath modelPath = MyDoc.GetWorksharingCentralModelPath();
                if (modelPath != null) SharedCentralName = ModelPathUtils.ConvertModelPathToUserVisiblePath(modelPath);
            }

            string PathName = MyDoc.PathName;
            string PathNameToUse = "";
            // PathName is the path of the document as opened; it is the fallback when the model is
            // not workshared or has no central path.
            if (SharedCentralName != null) PathNameToUse = SharedCentralName; else PathNameToUse = PathName;

            //Get Excel files folder
            string FileName = Path.GetFileName(PathNameToUse);
            // Drops the last four characters, the extension with its dot. Example: Tower.rvt
            // becomes Tower, giving DraftXLProjectFiles_Tower.txt. A name of four characters or
            // fewer is kept whole.
            if (FileName.Length > 4)
            {
                FileName = FileName.Substring(0, FileName.Length - 4);
            }

            FilesDirectory = Path.GetDirectoryName(PathNameToUse);

            // Strings.Right returns the last character, so a backslash is appended only when
            // missing; the list file name is later concatenated directly onto this folder.
            if (Strings.Right(FilesDirectory, 1) != "\\") FilesDirectory = FilesDirectory + "\\";

            //Figure out Project folder for RF Tools Files (if not local)
            string RFSharedFilesDirPath = "";


            // The schema is defined in code with a fixed GUID, one string field RFSharedFilesPath
            // and the schema name RFProjects. Any failure while building or reading it is
            // swallowed, and the folder derived from the model path stays in use.
            try
            {

                // Variable name : schema name usually no spaces 
                SchemaBuilder schemaBuilder = new SchemaBuilder(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"));

                // set read and write access, which addin will have read and write access
                schemaBuilder.SetReadAccessLevel(AccessLevel.Public);
                // Read access is public, so any add-in can read the stored folder, while write
                // access is limited to the owning application.
                schemaBuilder.SetWriteAccessLevel(AccessLevel.Application);

                schemaBuilder.SetVendorId("RUSH");

                // create a field to store data
                FieldBuilder fieldBuilder = schemaBuilder.AddSimpleField("RFSharedFilesPath", typeof(string));

                // After the name is set, Schema.Lookup below reuses a schema with this GUID
                // already registered in the session and finishes this builder only when none
                // exists, because a second schema with the same GUID cannot be finished.
                schemaBuilder.SetSchemaName("RFProjects");

                // finish building the schema 
                Schema schema = Schema.Lookup(new Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD")) ?? schemaBuilder.Finish();

                Autodesk.Revit.DB.ExtensibleStorage.Entity entity = new Autodesk.Revit.DB.ExtensibleStorage.Entity(schema);

                // The semantic, or data content, to be placed in the field is a single name (type string). The field can be accessed using the RFSharedFilesPath function.
                Field fieldRFSharedFilesPath = schema.GetField("RFSharedFilesPath");

                //Check for ini value on project to select folder
                Entity getProjectInformationSchemaEntity = MyDoc.ProjectInformation.GetEntity(schema);

                // GetEntity gives back an invalid entity rather than null when nothing is stored;
                // the checks here and the catch around Get keep such an entity from changing the
                // folder.
                if (getProjectInformationSchemaEntity != null)
                {
                    if (getProjectInformationSchemaEntity.Schema != null)
                    {
                        //makes sure the field contains some string
                        try
                        {
                            // A stored path replaces the model folder and, like entries in the
                            // list file, may start with %UserProfile%.
                            RFSharedFilesDirPath = getProjectInformationSchemaEntity.Get<string>(fieldRFSharedFilesPath);
                            if (RFSharedFilesDirPath.StartsWith("%UserProfile%"))
                            {
                                string UserProfilePath = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);
                                RFSharedFilesDirPath = RFSharedFilesDirPath.Replace("%UserProfile%", UserProfilePath);
                            }
                            FilesDirectory = RFSharedFilesDirPath;
                            if (Strings.Right(FilesDirectory, 1) != "\\") FilesDirectory = FilesDirectory + "\\";
                        }
                        catch (Exception)
                        {
                            //Do Nothing
                        }

                    }

                }
            }
            catch (Exception)
            {

            }

            if (RFSharedFilesDirPath == null) RFSharedFilesDirPath = "";

            if (RFSharedFilesDirPath == "")
            {
                if (Directory.Exists(FilesDirectory) == false)
                {
                    return "";
                }
            }

            //Check if Files Folder exists
            if (Directory.Exists(FilesDirectory) == false)
            {
                // A missing folder yields an empty string, which CheckIfUpdatedExcelFilesExist
                // treats as no list.
                return "";
            }
            else
            {
                //DXL Option enabled
                string DraftXLFilePath = FilesDirectory + "DraftXLProjectFiles_" + FileName + ".txt";
                // Whether the list file itself exists is not checked here;
                // CheckIfUpdatedExcelFilesExist does that before reading it.
                return DraftXLFilePath;
            }
        }

        #endregion
        //Called at exit of Revit
        public Result OnShutdown(UIControlledApplication application)
        {
            //If on Garnetra network - Check for Garnetra ini file path with updates
            if (Environment.UserDomainName.ToUpper().Contains("GARNETRA2"))
            {
                // When the user domain name, in upper case, contains a fixed text, updates come
                // from a network share through CheckRibbonUpdates instead of the web check below,
                // and no prompt is shown at shutdown.
                CheckRibbonUpdates();

            }
            else
            {
                string personalFolder = null;
                personalFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

                //Installed versions
                string LocalXfmrVersion = null;
                string LocalAddInsVersion = null;
                string LocalBridgeVersion = null;
                string LocalFormGraphVersion = null;
                string LocalRibbonVersion = null;

                //Available versions
                string WebXfmrVersion = null;
                string WebAddInsVersion = null;
                string WebBridgeVersion = null;
                string WebFormGraphVersion = null;
                string WebRibbonVersion = null;

                //Create Revit User Settings Directory
                string UpdatesFolderPath = null;
                // RFTools Files\Updates under Documents holds both the local version record and
                // the downloaded web ini; CreateDirectory does nothing when the folder already
                // exists.
                UpdatesFolderPath = personalFolder + "\\RFTools Files\\Updates\\";
                Directory.CreateDirectory(UpdatesFolderPath);

                //Retrieve Version from Update ini
                string LocalIniPath = null;
                // Updates2019.ini is the record the install manager adds to after replacing a
                // library, one [2019<component>]=<version> line per component it replaced.
                LocalIniPath = UpdatesFolderPath + "Updates" + VersionYear + ".ini";

                //Check if INI file exists already
                if (File.Exists(LocalIniPath))
                {
                    //Reads current INI set
                    LocalXfmrVersion = ReadValueFromIni(VersionYear + "ParameterXfmr", LocalIniPath);
                    // A component that was never replaced has no key, and the read returns an
                    // empty string, which is then what CompareVersions receives as the local
                    // version.
                    LocalAddInsVersion = ReadValueFromIni(VersionYear + "AddIns", LocalIniPath);
                    LocalBridgeVersion = ReadValueFromIni(VersionYear + "Bridge", LocalIniPath);
                    LocalFormGraphVersion = ReadValueFromIni(VersionYear + "FormGraph", LocalIniPath);
                    LocalRibbonVersion = ReadValueFromIni(VersionYear + "Ribbon", LocalIniPath);
                }
                else
                {
                    //Create ini file if does not exist with version
                    FileRoutines.CreateNewUpdateIni();

                    //Read new ini
                    LocalXfmrVersion = ReadValueFromIni(VersionYear + "ParameterXfmr", LocalIniPath);
                    LocalAddInsVersion = ReadValueFromIni(VersionYear + "AddIns", LocalIniPath);
                    LocalBridgeVersion = ReadValueFromIni(VersionYear + "Bridge", LocalIniPath);
                    LocalFormGraphVersion = ReadValueFromIni(VersionYear + "FormGraph", LocalIniPath);
                    LocalRibbonVersion = ReadValueFromIni(VersionYear + "Ribbon", LocalIniPath);
                }

                //Check for Web Updater
                string WebIniPath = null;
                // The web ini is downloaded over the previous copy at this path each time and uses
                // the same [Key]=Value lines as the local record.
                WebIniPath = UpdatesFolderPath + "WebUpdates" + VersionYear + ".ini";

                //Web file gives year of version, year of update, name, which version (file name)

                //First try read in INI Setting
                try
                {
                    // The WebClient is disposed after the download; it uses the system's default
                    // proxy, given the current user's default credentials for a proxy that asks
                    // for them. Any failure, offline or otherwise, is ignored.
                    using (System.Net.WebClient client = new System.Net.WebClient())
                    {
                        client.Proxy = System.Net.WebRequest.DefaultWebProxy;
                        client.Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials;
                        client.DownloadFile("https://www.zenvarexprojects.com/updates/WebUpdates" + VersionYear + ".ini", WebIniPath);
                    }

                }
                catch (Exception)
                {

                }

                //Check for User Settings file
                string versionString = "Temp";

                // A failed download leaves any earlier web ini in place, so the versions read here
                // may come from the last successful download rather than from this shutdown.
                if (File.Exists(WebIniPath))
                {
                    //Get versions from web file
                    WebXfmrVersion = ReadValueFromIni(VersionYear + "ParameterXfmr", WebIniPath);
                    WebAddInsVersion = ReadValueFromIni(VersionYear + "AddIns", WebIniPath);
                    WebBridgeVersion = ReadValueFromIni(VersionYear + "Bridge", WebIniPath);
                    WebFormGraphVersion = ReadValueFromIni(VersionYear + "FormGraph", WebIniPath);
                    WebRibbonVersion = ReadValueFromIni(VersionYear + "Ribbon", WebIniPath);

                    //Create version temp which includes versions
                    versionString = WebXfmrVersion + WebAddInsVersion + WebBridgeVersion + WebFormGraphVersion + WebRibbonVersion;

                }
                else
                {
                    //Give example version
                    WebXfmrVersion = "2.0.0.12";
                    // With no web file the web versions fall back to the same numbers the install
                    // manager embeds, so only a component whose recorded version compares lower
                    // can be offered, and versionString keeps the value Temp.
                    WebAddInsVersion = "2.0.0.12";
                    WebBridgeVersion = "2.0.0.04";
                    WebFormGraphVersion = "1.0.0.01";
                    WebRibbonVersion = "2.0.0.04";
                }

                //Read settings ini
                string SettingsIniPath = personalFolder + "\\RFTools Files\\" + "RFSettings.ini";

                // The skip value is read from the local settings file, not from a network settings
                // file; an absent file or key gives an empty string.
                string VersionToSkip = ReadValueFromIni(VersionYear + "UpdateVersionToSkip", SettingsIniPath);

                //If it's the skip version - no reason to continue
                if (versionString == VersionToSkip)
                {
                    // A skip stored while offline holds Temp, so later shutdowns without a web
                    // file also stop here. A web file with none of the five keys joins to an empty
                    // string and matches an absent skip entry the same way.
                    return Result.Succeeded;
                }

                //For newer versions - Use array
                string[] filesToUpdate = null;

                const int Size = 1;
                // filesToUpdate grows to exactly put entries as newer components are found; put is
                // the count on which the decision to prompt rests.
                Array.Resize(ref filesToUpdate, Size);

                int put = 0;

                //SEE IF FILES ARE NEWER

                //ParameterTransformer
                if (FileRoutines.CompareVersions(WebXfmrVersion, LocalXfmrVersion) > 0)
                {
                    Array.Resize(ref filesToUpdate, put + 1);
                    filesToUpdate[put] = VersionYear + "ParameterXfmr" + ".dll";
                    put++;
                }

                //AddIns
                if (FileRoutines.CompareVersions(WebAddInsVersion, LocalAddInsVersion) > 0)
                {
                    Array.Resize(ref filesToUpdate, put + 1);
                    filesToUpdate[put] = VersionYear + "AddIns" + ".dll";
                    put++;
                }

                //Bridge
                if (FileRoutines.CompareVersions(WebBridgeVersion, LocalBridgeVersion) > 0)
                {
                    Array.Resize(ref filesToUpdate, put + 1);
                    filesToUpdate[put] = VersionYear + "Bridge" + ".dll";
                    put++;
                }

                //Formgraph
                if (FileRoutines.CompareVersions(WebFormGraphVersion, LocalFormGraphVersion) > 0)
                {
                    Array.Resize(ref filesToUpdate, put + 1);
                    filesToUpdate[put] = VersionYear + "FormGraph" + ".dll";
                    put++;
                }

                //Ribbon
                if (FileRoutines.CompareVersions(WebRibbonVersion, LocalRibbonVersion) > 0)
                {
                    Array.Resize(ref filesToUpdate, put + 1);
                    filesToUpdate[put] = VersionYear + "Ribbon" + ".dll";
                    put++;
                }

                // Nothing newer means no prompt at all.
                if (put == 0)
                {
                    return Result.Succeeded;
                }

                DialogResult dialogResultUpdateExit = System.Windows.Forms.MessageBox.Show("New features for ZenvaRex Tools for Revit are now available.  Would you like to update now?" + "\n\n" + "Release notes are available using the documentation button or on www.zenvarexprojects.com", "RF Tools Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);

                // Yes starts the external updater, and this method does not wait for it, so the
                // host carries on closing while it runs.
                if (dialogResultUpdateExit == DialogResult.Yes)
                {
                    //Extract the embedded web updater and start it

                    StartWebUpdater(UpdatesFolderPath);

                }
                else
                {
                    //Offer skipping this version
                    DialogResult dialogResultSkip = System.Windows.Forms.MessageBox.Show("Would you like to skip this update?  You will not be reminded until a newer version is available.", "RF Tools Update", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1);

                    // Declining and then choosing to skip records the joined version string, so
                    // the prompt comes back only once the web file's versions change.
                    if (dialogResultSkip == DialogResult.Yes)
                    {
                        //Write to ini version being skipped
                        FileRoutines.WriteorCreateValueAndIni(SettingsIniPath, VersionYear + "UpdateVersionToSkip", versionString);
                        System.Windows.Forms.MessageBox.Show("Skipped.  Use the Get Updates button at any time to manually update.  You can also download the latest .exe installer from www.zenvarexprojects.com to receive the latest features.", "RF Tools Update Skipped");

                    }

                }
            }

            return Result.Succeeded;

        }

        /// <summary>
        /// Writes the embedded web updater (the _2019DaltaZa resource) as 2019RFToolsWebUpdtr.exe, in the
        /// updates folder or the temporary folder, and starts it.
        /// </summary>
        internal static void StartWebUpdater(string UpdatesFolderPath)
        {
            // Every failure, including one in a fallback write or the launch retry, ends in the
            // outer catch with no message.
            try
            {
                string WebUpdaterPath = UpdatesFolderPath + VersionYear + "RFToolsWebUpdtr" + ".exe";

                // A Documents folder on drive C is tried first with the temporary folder as
                // fallback; any other location, such as a Documents folder on another drive or a
                // network share, tries the temporary folder first and falls back to the updates
                // folder.
                if (WebUpdaterPath.Contains("C:"))
                {
                    try
                    {
                        // The embedded bytes overwrite any earlier copy of the updater. A copy
                        // that is still running is locked, which sends the write to the fallback
                        // location.
                        System.IO.File.WriteAllBytes(WebUpdaterPath, Ribbon.Properties.Resources._2019DaltaZa);
                    }
                    catch (Exception)
                    {

                        //Extract if not writable
                        WebUpdaterPath = Path.GetTempPath() + VersionYear + "RFToolsWebUpdtr" + ".exe";
                        System.IO.File.WriteAllBytes(WebUpdaterPath, Ribbon.Properties.Resources._2019DaltaZa);
                    }

                }
                else
                {

                    try
                    {
                        //Extract so that path does not cause issues
                        WebUpdaterPath = Path.GetTempPath() + VersionYear + "RFToolsWebUpdtr" + ".exe";
                        System.IO.File.WriteAllBytes(WebUpdaterPath, Ribbon.Properties.Resources._2019DaltaZa);
                    }
                    catch (Exception)
                    {

                        //If no write access, use your folder
                        WebUpdaterPath = UpdatesFolderPath + VersionYear + "RFToolsWebUpdtr" + ".exe";
                        System.IO.File.WriteAllBytes(WebUpdaterPath, Ribbon.Properties.Resources._2019DaltaZa);
                    }

                }

                //Start external updater process
                bool DisableVerbRun = false;

                System.Diagnostics.ProcessStartInfo startInfo = new System.Diagnostics.ProcessStartInfo();
                // With UseShellExecute the shell opens the file, which lets an executable that
                // asks for elevation show its prompt.
                startInfo.UseShellExecute = true;

                startInfo.FileName = WebUpdaterPath;
                
                // DisableVerbRun is false, so this block always runs.
                if (!DisableVerbRun)
                {
                    try
                    {
                        System.Diagnostics.Process.Start(startInfo);

                    }
                    catch (Exception)
                    {

                        // The retry sits outside any inner try, so its failure also lands in the
                        // outer catch.
                        startInfo.Verb = "";
                        System.Diagnostics.Process.Start(startInfo);
                    }
                }
            }
            catch (Exception)
            {

            }
        }

        #region Ribbon

        /// <summary>
        /// Builds the tab and its panels from the settings file. Button commands are named by class
        /// and loaded from RibbonFilePath, so which library runs them is decided here, once per
        /// session.
        /// </summary>
        private void CreateGARRILORRibbon(UIControlledApplication application)
        {
            // Help is a local .htm page in a Help folder beside the libraries, attached as
            // URL-type contextual help to the buttons below.
            string HelpPath = typeof(GARRILORRibbon).Assembly.Location.Replace("2019Ribbon.dll", "Help/ZenvarexToolsForRevit2019Help.htm");
            ContextualHelp helpForAddin = new ContextualHelp(ContextualHelpType.Url, HelpPath);

            // VersionNumber is the running host's release year as a string; any other release gets
            // a message and no tab, panels or buttons.
            if (application.ControlledApplication.VersionNumber != VersionYear)
            {
                System.Windows.Forms.MessageBox.Show("This version of Revit appears to be unsupported by this application.  Please contact the supplier if you feel you have received this in error.", "RFTools Version Exception");
            }
            else
            {
                //Garnetra Branding - Not Supported Currently
                bool isGarnetraVersion = false;

                //Remove documentation for Garnetra version
                bool RemoveDocumentation;
                // Both flags here are fixed: the branding flag above is false, so PanelName comes
                // from the settings, and RemoveDocumentation is false, so help is attached to
                // buttons and the Settings panel is built.
                RemoveDocumentation = false;

                string personalSettingsPath = null;
                personalSettingsPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

                string personalSettingsDirPath = null;
                personalSettingsDirPath = personalSettingsPath + "\\RFTools Files\\";

                //Create Revit User Settings Directory
                try
                {
                    // A failure to create the folder is ignored; the reads below then return empty
                    // strings and every tool falls back to shown.
                    Directory.CreateDirectory(personalSettingsDirPath);

                }
                catch (Exception)
                {

                }


                string settingsPath = personalSettingsDirPath + "RFSettings.ini";

                //Check for Network ini will not run if used for own path
                if (ReadValueFromIni("UseNetworkSettings", settingsPath).ToLower() == "true")
                {
                    // When UseNetworkSettings is true in any letter case, every later key is read
                    // from the file named by NetworkSettingsFilePath. If that key is empty, every
                    // read returns an empty string and all buttons fall back to shown.
                    settingsPath = ReadValueFromIni("NetworkSettingsFilePath", settingsPath);
                }

                //Get Name of Toolbar
                string toolbarName = ReadValueFromIni("ToolBarName", settingsPath);
                // A missing or empty ToolBarName gives the default tab name RF Tools.
                if (string.IsNullOrEmpty(toolbarName))
                {
                    toolbarName = "RF Tools";
                }

                //Get values of settings ini

                bool ShowButton_ParameterTransformer;

                // Each ShowButton_ key hides its tool only when its value is false in any letter
                // case; a missing file, a missing key or any other value shows the tool.
                // ReadValueFromIni returns an empty string rather than null, so ToLower always has
                // a value.
                if (ReadValueFromIni("ShowButton_ParameterTransformer", settingsPath).ToLower() == "false")
                {
                    ShowButton_ParameterTransformer = false;
                }
                else
                {
                    ShowButton_ParameterTransformer = true;
                }

                bool ShowButton_3DSections;

                if (ReadValueFromIni("ShowButton_3DSections", settingsPath).ToLower() == "false")
                {
                    ShowButton_3DSections = false;
                }
                else
                {
                    ShowButton_3DSections = true;
                }

                bool ShowButton_ParameterScheduler;

                if (ReadValueFromIni("ShowButton_ParameterScheduler", settingsPath).ToLower() == "false")
                {
                    ShowButton_ParameterScheduler = false;
                }
                else
                {
                    ShowButton_ParameterScheduler = true;
                }

                bool ShowButton_ProjectSetup;
                if (ReadValueFromIni("ShowButton_ProjectSetup", settingsPath).ToLower() == "false")
                {
                    ShowButton_ProjectSetup = false;
                }
                else
                {
                    ShowButton_ProjectSetup = true;
                }

                bool ShowButton_ParameterLinker;
                if (ReadValueFromIni("ShowButton_ParameterLinker", settingsPath).ToLower() == "false")
                {
                    ShowButton_ParameterLinker = false;
                }
                else
                {
                    ShowButton_ParameterLinker = true;
                }

                bool ShowButton_DraftXL;
                if (ReadValueFromIni("ShowButton_DraftXL", settingsPath).ToLower() == "false")
                {
                    ShowButton_DraftXL = false;
                }
                else
                {
                    ShowButton_DraftXL = true;
                }

                bool ShowButton_ElementTag;
                if (ReadValueFromIni("ShowButton_ElementTag", settingsPath).ToLower() == "false")
                {
                    ShowButton_ElementTag = false;
                }
                else
                {
                    ShowButton_ElementTag = true;
                }

                bool ShowButton_QuickClash;
                if (ReadValueFromIni("ShowButton_QuickClash", settingsPath).ToLower() == "false")
                {
                    ShowButton_QuickClash = false;
                }
                else
                {
                    ShowButton_QuickClash = true;
                }

                bool ShowButton_ProjectFolder;

                if (ReadValueFromIni("ShowButton_ProjectFolder", settingsPath).ToLower() == "false")
                {
                    ShowButton_ProjectFolder = false;
                }
                else
                {
                    ShowButton_ProjectFolder = true;
                }

                bool ShowButton_ExportRVTNWC;
                if (ReadValueFromIni("ShowButton_ExportRVTNWC", settingsPath).ToLower() == "false")
                {
                    ShowButton_ExportRVTNWC = false;
                }
                else
                {
                    ShowButton_ExportRVTNWC = true;
                }

                bool ShowButton_RayCastTools;
                if (ReadValueFromIni("ShowButton_RayCastTools", settingsPath).ToLower() == "false")
                {
                    ShowButton_RayCastTools = false;
                }
                else
                {
                    ShowButton_RayCastTools = true;
                }

                bool ShowButton_ZoomSelection;
                if (ReadValueFromIni("ShowButton_ZoomSelection", settingsPath).ToLower() == "false")
                {
                    ShowButton_ZoomSelection = false;
                }
                else
                {
                    ShowButton_ZoomSelection = true;
                }

                bool ShowButton_OpenCADLink;
                if (ReadValueFromIni("ShowButton_OpenCADLink", settingsPath).ToLower() == "false")
                {
                    ShowButton_OpenCADLink = false;
                }
                else
                {
                    ShowButton_OpenCADLink = true;
                }

                bool ShowButton_Circuiting;
                if (ReadValueFromIni("ShowButton_Circuiting", settingsPath).ToLower() == "false")
                {
                    ShowButton_Circuiting = false;
                }
                else
                {
                    ShowButton_Circuiting = true;
                }

                bool ShowButton_FreeMove;
                if (ReadValueFromIni("ShowButton_FreeMove", settingsPath).ToLower() == "false")
                {
                    ShowButton_FreeMove = false;
                }
                else
                {
                    ShowButton_FreeMove = true;
                }

                bool ShowButton_SpaceAndZoneTools;
                if (ReadValueFromIni("ShowButton_SpaceAndZoneTools", settingsPath).ToLower() == "false")
                {
                    ShowButton_SpaceAndZoneTools = false;
                }
                else
                {
                    ShowButton_SpaceAndZoneTools = true;
                }

                // Get Updates is gated by its own key but lives on the Settings panel, not the
                // Shared Tools panel.
                bool ShowButton_GetUpdates;
                if (ReadValueFromIni("ShowButton_GetUpdates", settingsPath).ToLower() == "false")
                {
                    ShowButton_GetUpdates = false;
                }
                else
                {
                    ShowButton_GetUpdates = true;
                }

                // Licensing likewise only affects the Settings panel.
                bool ShowButton_Licensing;
                if (ReadValueFromIni("ShowButton_Licensing", settingsPath).ToLower() == "false")
                {
                    ShowButton_Licensing = false;
                }
                else
                {
                    ShowButton_Licensing = true;
                }

                // Default command library: 2019Bridge.dll beside this assembly. Every button
                // except Get Updates and Documentation loads its class from this path, so
                // redirecting it redirects all those commands at once.
                string RibbonFilePath = typeof(GARRILORRibbon).Assembly.Location.Replace("2019Ribbon.dll", "2019Bridge.dll");

                string PanelName;


                if (isGarnetraVersion)
                {
                    PanelName = "GARNETRA";
                }
                else
                {
                    // PanelName is used as the ribbon tab name; the panels below are created
                    // inside that tab.
                    PanelName = toolbarName; //look up setting ini
                    personalSettingsPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);

                    string personalSettingsFilePathToUpdate = null;

                    // An updated 2019Bridge.dll in RFTools Files\Updates\2019UpdatedLibraries
                    // under Documents takes precedence, then one in the same-named folder under
                    // C:\RFTools; the bundled copy is used only when neither exists. The check
                    // happens at ribbon creation, so a library dropped in later takes effect from
                    // the next start.
                    personalSettingsFilePathToUpdate = personalSettingsPath + "\\RFTools Files\\Updates\\" + VersionYear + "UpdatedLibraries\\" + "2019Bridge.dll";

                    //Check if diff file is availabel
                    if (File.Exists(personalSettingsFilePathToUpdate))
                    {
                        RibbonFilePath = personalSettingsFilePathToUpdate;
                    }
                    else if (File.Exists("C:\\RFTools\\" + VersionYear + "UpdatedLibraries\\" + "2019Bridge.dll") == true)
                    {
                        personalSettingsFilePathToUpdate = "C:\\RFTools\\" + VersionYear + "UpdatedLibraries\\" + "2019Bridge.dll";
                        RibbonFilePath = personalSettingsFilePathToUpdate;
                    }

                }


                // The tab must exist before any panel is created in it.
                application.CreateRibbonTab(PanelName);

                string RFTSharedPanelName = "Shared Tools";

                //Shared Tools
                RibbonPanel RFTSharedPanel = null;

                // The Shared Tools panel is created only when at least one of its thirteen tools
                // is enabled, and each item added to it below sits behind one of those same flags,
                // so RFTSharedPanel is set whenever it is used.
                if (ShowButton_RayCastTools || ShowButton_ZoomSelection || ShowButton_OpenCADLink || ShowButton_ProjectFolder || ShowButton_DraftXL || ShowButton_ParameterLinker || ShowButton_ParameterScheduler || ShowButton_3DSections || ShowButton_ParameterTransformer || ShowButton_ElementTag || ShowButton_ProjectSetup || ShowButton_QuickClash || ShowButton_ExportRVTNWC)
                {
                    RFTSharedPanel = application.CreateRibbonPanel(PanelName, RFTSharedPanelName);
                }

                if (ShowButton_ParameterTransformer)
                {
                    // PushButtonData takes an internal name, the label (a newline splits it over
                    // two lines), the assembly path and the full class name of the command. The
                    // internal names must differ from each other within the panel.
                    PushButtonData data1a = new PushButtonData("ParameterTransformer", "Model Manager" + "\n" + "/Parameter Transformer", RibbonFilePath, "Revit.GARRILOR.Updateparametermodifier");
                    PushButton pb11a = RFTSharedPanel.AddItem(data1a) as PushButton;
                    pb11a.ToolTip = "Export and import data to/from Excel. Advanced filtering of elements based on parameter or property values.  Modify parameter data of multiple families and categories simultaneously.";
                    pb11a.Image = LoadBitmap(Ribbon.Properties.Resources.ParameterTransformer16);
                    pb11a.LargeImage = LoadBitmap(Ribbon.Properties.Resources.ParameterTransformer32);

                    // LongDescription appears in the expanded tooltip when the pointer rests on
                    // the button.
                    string LongDescription = "";
                    LongDescription = "Model Manager/Parameter Transformer Features:\n";
                    LongDescription += "\n     •  Perform advanced filtering of elements by parameter or property values";
                    LongDescription += "\n     •  Export element data to Excel for advanced manipulation, concatenation, and calculations";
                    LongDescription += "\n     •  Import modified data from Excel into Revit elements";
                    LongDescription += "\n     •  Search and export model data including parameters, locations, creator of elements, etc.";
                    LongDescription += "\n     •  Modify parameters of multiple families and categories simultaneously and export to shared Excel schedule ";
                    LongDescription += "\n     •  Automatically fill out parameter values with sequential numbering";
                    LongDescription += "\n     •  Find and replace text in parameter values";
                    LongDescription += "\n     •  Filter and select project settings like copying and pasting only selected view templates between projects";
                    LongDescription += "\n     •  Edit Key Schedules using Excel";
                    LongDescription += "\n     •  Create new shared parameters with associated data when importing from Excel";
                    LongDescription += "\n     •  Query and export linked model data";
                    LongDescription += "\n     •  Rename family types using Excel";
                    LongDescription += "\n     •  Purge categories or filtered selection out of a model";
                    LongDescription += "\n     •  Insert existing views onto existing sheets by specifying a sheet number in Excel";
                    LongDescription += "\n     •  Control alignment and view visual styles of all viewports using Excel";



                    pb11a.LongDescription = LongDescription;

                    if (!RemoveDocumentation)
                    {
                        pb11a.SetContextualHelp(helpForAddin);
                    }
                }

                if (ShowButton_3DSections)
                {
                    // A pulldown is placed on the panel first and its push buttons are added
                    // afterwards through the returned PulldownButton, because PulldownButtonData
                    // has no collection of children.
                    PulldownButtonData data3Dviews = new PulldownButtonData("3DViews", "3D Sections");
                    data3Dviews.ToolTip = "Create custom 3D section boxes for coordination";
                    data3Dviews.Image = LoadBitmap(Ribbon.Properties.Resources.SectionBox16);
                    data3Dviews.LargeImage = LoadBitmap(Ribbon.Properties.Resources.SectionBox32);
                    if (!RemoveDocumentation)
                    {
                        data3Dviews.SetContextualHelp(helpForAddin);
                    }
                    PulldownButton sectionsPulldown = RFTSharedPanel.AddItem(data3Dviews) as PulldownButton;

                    // Each child's internal name and command class are separate from its label;
                    // the class must exist in the library at RibbonFilePath.
                    PushButton drawBoxButton = sectionsPulldown.AddPushButton(new PushButtonData("3DBox", "Draw Box", RibbonFilePath, "Revit.GARRILOR.UpdateCreate3DViewsDrawBox"));
                    drawBoxButton.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection";
                    drawBoxButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.SectionBox32);
                    drawBoxButton.Image = LoadBitmap(Ribbon.Properties.Resources.SectionBox16);
                    if (!RemoveDocumentation)
                    {
                        drawBoxButton.SetContextualHelp(helpForAddin);
                    }

                    PushButton drawBoxShowCutPlaneButton = sectionsPulldown.AddPushButton(new PushButtonData("3DBoxShowCutPlane", "Draw Box (Show Cut Plane)", RibbonFilePath, "Revit.GARRILOR.UpdateCreate3DViewsDrawBoxShowCutPlane"));
                    drawBoxShowCutPlaneButton.ToolTip = "Draw a rectangle to create a 3D Section Box of your selection based on the current view range.  Show the cut plane of the current view range.";
                    drawBoxShowCutPlaneButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.SectionBox32);
                    drawBoxShowCutPlaneButton.Image = LoadBitmap(Ribbon.Properties.Resources.SectionBox16);
                    if (!RemoveDocumentation)
                    {
                        drawBoxShowCutPlaneButton.SetContextualHelp(helpForAddin);
                    }

                    PushButton selectedItemsButton = sectionsPulldown.AddPushButton(new PushButtonData("SelectedItems", "Selected Items", RibbonFilePath, "Revit.GARRILOR.UpdateCreate3DViewsSelectedItems"));
                    selectedItemsButton.ToolTip = "Create a 3D Section Box around your selected items";
                    selectedItemsButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.SectionBox32);
                    selectedItemsButton.Image = LoadBitmap(Ribbon.Properties.Resources.SectionBox16);
                    if (!RemoveDocumentation)
                    {
                        selectedItemsButton.SetContextualHelp(helpForAddin);
                    }

                    PushButton levelOnlyButton = sectionsPulldown.AddPushButton(new PushButtonData("3DLevelOnly", "Current Level", RibbonFilePath, "Revit.GARRILOR.UpdateCreate3DViewsLevelOnly"));
                    levelOnlyButton.ToolTip = "Create a new 3D View for the current level";
                    levelOnlyButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.FloorPlan3D32);
                    levelOnlyButton.Image = LoadBitmap(Ribbon.Properties.Resources.FloorPlan3D16);
                    if (!RemoveDocumentation)
                    {
                        levelOnlyButton.SetContextualHelp(helpForAddin);
                    }

                    PushButton ceilingButton = sectionsPulldown.AddPushButton(new PushButtonData("3DCeiling", "Current Level Ceiling", RibbonFilePath, "Revit.GARRILOR.UpdateCreate3DViewsCeiling"));
                    ceilingButton.ToolTip = "Create a new 3D View for the ceiling space of the current level (Use tool in 3D view or other non-plan view to create for all levels)";
                    ceilingButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.CeilingSlice32);
                    ceilingButton.Image = LoadBitmap(Ribbon.Properties.Resources.CeilingSlice16);
                    if (!RemoveDocumentation)
                    {
                        ceilingButton.SetContextualHelp(helpForAddin);
                    }

                    PushButton allLevelsButton = sectionsPulldown.AddPushButton(new PushButtonData("3DLevels", "All Levels", RibbonFilePath, "Revit.GARRILOR.UpdateCreate3DViews"));
                    allLevelsButton.ToolTip = "Create a new 3D View for each level in the project";
                    allLevelsButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.LevelSlice32);
                    allLevelsButton.Image = LoadBitmap(Ribbon.Properties.Resources.LevelSlice16);
                    if (!RemoveDocumentation)
                    {
                        allLevelsButton.SetContextualHelp(helpForAddin);
                    }

                }

                if (ShowButton_ParameterScheduler)
                {
                    // Here the images, tooltip and help are set on the data object before AddItem,
                    // which gives the button the same result as setting them on the returned
                    // button.
                    PushButtonData data1b = new PushButtonData("ParamScheduler", "Parameter" + "\n" + "Scheduler", RibbonFilePath, "Revit.GARRILOR.UpdateFamilyParamScheduler");
                    data1b.Image = LoadBitmap(Ribbon.Properties.Resources.ParameterScheduler16);
                    data1b.LargeImage = LoadBitmap(Ribbon.Properties.Resources.ParameterScheduler32);
                    data1b.ToolTip = "Import, export, and transfer Shared Parameters between projects, families, and Shared Parameter Files.";
                    if (!RemoveDocumentation)
                    {
                        data1b.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11b = RFTSharedPanel.AddItem(data1b) as PushButton;
                }

                if (ShowButton_ProjectSetup)
                {
                    PushButtonData data1d = new PushButtonData("ProjectSetup", "Project" + "\n" + "Setup", RibbonFilePath, "Revit.GARRILOR.UpdateCreateViewsAndSheets");
                    data1d.ToolTip = "Automate project setup including sheets and views from templates or Excel list.";
                    data1d.Image = LoadBitmap(Ribbon.Properties.Resources.ProjectSetup16);
                    data1d.LargeImage = LoadBitmap(Ribbon.Properties.Resources.ProjectSetup32);
                    if (!RemoveDocumentation)
                    {
                        data1d.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11d = RFTSharedPanel.AddItem(data1d) as PushButton;
                }

                if (ShowButton_ParameterLinker)
                {
                    PushButtonData data1e = new PushButtonData("ParameterLinker", "Parameter" + "\n" + "Linker", RibbonFilePath, "Revit.GARRILOR.UpdatePLinker");
                    data1e.ToolTip = "Link parameter values and synchronize between elements including reading from those in linked models.  Link diagrams to floor plans, rooms to spaces, and more.";
                    data1e.Image = LoadBitmap(Ribbon.Properties.Resources.Parameter_Linker16);
                    data1e.LargeImage = LoadBitmap(Ribbon.Properties.Resources.Parameter_Linker32);
                    if (!RemoveDocumentation)
                    {
                        data1e.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11e = RFTSharedPanel.AddItem(data1e) as PushButton;
                }

                if (ShowButton_DraftXL)
                {
                    PushButtonData data1f = new PushButtonData("DraftXL", "DraftXL", RibbonFilePath, "Revit.GARRILOR.UpdateDXL");
                    data1f.ToolTip = "Convert Excel File to Revit Drafting View or CAD File";
                    data1f.Image = LoadBitmap(Ribbon.Properties.Resources.DraftXL16);
                    data1f.LargeImage = LoadBitmap(Ribbon.Properties.Resources.DraftXL32);
                    if (!RemoveDocumentation)
                    {
                        data1f.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11f = RFTSharedPanel.AddItem(data1f) as PushButton;
                }

                if (ShowButton_ElementTag)
                {
                    PushButtonData data1g = new PushButtonData("ElementTag", "Element" + "\n" + "Tagger", RibbonFilePath, "Revit.GARRILOR.UpdateElementTag");
                    data1g.ToolTip = "Tag all elements in multiple views and define preset tags with preset offsets.";
                    data1g.Image = LoadBitmap(Ribbon.Properties.Resources.ElementTagger16);
                    data1g.LargeImage = LoadBitmap(Ribbon.Properties.Resources.ElementTagger32);
                    if (!RemoveDocumentation)
                    {
                        data1g.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11g = RFTSharedPanel.AddItem(data1g) as PushButton;
                }

                if (ShowButton_QuickClash)
                {
                    PushButtonData data1h = new PushButtonData("QuickClash", "Display" + "\n" + "Clashes", RibbonFilePath, "Revit.GARRILOR.UpdateQuickClash");
                    data1h.ToolTip = "Display clashes in sheets and views.  Generator a report of clashes in each sheet/view.";
                    data1h.LargeImage = LoadBitmap(Ribbon.Properties.Resources.Clash32);
                    data1h.Image = LoadBitmap(Ribbon.Properties.Resources.Clash16);
                    if (!RemoveDocumentation)
                    {
                        data1h.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11h = RFTSharedPanel.AddItem(data1h) as PushButton;
                }

                if (ShowButton_ProjectFolder)
                {
                    PushButtonData data1i = new PushButtonData("OpenProjectFolder", "Project" + "\n" + "Folder", RibbonFilePath, "Revit.GARRILOR.UpdateOpenProjectFolder");
                    data1i.ToolTip = "Open Project Folder";
                    data1i.Image = LoadBitmap(Ribbon.Properties.Resources.folder16);
                    data1i.LargeImage = LoadBitmap(Ribbon.Properties.Resources.folder32);
                    if (!RemoveDocumentation)
                    {
                        data1i.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11i = RFTSharedPanel.AddItem(data1i) as PushButton;
                }

                if (ShowButton_ExportRVTNWC)
                {
                    PushButtonData data1j = new PushButtonData("ExportRVTNWC", "RVT/NWC" + "\n" + "Export", RibbonFilePath, "Revit.GARRILOR.UpdateModelExport");
                    data1j.ToolTip = "Export model and/or links to a backup folder.  Works with BIM360 projects.";
                    data1j.Image = LoadBitmap(Ribbon.Properties.Resources.RvtExport16);
                    data1j.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RvtExport32);
                    if (!RemoveDocumentation)
                    {
                        data1j.SetContextualHelp(helpForAddin);
                    }

                    PushButton pb11j = RFTSharedPanel.AddItem(data1j) as PushButton;
                }

                // The three small tools are stacked in one column when more than one is enabled.
                // AddStackedItems takes two or three items, so a single enabled tool is added with
                // AddItem instead.
                if (ShowButton_RayCastTools || ShowButton_ZoomSelection || ShowButton_OpenCADLink)
                {
                    PulldownButtonData data1k = new PulldownButtonData("RayCastTools", "Ray Cast Tools");
                    data1k.ToolTip = "Cast vector rays to find closest geometry for moving or hosting.";
                    data1k.Image = LoadBitmap(Ribbon.Properties.Resources.RaytraceCreator16);
                    data1k.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RaytraceCreator32);
                    if (!RemoveDocumentation)
                    {
                        data1k.SetContextualHelp(helpForAddin);
                    }

                    // Zoom Selection is a plain push button; Ray Cast Tools and CAD Link Tools are
                    // pulldowns that get their children further down.
                    PushButtonData data1l = new PushButtonData("ZoomSelection", "Zoom Selection", RibbonFilePath, "Revit.GARRILOR.UpdateShowSelection");
                    data1l.ToolTip = "Zoom to fit around current selected elements";
                    data1l.Image = LoadBitmap(Ribbon.Properties.Resources.magnify16);
                    data1l.LargeImage = LoadBitmap(Ribbon.Properties.Resources.magnify32);
                    if (!RemoveDocumentation)
                    {
                        data1l.SetContextualHelp(helpForAddin);
                    }

                    PulldownButtonData data1m = new PulldownButtonData("CADLinkTools", "CAD Link Tools");
                    data1m.ToolTip = "Reload or Open a CAD Link for Editing.";
                    data1m.Image = LoadBitmap(Ribbon.Properties.Resources.LinkCAD16);
                    data1m.LargeImage = LoadBitmap(Ribbon.Properties.Resources.LinkCAD32);
                    if (!RemoveDocumentation)
                    {
                        data1m.SetContextualHelp(helpForAddin);
                    }

                    PulldownButton rayCastPulldown = null;
                    PulldownButton cadLinkPulldown = null;

                    // These seven branches cover every combination of the three flags with at
                    // least one set, so each pulldown variable is non-null whenever its flag is
                    // true. Example: Ray Cast and CAD Link on with Zoom off takes the fourth
                    // branch, a two-item stack with the pulldowns at index 0 and 1.
                    if (ShowButton_RayCastTools && ShowButton_ZoomSelection && ShowButton_OpenCADLink)
                    {
                        // AddStackedItems returns the created items in the order they were passed,
                        // which the index casts rely on.
                        IList<RibbonItem> stackedItems = RFTSharedPanel.AddStackedItems(data1k, data1l, data1m);
                        rayCastPulldown = stackedItems[0] as PulldownButton;
                        PushButton zoomSelectionButton = stackedItems[1] as PushButton;
                        cadLinkPulldown = stackedItems[2] as PulldownButton;

                    }
                    else if (ShowButton_RayCastTools && ShowButton_ZoomSelection == true && ShowButton_OpenCADLink == false)
                    {
                        IList<RibbonItem> stackedItems = RFTSharedPanel.AddStackedItems(data1k, data1l);
                        rayCastPulldown = stackedItems[0] as PulldownButton;
                        PushButton zoomSelectionButton = stackedItems[1] as PushButton;
                    }
                    else if (ShowButton_RayCastTools && ShowButton_ZoomSelection == false && ShowButton_OpenCADLink == false)
                    {
                        rayCastPulldown = RFTSharedPanel.AddItem(data1k) as PulldownButton;
                    }
                    else if (ShowButton_RayCastTools == true && ShowButton_ZoomSelection == false && ShowButton_OpenCADLink == true)
                    {
                        IList<RibbonItem> stackedItems = RFTSharedPanel.AddStackedItems(data1k, data1m);
                        rayCastPulldown = stackedItems[0] as PulldownButton;
                        cadLinkPulldown = stackedItems[1] as PulldownButton;
                    }
                    else if (ShowButton_RayCastTools == false && ShowButton_ZoomSelection == true && ShowButton_OpenCADLink == true)
                    {
                        IList<RibbonItem> stackedItems = RFTSharedPanel.AddStackedItems(data1l, data1m);
                        PushButton zoomSelectionButton = stackedItems[0] as PushButton;
                        cadLinkPulldown = stackedItems[1] as PulldownButton;
                    }
                    else if (ShowButton_RayCastTools == false && ShowButton_ZoomSelection == true && ShowButton_OpenCADLink == false)
                    {
                        PushButton zoomSelectionButton = RFTSharedPanel.AddItem(data1l) as PushButton;
                    }
                    else if (ShowButton_RayCastTools == false && ShowButton_ZoomSelection == false && ShowButton_OpenCADLink == true)
                    {
                        cadLinkPulldown = RFTSharedPanel.AddItem(data1m) as PulldownButton;
                    }


                    //CAD Link Tool Section
                    if (ShowButton_OpenCADLink)
                    {
                        // cadLinkPulldown was set by whichever stacking branch ran above.
                        PushButton openCADLinkButton = cadLinkPulldown.AddPushButton(new PushButtonData("OpenCADLink", "Open CAD Link", RibbonFilePath, "Revit.GARRILOR.UpdateOpenSelectedLink"));
                        openCADLinkButton.ToolTip = "Open selected linked CAD file for editing.";
                        openCADLinkButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.LinkCAD32);
                        openCADLinkButton.Image = LoadBitmap(Ribbon.Properties.Resources.LinkCAD16);
                        if (!RemoveDocumentation)
                        {
                            openCADLinkButton.SetContextualHelp(helpForAddin);
                        }

                        PushButton reloadCADLinkButton = cadLinkPulldown.AddPushButton(new PushButtonData("ReloadCADLink", "Reload CAD Link", RibbonFilePath, "Revit.GARRILOR.UpdateReloadCADLink"));
                        reloadCADLinkButton.ToolTip = "Reload selected CAD link.";
                        reloadCADLinkButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.LinkCAD32);
                        reloadCADLinkButton.Image = LoadBitmap(Ribbon.Properties.Resources.LinkCAD16);
                        if (!RemoveDocumentation)
                        {
                            reloadCADLinkButton.SetContextualHelp(helpForAddin);
                        }
                    }

                    //Ray Cast Tool Section
                    if (ShowButton_RayCastTools)
                    {
                        // 1st Pushbutton  
                        PushButton moveDownButton = rayCastPulldown.AddPushButton(new PushButtonData("RayCastMoveDown", "Ray Cast Move - Down", RibbonFilePath, "Revit.GARRILOR.UpdateRaytraceMoveDown"));
                        moveDownButton.ToolTip = "Move element down to nearest surface (e.g. Roof or Site Topography).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                        moveDownButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RaytraceMoveDown32red);
                        moveDownButton.Image = LoadBitmap(Ribbon.Properties.Resources.RaytraceMoveDown16red);
                        if (!RemoveDocumentation)
                        {
                            moveDownButton.SetContextualHelp(helpForAddin);
                        }

                        PushButton moveUpButton = rayCastPulldown.AddPushButton(new PushButtonData("RayCasteMoveUp", "Ray Cast Move - Up", RibbonFilePath, "Revit.GARRILOR.UpdateRaytraceMoveUp"));
                        moveUpButton.ToolTip = "Move element up to nearest surface (e.g. Ceiling or Floor).  Note: Some constraints or family editor templates used may prevent elements from moving.";
                        moveUpButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RaytraceMoveUp32red);
                        moveUpButton.Image = LoadBitmap(Ribbon.Properties.Resources.RaytraceMoveUp16red);
                        if (!RemoveDocumentation)
                        {
                            moveUpButton.SetContextualHelp(helpForAddin);
                        }

                        PushButton moveToClosestWallButton = rayCastPulldown.AddPushButton(new PushButtonData("RayCastMoveToClosestWall", "Ray Cast Move - Closest Wall", RibbonFilePath, "Revit.GARRILOR.UpdateRaytraceMoveToClosestWall"));
                        moveToClosestWallButton.ToolTip = "Move element to nearest wall.";
                        moveToClosestWallButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RaytraceMoveLeftRight32);
                        moveToClosestWallButton.Image = LoadBitmap(Ribbon.Properties.Resources.RaytraceMoveLeftRight16);
                        if (!RemoveDocumentation)
                        {
                            moveToClosestWallButton.SetContextualHelp(helpForAddin);
                        }

                        PushButton copyWindowsButton = rayCastPulldown.AddPushButton(new PushButtonData("RayCastElementCopy", "Ray Cast Element Copy: Windows", RibbonFilePath, "Revit.GARRILOR.UpdateRaytraceCopyWindows"));
                        copyWindowsButton.ToolTip = "Energy Modeling Tool: Copy windows from linked model to walls in current model.";
                        copyWindowsButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.CopyWindows32);
                        copyWindowsButton.Image = LoadBitmap(Ribbon.Properties.Resources.CopyWindows16);
                        if (!RemoveDocumentation)
                        {
                            copyWindowsButton.SetContextualHelp(helpForAddin);
                        }
                    }

                }


                //RFT MEP Tools
                string RFTMEPPanelName = "MEP Tools";

                RibbonPanel RFTMEPPanel = null;

                // The MEP Tools panel is created only when one of its three tools is on; the next
                // block repeats the same test, so RFTMEPPanel is non-null inside it.
                if (ShowButton_Circuiting || ShowButton_FreeMove || ShowButton_SpaceAndZoneTools)
                {
                    RFTMEPPanel = application.CreateRibbonPanel(PanelName, RFTMEPPanelName);

                }

                if (ShowButton_Circuiting || ShowButton_FreeMove || ShowButton_SpaceAndZoneTools)
                {
                    // Circuiting is a pulldown whose four children are added at the end of this
                    // block; Free Move and Space And Zone Tools are plain buttons.
                    PulldownButtonData data1a2 = new PulldownButtonData("Circuiting", "Circuiting");
                    data1a2.ToolTip = "Circuiting Tools";
                    data1a2.Image = LoadBitmap(Ribbon.Properties.Resources.CktMove16);
                    data1a2.LargeImage = LoadBitmap(Ribbon.Properties.Resources.CktMove32);

                    if (!RemoveDocumentation)
                    {
                        data1a2.SetContextualHelp(helpForAddin);
                    }

                    PushButtonData data1c2 = new PushButtonData("FreeMove", "Free Move", RibbonFilePath, "Revit.GARRILOR.UpdateFreeMove");
                    data1c2.ToolTip = "Move elements freely without losing circuit information.  NOTE: Certain constraints set within the family editor may prevent some types of elements from being moved away from their host.";
                    data1c2.Image = LoadBitmap(Ribbon.Properties.Resources.move16);
                    data1c2.LargeImage = LoadBitmap(Ribbon.Properties.Resources.move32);

                    if (!RemoveDocumentation)
                    {
                        data1c2.SetContextualHelp(helpForAddin);
                    }

                    //New Space and Zone Tools Button
                    PushButtonData data1d2 = new PushButtonData("SpaceAndZoneTools", "Space And Zone Tools", RibbonFilePath, "Revit.GARRILOR.UpdateSpaceAndZoneTools");
                    data1d2.Image = LoadBitmap(Ribbon.Properties.Resources.RFLogo16);
                    data1d2.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RFLogo32);
                    data1d2.ToolTip = "Tools for creating and naming spaces and zones.";
                    if (!RemoveDocumentation)
                    {
                        data1d2.SetContextualHelp(helpForAddin);
                    }

                    PulldownButton circuitingPulldown = null;

                    // Same seven-way split as on the Shared Tools panel. Only the Circuiting
                    // pulldown is kept, because the other two items are complete push buttons.
                    if (ShowButton_Circuiting && ShowButton_FreeMove && ShowButton_SpaceAndZoneTools)
                    {
                        IList<RibbonItem> stackedItems = RFTMEPPanel.AddStackedItems(data1a2, data1c2, data1d2);
                        circuitingPulldown = stackedItems[0] as PulldownButton;
                    }
                    else if (ShowButton_Circuiting && ShowButton_FreeMove == true && ShowButton_SpaceAndZoneTools == false)
                    {
                        IList<RibbonItem> stackedItems = RFTMEPPanel.AddStackedItems(data1a2, data1c2);
                        circuitingPulldown = stackedItems[0] as PulldownButton;
                    }
                    else if (ShowButton_Circuiting && ShowButton_FreeMove == false && ShowButton_SpaceAndZoneTools == false)
                    {
                        circuitingPulldown = RFTMEPPanel.AddItem(data1a2) as PulldownButton;
                    }
                    else if (ShowButton_Circuiting == true && ShowButton_FreeMove == false && ShowButton_SpaceAndZoneTools == true)
                    {
                        IList<RibbonItem> stackedItems = RFTMEPPanel.AddStackedItems(data1a2, data1d2);
                        circuitingPulldown = stackedItems[0] as PulldownButton;
                    }
                    else if (ShowButton_Circuiting == false && ShowButton_FreeMove == true && ShowButton_SpaceAndZoneTools == true)
                    {
                        IList<RibbonItem> stackedItems = RFTMEPPanel.AddStackedItems(data1c2, data1d2);
                    }
                    else if (ShowButton_Circuiting == false && ShowButton_FreeMove == true && ShowButton_SpaceAndZoneTools == false)
                    {
                        PushButton pb11c = RFTMEPPanel.AddItem(data1c2) as PushButton;
                    }
                    else if (ShowButton_Circuiting == false && ShowButton_FreeMove == false && ShowButton_SpaceAndZoneTools == true)
                    {
                        PushButton pb11d2 = RFTMEPPanel.AddItem(data1d2) as PushButton;
                    }

                    // circuitingPulldown was set by each branch in which ShowButton_Circuiting is
                    // true.
                    if (ShowButton_Circuiting)
                    {
                        //Remove from Circuit
                        PushButton removeFromCktButton = circuitingPulldown.AddPushButton(new PushButtonData("RemoveFromCkt", "Remove From Circuit", RibbonFilePath, "Revit.GARRILOR.UpdateRemoveFromCkt"));
                        removeFromCktButton.ToolTip = "Remove selected elements from circuits";
                        removeFromCktButton.Image = LoadBitmap(Ribbon.Properties.Resources.Disconnect16);
                        removeFromCktButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.Disconnect32);
                        if (!RemoveDocumentation)
                        {
                            removeFromCktButton.SetContextualHelp(helpForAddin);
                        }


                        //Merge Circuits
                        PushButton mergeCktsButton = circuitingPulldown.AddPushButton(new PushButtonData("MergeCkts", "Merge/Move Circuits", RibbonFilePath, "Revit.GARRILOR.UpdateMergeCkts"));
                        mergeCktsButton.ToolTip = "Merge selected circuits or move all circuits to a new panel";
                        mergeCktsButton.Image = LoadBitmap(Ribbon.Properties.Resources.CktMove16);
                        mergeCktsButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.CktMove32);
                        if (!RemoveDocumentation)
                        {
                            mergeCktsButton.SetContextualHelp(helpForAddin);
                        }


                        PushButton cktNameAndRatingButton = circuitingPulldown.AddPushButton(new PushButtonData("CktNameAndRating", "SPARE Rating/Rename", RibbonFilePath, "Revit.GARRILOR.UpdateCktNameAndRating"));
                        cktNameAndRatingButton.ToolTip = "Capitalize SPARE and SPACE names in schedules and set default breaker rating to 20A.";
                        cktNameAndRatingButton.Image = LoadBitmap(Ribbon.Properties.Resources.RFLogo16);
                        cktNameAndRatingButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RFLogo32);
                        if (!RemoveDocumentation)
                        {
                            cktNameAndRatingButton.SetContextualHelp(helpForAddin);
                        }
                        PushButton homeRunsButton = circuitingPulldown.AddPushButton(new PushButtonData("CreateHomeRuns", "Create Home Runs", RibbonFilePath, "Revit.GARRILOR.UpdateHomeRunCreator"));
                        homeRunsButton.ToolTip = "Create a home run for each circuit in the view.";
                        homeRunsButton.Image = LoadBitmap(Ribbon.Properties.Resources.HomeRunCreate16);
                        homeRunsButton.LargeImage = LoadBitmap(Ribbon.Properties.Resources.HomeRunCreate32);
                        if (!RemoveDocumentation)
                        {
                            homeRunsButton.SetContextualHelp(helpForAddin);
                        }

                    }

                }



                //Settings

                if (!RemoveDocumentation)
                {
                    string UpdateSettingsTitle = "Settings";

                    // Because RemoveDocumentation is false, this Settings panel is created
                    // whenever the ribbon is built.
                    RibbonPanel updatesettingsPanel = application.CreateRibbonPanel(PanelName, UpdateSettingsTitle);

                    if (ShowButton_GetUpdates)
                    {
                        // Get Updates and Documentation run classes from this assembly, not from
                        // RibbonFilePath, so an updated Bridge library does not take their place.
                        ButtonData data = new PushButtonData("Updates", "Get Updates", typeof(GARRILORRibbon).Assembly.Location, "Revit.GARRILOR.ManualUpdatesCheck");
                        PushButton pb = updatesettingsPanel.AddItem(data) as PushButton;
                        pb.ToolTip = "Check for updates.";
                        pb.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RF_Download32);
                        pb.Image = LoadBitmap(Ribbon.Properties.Resources.RF_Download16);
                        pb.SetContextualHelp(helpForAddin);
                    }

                    // Customize Toolbar has no ShowButton_ key, so it stays on the ribbon even
                    // when every other tool is hidden.
                    ButtonData data34 = new PushButtonData("Customize", "Customize" + "\n" + "Toolbar", RibbonFilePath, "Revit.GARRILOR.ConfigureToolbar");
                    PushButton roll34 = updatesettingsPanel.AddItem(data34) as PushButton;
                    roll34.ToolTip = "Show/Hide Tools and Buttons.";
                    roll34.LargeImage = LoadBitmap(Ribbon.Properties.Resources.Survey32);
                    roll34.Image = LoadBitmap(Ribbon.Properties.Resources.Survey16);
                    roll34.SetContextualHelp(helpForAddin);

                    //Licensing

                    if (ShowButton_Licensing)
                    {
                        ButtonData data34LI = new PushButtonData("License", "Licensing/" + "\n" + "Activation", RibbonFilePath, "Revit.GARRILOR.UpdateLicenseInfo");
                        PushButton roll34LI = updatesettingsPanel.AddItem(data34LI) as PushButton;
                        roll34LI.ToolTip = "View or activate your license information.";
                        roll34LI.LargeImage = LoadBitmap(Ribbon.Properties.Resources.key32);
                        roll34LI.Image = LoadBitmap(Ribbon.Properties.Resources.key16);
                        roll34LI.SetContextualHelp(helpForAddin);
                    }

                    //Documentation

                    ButtonData data1b34 = new PushButtonData("Documentation", "Documentation", typeof(GARRILORRibbon).Assembly.Location, "Revit.GARRILOR.DocumentationOpen");
                    PushButton roll1b34 = updatesettingsPanel.AddItem(data1b34) as PushButton;
                    roll1b34.ToolTip = "Show/Hide Tools and Buttons.";
                    roll1b34.LargeImage = LoadBitmap(Ribbon.Properties.Resources.book32);
                    roll1b34.Image = LoadBitmap(Ribbon.Properties.Resources.RFLogo16);
                    roll1b34.SetContextualHelp(helpForAddin);

                    //Only for testing
                    if (Environment.UserDomainName.ToUpper().Equals("TT") && Environment.UserName.ToLower() == "test.user")
                    {
                        // Added only when both the user domain and the user name equal fixed
                        // values.
                        ButtonData data34T = new PushButtonData("TestButton", "Test" + "\n" + "Button", RibbonFilePath, "Revit.GARRILOR.UpdateOtherTool2");
                        PushButton roll34T = updatesettingsPanel.AddItem(data34T) as PushButton;
                        roll34T.ToolTip = "Caution: Only press if you know what you are doing.";
                        roll34T.LargeImage = LoadBitmap(Ribbon.Properties.Resources.RFLogo32);
                        roll34T.Image = LoadBitmap(Ribbon.Properties.Resources.RFLogo16);
                        roll34T.SetContextualHelp(helpForAddin);
                    }
                }
            }
        }

        #endregion Ribbon

        //Image Loader from Icons
        private BitmapSource LoadBitmap(System.Drawing.Bitmap source)
        {
            // GetHbitmap makes a GDI bitmap handle from the Bitmap, and
            // CreateBitmapSourceFromHBitmap builds a WPF BitmapSource from it at full size, the
            // type the ribbon items take for Image and LargeImage.
            return System.Windows.Interop.Imaging.CreateBitmapSourceFromHBitmap(
                source.GetHbitmap(), IntPtr.Zero,
                System.Windows.Int32Rect.Empty,
                BitmapSizeOptions.FromEmptyOptions());
        }

        /// <summary>
        /// Network-share variant of the update check. It keeps the local UpdateUI2019.exe launcher
        /// in step with the share, then starts it when the share holds a newer 2019Ribbon.dll or
        /// 2019Bridge.dll than the installed bundle. Newer is judged by last-write time, not by
        /// file version.
        /// </summary>
        public void CheckRibbonUpdates()
        {
            DateTime LocalFileLastWriteTime = new DateTime();
            DateTime ServerFileLastWriteTime = new DateTime();

            string RibbonLocalFile = null;
            string RibbonServerFile = null;

            //Installed bundle folder
            string BundleFolderPath = UserAppDataPath + "\\Autodesk\\Revit\\Addins\\" + VersionYear + "\\ZenvarexToolsForRevit" + VersionYear + ".bundle\\";

            //Local update launcher
            string LocalUpdaterPath = null;
            LocalUpdaterPath = BundleFolderPath + "Contents\\UpdateUI" + VersionYear + ".exe";

            //Network update launcher
            string NetworkUpdaterPath = null;
            NetworkUpdaterPath = "";

            string NetworkIniPath = null;

            // The ini naming the share depends on the user domain: one fixed domain uses its own
            // ini, every other domain a default one.
            if (Environment.UserDomainName.ToUpper() == "GLUMACSH")
            {
                NetworkIniPath = @"\\fileserver-sh.example\Data\GARNETRA RESOURCE\STANDARDS\Revit\Tools\AddIns\_Installer\RFToolsShanghai.ini";
            }
            else
            {
                NetworkIniPath = @"\\fileserver.example\Revit\Tools\AddIns\_Installer\RFTools.ini";
            }

            if (File.Exists(NetworkIniPath))
            {
                //Try copy file - to prevent old reads
                try
                {
                    // A local copy of the network ini is refreshed with overwrite; a failure, such
                    // as a missing C:\Revit\Common folder, is ignored, and the network file is
                    // read directly below in any case.
                    File.Copy(NetworkIniPath, @"C:\Revit\Common\RFTools.ini", true);
                }
                catch
                {

                }

                //Read in the file - to find correct path
                FileStream networkIniStream = new FileStream(NetworkIniPath, FileMode.Open, FileAccess.Read);
                StreamReader networkIniReader = new StreamReader(networkIniStream);
                string line;
                string refPath = "";
                // Each line holding [2019AddinsNetworkPath]= sets the share folder; with several
                // such lines the last one wins, because the loop does not stop at a match.
                while ((line = networkIniReader.ReadLine()) != null)
                {
                    int keyIndex = line.IndexOf("[2019AddinsNetworkPath]=");
                    if (keyIndex != -1)
                    {
                        // The key with its brackets and equals sign is 24 characters, so
                        // Substring(24) yields the rest of the line when the key starts it. The
                        // value is used directly as a folder prefix, so it must end with a
                        // backslash. Example: X:\Tools\ gives X:\Tools\UpdateUI2019.exe.
                        refPath = line.Substring(24);
                        NetworkUpdaterPath = refPath + "UpdateUI" + VersionYear + ".exe";
                    }
                }
                networkIniReader.Close();

                //Copy the update launcher if it is missing or older than the network one
                if (File.Exists(LocalUpdaterPath) && File.Exists(NetworkUpdaterPath))
                {
                    // Without a key line NetworkUpdaterPath stays empty, File.Exists reports false
                    // for it, and no copy is made in either branch.
                    LocalFileLastWriteTime = File.GetLastWriteTime(LocalUpdaterPath);
                    ServerFileLastWriteTime = File.GetLastWriteTime(NetworkUpdaterPath);

                    int valueUpdater = DateTime.Compare(LocalFileLastWriteTime, ServerFileLastWriteTime);
                    switch (valueUpdater)
                    {
                        // -1 means the local launcher was written earlier than the share's, so it
                        // is overwritten with the share copy.
                        case -1:
                            //Old
                            File.Copy(NetworkUpdaterPath, LocalUpdaterPath, true);

                            break;
                        case 1:
                            //No update
                            break;
                        case 0:
                            //Same
                            break;
                        default:
                            break;
                    }
                }
                else
                {
                    // A missing local launcher is copied from the share when the share has one.
                    if (File.Exists(NetworkUpdaterPath))
                    {
                        File.Copy(NetworkUpdaterPath, LocalUpdaterPath, true);
                    }
                }

                //Start the update launcher if a newer file is found on the network
                if (File.Exists(LocalUpdaterPath))
                {
                    // 2019Ribbon.dll is checked first; if the share copy is newer the launcher is
                    // started and the method returns without checking the Bridge library.
                    RibbonLocalFile = BundleFolderPath + "Contents\\" + "2019Ribbon.dll";
                    RibbonServerFile = refPath + "2019Ribbon.dll";

                    // For a missing file GetLastWriteTime returns a fixed earliest time instead of
                    // throwing, so a missing local library counts as older than any share copy.
                    LocalFileLastWriteTime = File.GetLastWriteTime(RibbonLocalFile);

                    if (File.Exists(RibbonServerFile))
                    {
                        ServerFileLastWriteTime = File.GetLastWriteTime(RibbonServerFile);

                        int valueRibbon = DateTime.Compare(LocalFileLastWriteTime, ServerFileLastWriteTime);
                        switch (valueRibbon)
                        {
                            case -1:
                                //Old
                                System.Diagnostics.Process RFupdatecheckerProc = new System.Diagnostics.Process();
                                RFupdatecheckerProc.StartInfo.FileName = LocalUpdaterPath;
                                // Process.Start returns once the launcher has started; this method
                                // does not wait for it.
                                RFupdatecheckerProc.Start();

                                return;
                            case 1:
                                //No update

                                break;
                            case 0:
                                //Same
                                break;
                            default:
                                break;
                        }
                    }

                    // Same timestamp test for 2019Bridge.dll, reached only when the Ribbon library
                    // did not start the launcher above.
                    RibbonLocalFile = BundleFolderPath + "Contents\\" + "2019Bridge.dll";
                    RibbonServerFile = refPath + "2019Bridge.dll";

                    LocalFileLastWriteTime = File.GetLastWriteTime(RibbonLocalFile);

                    if (File.Exists(RibbonServerFile))
                    {
                        ServerFileLastWriteTime = File.GetLastWriteTime(RibbonServerFile);

                        int valueRibbon = DateTime.Compare(LocalFileLastWriteTime, ServerFileLastWriteTime);
                        switch (valueRibbon)
                        {
                            case -1:
                                //Old
                                System.Diagnostics.Process RFupdatecheckerProc = new System.Diagnostics.Process();
                                RFupdatecheckerProc.StartInfo.FileName = LocalUpdaterPath;
                                RFupdatecheckerProc.Start();

                                break;
                            case 1:
                                //No update
                                break;
                            case 0:
                                //Same
                                break;
                            default:
                                break;
                        }
                    }
                }
            }
            else
            {
                //If path does not exist and in offline mode - create file to get update path
                string FilePathsIniPath = null;
                // When the share's ini cannot be reached, a local RFTools.ini is written from the
                // embedded text, but only on a machine that already has
                // C:\Revit\Common\FilePaths.ini.
                FilePathsIniPath = "C:\\Revit\\Common\\FilePaths.ini";

                if (File.Exists(FilePathsIniPath))
                {
                    File.WriteAllText(@"C:\Revit\Common\RFTools.ini", Ribbon.Properties.Resources.RFTools);
                }
            }
        }

        /// <summary>
        /// Returns the file-name part of a path only when that file exists, otherwise an empty
        /// string. Example: for an existing C:\Data\a.ini it returns a.ini, while a path ending in
        /// a backslash returns empty at once.
        /// </summary>
        public static string ExtractFilename(string filepath)
        {
            if (filepath.Trim().EndsWith(@"\")) { return string.Empty; }

            int n = filepath.LastIndexOf('\\');
            if (n == -1)
            {
                // A bare name with no backslash is checked against the current directory and
                // returned unchanged when found there.
                string path = Environment.CurrentDirectory + Path.DirectorySeparatorChar + filepath;
                if (File.Exists(path)) { return filepath; }
                else { return string.Empty; }
            }
            else
            {
                if (File.Exists(filepath)) { return filepath.Substring(n + 1); }
                else { return string.Empty; }
            }
        }

        #region ReadValueFromIni

        /// <summary>
        /// Returns the text after the first [ParameterName]= found, or an empty string when the
        /// file or the key is absent; it never returns null.
        /// </summary>
        public static string ReadValueFromIni(string ParameterName, string INIPathToRead)
        {
            string ValueToReturn = null;
            ValueToReturn = "";

            // FileSystem.Dir returns the file's name when it finds the file and an empty string
            // otherwise, so a missing file skips the search and the empty default is returned.
            if (!string.IsNullOrEmpty(FileSystem.Dir(INIPathToRead, FileAttribute.Normal)))
            {
                string[] allLines = null;
                List<string> IniLines = new List<string>();

                allLines = File.ReadAllLines(INIPathToRead);
                //Create List
                IniLines.AddRange(allLines);

                Array.Clear(allLines, 0, allLines.Length);

                //Look for path
                int i;
                for (i = 0; i <= IniLines.Count - 1; i++)
                {
                    // The match is case-sensitive and may sit anywhere in the line, but the value
                    // is cut at a fixed offset from the line start, so the key is expected to
                    // begin the line.
                    if (Strings.InStr(IniLines[i], "[" + ParameterName + "]=", CompareMethod.Binary) > 0)
                    {
                        // Strings.Mid counts from 1, and the key text [Name]= is Len(Name)+3
                        // characters long, so the value starts at Len(Name)+4. Example:
                        // [ToolBarName]=RF Tools has an 11-character name, so Mid starts at 15 and
                        // returns RF Tools.
                        ValueToReturn = Strings.Mid(IniLines[i], Strings.Len(ParameterName) + 4);
                        break;
                    }
                }
            }

            return ValueToReturn;
        }

        /// <summary>
        /// Sets [ParameterName]=ValueToWrite, replacing the first line that contains the key or
        /// appending a new line, and creates the file when it is absent. It returns true whenever
        /// it finishes; read or write failures come out as exceptions.
        /// </summary>
        public static bool WriteorCreateValueAndIni(string IniFilePath, string ParameterName, string ValueToWrite)
        {

            string[] allLines = null;
            List<string> IniLines = new List<string>();

            if (File.Exists(IniFilePath))
            {
                allLines = File.ReadAllLines(IniFilePath);

                //Create List
                IniLines.AddRange(allLines);

                Array.Clear(allLines, 0, allLines.Length);

                int i;
                int valueIndex;
                valueIndex = -1;

                for (i = 0; i <= IniLines.Count - 1; i++)
                {
                    // Unlike ReadValueFromIni this search ignores letter case, so [2019ribbon]=
                    // and [2019Ribbon]= count as the same key here.
                    if (Strings.InStr(IniLines[i], "[" + ParameterName + "]=", CompareMethod.Text) > 0)
                    {
                        valueIndex = i;
                        break;
                    }
                }

                //Add if not existing
                if (valueIndex == -1)
                {
                    IniLines.Insert(IniLines.Count, "[" + ParameterName + "]=" + ValueToWrite);
                }
                else
                {
                    // The whole line is replaced, so any text before the key on that line is lost.
                    IniLines[valueIndex] = "[" + ParameterName + "]=" + ValueToWrite;
                }

                // The file is rewritten in full as UTF-16 (Encoding.Unicode) with a byte-order
                // mark, whatever encoding it had before; File.ReadAllLines detects that mark on
                // the next read.
                allLines = IniLines.ToArray();

                //Write contents
                File.WriteAllLines(IniFilePath, allLines, System.Text.Encoding.Unicode);

                return true;
            }
            else
            {
                //Add in tag
                IniLines.Add("[" + ParameterName + "]=" + ValueToWrite);

                // A new file holds just this one line, in the same UTF-16 encoding.
                allLines = IniLines.ToArray();

                //Write contents
                File.WriteAllLines(IniFilePath, allLines, System.Text.Encoding.Unicode);

                return true;
            }
        }

        #endregion ReadValueFromIni
    }



}
