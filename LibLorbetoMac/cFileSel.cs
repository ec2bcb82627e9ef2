/*
 * Shows macOS save and open panels as blocking modal dialogs and turns the user's choice into a
 * path string, with "" standing for a cancel or a caught error. Overloads that take a pattern
 * string such as "*.txt;*.rtf" first convert it to bare extensions through PatternsToExtensions.
 * After a confirmed choice, security-scoped access is started on the chosen URL before the path is
 * returned. FindSoleFileWithExtensionInFolder separately scans one folder for exactly one file
 * with a wanted extension.
 */
using System;
using System.Collections.Generic;
using System.IO;
using AppKit;
using Foundation;
using CoreGraphics;
using LibLorbeto.Globals;

namespace LibLorbetoMac
{
    public static class cFileSel
    {
        //Choose a single file to use for saving
        public static string GetNewFilename(string Prompt, string DefaultPath, string DefaultFile, string FilePatterns, bool ForbidExisting)
        {
            // The pattern conversion also runs inside this try. A null pattern string or a panel
            // failure is therefore logged and comes back as "".
            try
            {
                var extensions = PatternsToExtensions(FilePatterns);

                if (ForbidExisting)
                {
                    LibLorbeto.Globals.modGlobals.cLog.Add("ForbidExisting not implemented in GetNewFilename");
                }

                var dlg = NSSavePanel.SavePanel;

                dlg.CanCreateDirectories = true;
                // With AllowsOtherFileTypes off, the panel holds the save name to these converted
                // extensions.
                dlg.AllowedFileTypes = extensions;
                dlg.AllowsOtherFileTypes = false;

                dlg.Title = Prompt;
                dlg.NameFieldStringValue = DefaultFile;
                // The name and directory are assigned even when they are empty, unlike the
                // open-panel methods below, which skip empty arguments.
                dlg.Directory = DefaultPath;

                // RunModal blocks until the panel closes. 1 is the OK response, and any other
                // value is treated as a cancel.
                if (dlg.RunModal() == 1)

                {
                    LibLorbeto.Globals.modGlobals.cLog.AddAction("granting access permission to file " + dlg.Url?.ToString());
                    // Sandbox access to the chosen location is requested here. A refusal is only
                    // logged, and the path is still returned.
                    if (!dlg.Url.StartAccessingSecurityScopedResource())
                    {
                        LibLorbeto.Globals.modGlobals.cLog.AddAction("failed to grant access");
                    }

                    // Filename gives the chosen path as a plain string, not a URL.
                    return dlg.Filename;
                }

                else
                {
                    return "";
                }


            }

            catch (Exception ex)
            {
                LibLorbeto.Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                return "";
            }
        }

        /// <summary>
        /// Shows the same save panel without a title, default folder or name. The caller passes
        /// bare extensions such as "txt", not "*.txt" patterns.
        /// </summary>
        public static string GetNewFilename(string[] FileExtensions)
        {
            try
            {
                var dlg = NSSavePanel.SavePanel;

                dlg.CanCreateDirectories = true;

                dlg.AllowedFileTypes = FileExtensions;
                dlg.AllowsOtherFileTypes = false;

                if (dlg.RunModal() == 1)

                {
                    LibLorbeto.Globals.modGlobals.cLog.AddAction("granting access permission to file " + dlg.Url?.ToString());
                    if (!dlg.Url.StartAccessingSecurityScopedResource())
                    {
                        LibLorbeto.Globals.modGlobals.cLog.AddAction("failed to grant access");
                    }

                    return dlg.Filename;
                }

                else
                {
                    return "";
                }
            }

            catch (Exception ex)
            {
                LibLorbeto.Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                return "";
            }
        }

        public static string GetExistingFilename(string[] FileExtensions)
        {
            // Empty strings leave the panel's own folder, name and title in place, because the
            // full overload applies only non-empty values.
            return GetExistingFilename("", "", "", FileExtensions);
        }


        //Choose an existing file to use for Opening

        public static string GetExistingFilename(string DefaultPath, string SuggestedFile, string DialogTitle, string FilePatterns)
        {

            // This call sits outside any try, so a null FilePatterns throws to the caller instead
            // of returning "".
            var extensions = PatternsToExtensions(FilePatterns);


            return GetExistingFilename(DefaultPath, SuggestedFile, DialogTitle, extensions);
        }

        /// <summary>
        /// Turns "*.txt;*.rtf" into ["txt", "rtf"]. Every "*." is removed, then the text is split
        /// on semicolons with empty pieces dropped, so "" or ";;" gives an empty array.
        /// </summary>
        private static string[] PatternsToExtensions(string FilePatterns)
        {
            FilePatterns = FilePatterns.Replace("*.", "");
            return FilePatterns.Split(";", System.StringSplitOptions.RemoveEmptyEntries);

        }

        public static string GetExistingFilename(string DefaultPath, string SuggestedFile, string DialogTitle, string[] FileExtensions)
        {
            try
            {



                var dlg = NSOpenPanel.OpenPanel;

                dlg.CanCreateDirectories = false;

                dlg.CanChooseFiles = true;
                dlg.AllowedFileTypes = FileExtensions;
                dlg.AllowsOtherFileTypes = false;

                // A null DefaultPath, SuggestedFile or DialogTitle throws on Length. The exception
                // is caught below, and the method returns "".
                if (DefaultPath.Length > 0)
                {
                    dlg.Directory = DefaultPath;
                }

                if (SuggestedFile.Length > 0)
                {
                    dlg.RepresentedFilename = SuggestedFile;
                }

                if (DialogTitle.Length > 0)
                {
                    dlg.Title = DialogTitle;
                }



                // Multiple selection is not enabled, so Urls holds the one chosen file.
                if (dlg.RunModal() == 1)

                {
                    LibLorbeto.Globals.modGlobals.cLog.AddAction("granting access permission to file " + dlg.Urls[0]?.ToString());
                    if (!dlg.Urls[0].StartAccessingSecurityScopedResource())
                    {
                        LibLorbeto.Globals.modGlobals.cLog.AddAction("failed to grant access");
                    }

                    return dlg.Filename;
                }
                else
                {
                    return "";

                }


            }

            catch (Exception ex)
            {
                LibLorbeto.Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                return "";
            }
        }

        /// <summary>
        /// Shows the same open panel, limited to folders. canCreateDirectories decides whether the
        /// user can make a new folder from the panel.
        /// </summary>
        public static string GetFolder(string DefaultPath, string DialogTitle, bool canCreateDirectories)
        {
            try
            {


                var dlg = NSOpenPanel.OpenPanel;

                dlg.CanCreateDirectories = canCreateDirectories;

                dlg.CanChooseDirectories = true;
                dlg.CanChooseFiles = false;

                if (DefaultPath.Length > 0)
                {
                    dlg.Directory = DefaultPath;
                }



                if (DialogTitle.Length > 0)
                {
                    dlg.Title = DialogTitle;
                }



                if (dlg.RunModal() == 1)

                {
                    LibLorbeto.Globals.modGlobals.cLog.AddAction("granting access permission to directory " + dlg.Urls[0]?.ToString());
                    if (!dlg.Urls[0].StartAccessingSecurityScopedResource())
                    {
                        LibLorbeto.Globals.modGlobals.cLog.AddAction("failed to grant access");
                    }
                    LibLorbeto.Globals.modGlobals.cLog.AddAction("directory " + dlg.Directory);
                    
                    
                    // The result comes from the selected URL, not from the Directory value logged
                    // just above.
                    return dlg.Urls[0].Path;
                }
                else
                {
                    return "";

                }


            }

            catch (Exception ex)
            {
                LibLorbeto.Globals.modGlobals.cLog.AddAction(ex, System.Reflection.MethodInfo.GetCurrentMethod());
                return "";
            }

        }

        //returns full filename(not folder)
        // returns "" if more than one file is found
        public static string FindSoleFileWithExtensionInFolder(string folderName, List<string> validExtensions)
        {
            // Lists the folder's entries by name, one level deep. Any NSError is logged and yields
            // "".
            var files = Foundation.NSFileManager.DefaultManager.GetDirectoryContent(folderName, out NSError error);
            if (error != null)
            {
                LibLorbeto.Globals.modGlobals.cLog.AddAction(
                        "FindSoleFileWithExtensionInFolder NSERROR " + error.DebugDescription);
                    return "";
            }
                    List<string> foundList = new List<string>();

            foreach (var file in files)
            {
                // GetExtension keeps the leading dot, and List.Contains compares exactly.
                // validExtensions therefore needs entries like ".txt", and a file named A.TXT does
                // not match ".txt".
                string ext = Path.GetExtension(file);
                if (validExtensions.Contains(ext))
                {
                    foundList.Add(file);
                }

            }

            // Zero matches and two or more matches both give "". For example, with [".txt"], a
            // folder holding a.txt and b.txt returns "", while one holding a.txt and notes.rtf
            // returns folderName/a.txt.
            if (foundList.Count != 1)
            {
                LibLorbeto.Globals.modGlobals.cLog.AddAction(
                    "wrong number of files: " + foundList.Count);
                return "";
            }

            LibLorbeto.Globals.modGlobals.cLog.AddAction(
                "right number of files");
            // The listing holds bare names, so the folder is joined back on to form the full path.
            return Path.Combine(folderName, foundList[0]);
        }

    }

}
