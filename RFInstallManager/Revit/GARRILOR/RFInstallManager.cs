/*
 * Runs as a Revit external application that, at each Revit startup, installs or refreshes a tool
 * bundle from resources embedded in this assembly. OnStartup hands control to LoadRFTools, which
 * picks one of two paths by whether an .addin manifest already exists in the per-computer bundle
 * or the per-user Addins folder. When one exists, each of five library DLLs in the per-user bundle
 * is overwritten only if its file version is lower than the version held here, and each successful
 * overwrite is recorded in Updates2019.ini through FileRoutines. Otherwise the whole bundle, the
 * manifest, the help files and a settings flag are written fresh.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using RFInstallManager.Properties;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using Application = Autodesk.Revit.ApplicationServices.Application;

namespace Revit.GARRILOR
{
    [Transaction(TransactionMode.Manual)]
    [Regeneration(RegenerationOption.Manual)]
    [Journaling(JournalingMode.NoCommandData)]
    public class RFInstallManager : IExternalApplication
    {
        /// <summary>
        /// Every folder name, manifest name and ini file name below is built from this year, so
        /// changing it moves the whole install to another Revit version's folders.
        /// </summary>
        private const string VersionYear = "2019";
        /// <summary>
        /// Static path fields are resolved once, when the type is first used, and the instance
        /// fields below are built from them.
        /// </summary>
        private static string UserAppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        private static string AppDataPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData);
        private static string MyDocsPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
        /// <summary>
        /// The .addin manifest goes directly in this folder, and the fresh-install path writes it
        /// there.
        /// </summary>
        private string PerUserAddinFolder = UserAppDataPath + @"\Autodesk\Revit\Addins\" + VersionYear + @"\";
        /// <summary>
        /// DLLs and help files sit under this bundle's Contents subfolder; only this per-user
        /// bundle is ever read or written by LoadRFTools.
        /// </summary>
        private string PerUserInstallFolder = UserAppDataPath + @"\Autodesk\Revit\Addins\" + VersionYear + @"\ZenvarexToolsForRevit" + VersionYear + @".bundle\";
        /// <summary>
        /// Used only in the existence check for a manifest; nothing is ever written here.
        /// </summary>
        private string PerComputerInstallFolder = AppDataPath + @"\Autodesk\ApplicationPlugins\ZenvarexToolsForRevit" + VersionYear + ".bundle" + @"\Contents\";

        public Result OnStartup(UIControlledApplication application)
        {
            try
            {
                // LoadRFTools handles its own exceptions, so this returns Succeeded even when an
                // install step reported an error.
                this.LoadRFTools(application);
                return Result.Succeeded;
            }
            catch (Exception ex)
            {
                // Reports the full exception text, including the stack, and makes Revit treat this
                // application as failed to start.
                MessageBox.Show(ex.ToString(), "Error In RF Tools Loader");
                return Result.Failed;
            }
        }

        public Result OnShutdown(UIControlledApplication application)
        {
            return Result.Succeeded;
        }

        /// <summary>
        /// Uses the DLLs' file version metadata and FileRoutines.CompareVersions to decide what to
        /// overwrite, so the embedded resources must carry the versions listed below.
        /// </summary>
        private void LoadRFTools(UIControlledApplication application)
        {
            string RFToolsInstallFolder = PerUserInstallFolder;

            //Make a folder in Addins and fill with Revit Tools Stuff
            string Ribbon_version = "2.0.0.04";
            // These values are the minimums enforced on the installed DLLs; if one is set higher
            // than the matching embedded DLL's file version, that DLL is rewritten on every
            // startup.
            string AddIns_version = "2.0.0.12";
            string Bridge_version = "2.0.0.04";
            string FormGraph_version = "1.0.0.01";
            string ParameterXfmr_version = "2.0.0.12";
            try
            {

                //PerComputerInstallFolder or PerUserInstallFolder Contains a legacy Revit Add-in so we will update it if required, else install fresh files..

                if (File.Exists(PerComputerInstallFolder + @"ZenvarexToolsForRevit" + VersionYear + ".addin") || File.Exists(PerUserAddinFolder + @"ZenvarexToolsForRevit" + VersionYear + ".addin"))
                {


                    //Silently Update minor tool files only via installer

                    string IniFolder = MyDocsPath + "\\RFTools Files\\Updates\\";

                    // Created before any ini write because WriteorCreateValueAndIni writes the
                    // file but does not create its folder.
                    Directory.CreateDirectory(IniFolder);

                    // This is the same Updates2019.ini that FileRoutines.CreateNewUpdateIni fills.
                    string IniFilePath = IniFolder + "Updates" + VersionYear + ".ini";

                    // The same variable is reused for each of the five DLL checks that follow.
                    string dllPath = "";

                    // Ensure 2019Ribbon.dll returns file version 2.0.0.04 at minimum
                    dllPath = RFToolsInstallFolder + @"Contents\2019Ribbon.dll";
                    // A missing DLL is left missing; this path only upgrades files that are
                    // already present.
                    if (File.Exists(dllPath))
                    {
                        if (FileRoutines.CompareVersions(FileVersionInfo.GetVersionInfo(dllPath).FileVersion.ToString(), Ribbon_version) < 0)
                        {
                            try
                            {
                                // A failed overwrite, for example when the file is in use, is
                                // swallowed by the empty catch so the remaining DLLs are still
                                // checked.
                                File.WriteAllBytes(dllPath, Resources._2019Ribbon);

                                // Runs only after the overwrite succeeds, so the ini records only
                                // versions that were actually written.
                                FileRoutines.WriteorCreateValueAndIni(IniFilePath, "2019Ribbon", Ribbon_version);
                            }
                            catch
                            { }
                        }
                    }

                    // Ensure 2019Bridge.dll returns file version 2.0.0.04 at minimum
                    dllPath = RFToolsInstallFolder + @"Contents\2019Bridge.dll";
                    if (File.Exists(dllPath))
                    {
                        if (FileRoutines.CompareVersions(FileVersionInfo.GetVersionInfo(dllPath).FileVersion.ToString(), Bridge_version) < 0)
                        {
                            try
                            {
                                File.WriteAllBytes(dllPath, Resources._2019Bridge);

                                FileRoutines.WriteorCreateValueAndIni(IniFilePath, "2019Bridge", Bridge_version);
                            }
                            catch
                            { }
                        }
                    }

                    // Ensure 2019AddIns.dll returns file version 2.0.0.12 at minimum
                    dllPath = RFToolsInstallFolder + @"Contents\2019AddIns.dll";
                    if (File.Exists(dllPath))
                    {
                        if (FileRoutines.CompareVersions(FileVersionInfo.GetVersionInfo(dllPath).FileVersion.ToString(), AddIns_version) < 0)
                        {
                            try
                            {
                                File.WriteAllBytes(dllPath, Resources._2019AddIns);

                                FileRoutines.WriteorCreateValueAndIni(IniFilePath, "2019AddIns", AddIns_version);
                            }
                            catch
                            { }
                        }
                    }



                    // Ensure 2019ParameterXfmr.dll returns file version 2.0.0.12 at minimum
                    dllPath = RFToolsInstallFolder + @"Contents\2019ParameterXfmr.dll";
                    if (File.Exists(dllPath))
                    {
                        if (FileRoutines.CompareVersions(FileVersionInfo.GetVersionInfo(dllPath).FileVersion.ToString(), ParameterXfmr_version) < 0)
                        {
                            try
                            {
                                File.WriteAllBytes(dllPath, Resources._2019ParameterXfmr);

                                FileRoutines.WriteorCreateValueAndIni(IniFilePath, "2019ParameterXfmr", ParameterXfmr_version);
                            }
                            catch
                            { }
                        }
                    }

                    // Ensure 2019FormGraph.dll returns file version 1.0.0.01 at minimum
                    dllPath = RFToolsInstallFolder + @"Contents\2019FormGraph.dll";
                    if (File.Exists(dllPath))
                    {
                        if (FileRoutines.CompareVersions(FileVersionInfo.GetVersionInfo(dllPath).FileVersion.ToString(), FormGraph_version) < 0)
                        {
                            try
                            {
                                File.WriteAllBytes(dllPath, Resources._2019FormGraph);

                                FileRoutines.WriteorCreateValueAndIni(IniFilePath, "2019FormGraph", FormGraph_version);
                            }
                            catch
                            { }
                        }
                    }
                }

                //Must be First time Installer, so write Revit Tools files.
                else
                {
                    
                    // Both folders must exist before the writes below, because WriteAllBytes and
                    // WriteAllText do not create directories.
                    Directory.CreateDirectory(RFToolsInstallFolder);
                    Directory.CreateDirectory(RFToolsInstallFolder + @"Contents\Help\Resources");
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\2019AddIns.dll", Resources._2019AddIns);
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\2019Bridge.dll", Resources._2019Bridge);
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\2019FormGraph.dll", Resources._2019FormGraph);
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\2019ParameterXfmr.dll", Resources._2019ParameterXfmr);
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\2019Ribbon.dll", Resources._2019Ribbon);
                    // Writing the manifest makes the next startup take the update path instead of
                    // reinstalling everything.
                    File.WriteAllBytes(PerUserAddinFolder + "ZenvarexToolsForRevit" + VersionYear + ".addin", Resources.ZenvarexToolsForRevit2019);

                    // The help page and stylesheet are string resources, so they are written as
                    // text, while the images below are image resources saved through their own
                    // Save method.
                    File.WriteAllText(RFToolsInstallFolder + @"Contents\Help\ZenvarexToolsForRevit2019Help.htm", Resources.ZenvarexToolsForRevit2019Help);
                    File.WriteAllText(RFToolsInstallFolder + @"Contents\Help\Resources\appstore-combined.min.css", Resources.appstore_combined_min);
                    Resources.mqdefault_1_.Save(RFToolsInstallFolder + @"Contents\Help\Resources\mqdefault(1).jpg");
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\Help\Resources\ZenvarexToolsForRevitUserGuide.pdf", Resources.ZenvarexToolsForRevitUserGuide);
                    Resources.mqdefault_2_.Save(RFToolsInstallFolder + @"Contents\Help\Resources\mqdefault(2).jpg");
                    Resources.mqdefault.Save(RFToolsInstallFolder + @"Contents\Help\Resources\mqdefault.jpg");
                    Resources.resized_5a683c65_cade_40b7_b128_a94a48d22d7d_.Save(RFToolsInstallFolder + @"Contents\Help\Resources\resized_5a683c65-cade-40b7-b128-a94a48d22d7d_.png");
                    File.WriteAllBytes(RFToolsInstallFolder + @"Contents\Help\Resources\RFT.ico", Resources.RFTico);

                    // The file name contains a space, so anything that links to this logo must use
                    // the same name.
                    Resources.ZenvaRexLogo_256.Save(RFToolsInstallFolder + @"Contents\Help\Resources\ZenvaRexLogo 256.png");

                    //Create RF INI doc to operate control values through RF Installer
                    string strINILoc = null;
                    // This is the parent of the Updates folder used by the other path; the fresh
                    // install writes no Updates2019.ini.
                    strINILoc = MyDocsPath + @"\RFTools Files\";

                    System.IO.Directory.CreateDirectory(strINILoc);

                    //Create OR Update RF Tools Settings Base INI Parameters                    

                    FileRoutines.WriteorCreateValueAndIni(strINILoc + @"RFSettings.ini", "CreatedByInstallManager" + VersionYear, "True");

                }
            }

            catch (Exception e)
            {
                // Only the message is shown, so a failure partway through leaves the files written
                // before it in place and startup continues.
                MessageBox.Show(e.Message);
            }


        }

    }
}
