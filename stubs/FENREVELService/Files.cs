// A stand-in for the engine service: drive, directory and file browsing on the service host
// (BrowseFile, command 15), over the host's real file system; the configuration files directory the
// program's Load and Save dialogs list ("ConfigFiles", after "GetBaseAndConfigFilesDir") is
// ConfigFiles under the stand-in's base directory; a configuration file named without a folder, as the
// dialogs return it from version 310 on, is saved and loaded there.
using System;
using System.IO;
using System.Linq;
using BeldaTo;

namespace FENREVELService
{
    internal static class FileHandlers
    {
        private static readonly string s_ConfigFiles = Path.Combine(AppContext.BaseDirectory, "ConfigFiles");

        /// <summary>The path of a configuration file to save or load: as given, or in the configuration files directory when it names no folder.</summary>
        internal static string ConfigFile(string path)
        {
            return string.IsNullOrEmpty(path) || Path.GetFileName(path) != path ? path : Path.Combine(Directory.CreateDirectory(s_ConfigFiles).FullName, path);
        }

        /// <summary>GetListOfDirectories (drives when the path is empty; the base and configuration files directories and the host's separator for "GetBaseAndConfigFilesDir") and GetListOfFiles.</summary>
        [Command((int)Protobuf_FENREVELComms_Enum.CommandTypes.BrowseFile)]
        internal static byte[] BrowseFile(Request r)
        {
            var req = r.Read<Browse_File>();
            bool config = req.DirectoryPath == "GetBaseAndConfigFilesDir";
            if (config || req.DirectoryPath == "ConfigFiles")
                req.DirectoryPath = Directory.CreateDirectory(s_ConfigFiles).FullName;
            var result = new Browse_File_Result { Success = true };
            if (req.GetDrives)
                result.Drives = config ? new[] { AppContext.BaseDirectory, s_ConfigFiles, Path.DirectorySeparatorChar.ToString() } : DriveInfo.GetDrives().Where(d => d.IsReady).Select(d => d.Name).ToArray();
            if (req.GetDirectories || req.GetFiles)
            {
                if (string.IsNullOrEmpty(req.DirectoryPath) || !Directory.Exists(req.DirectoryPath))
                    return r.Reply(new Browse_File_Result { Success = false, ErrorString = "Directory " + req.DirectoryPath + " does not exist" });
                if (req.GetDirectories)
                {
                    result.Directories = Directory.GetDirectories(req.DirectoryPath).OrderBy(d => d, StringComparer.Ordinal).ToArray();
                    result.ShortDirectories = result.Directories.Select(Path.GetFileName).ToArray();
                }
                if (req.GetFiles)
                {
                    string ext = (req.FileExtension ?? "").TrimStart('*').TrimStart('.');
                    result.Files = Directory.GetFiles(req.DirectoryPath, ext == "" ? "*" : "*." + ext).OrderBy(f => f, StringComparer.Ordinal).ToArray();
                    result.ShortFileNames = result.Files.Select(Path.GetFileName).ToArray();
                }
            }
            return r.Reply(result);
        }
    }
}
