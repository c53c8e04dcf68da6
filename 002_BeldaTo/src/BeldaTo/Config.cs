/*
 * Finds out which platform and version an engine runs on, picks the matching engine and update zip
 * packages, downloads them by FTP or HTTP into a "FENREVEL Downloads" folder beside the
 * application folder, loads them into memory, deletes the files and sends both byte arrays to the
 * engine. The engine is reached through the object returned by GetOPCWCF. Both the version query
 * and the update choose between protobuf packets and ClassByteConvert object arrays with the same
 * test on m_LastWelreZoVersion and UseProtobuf. An exception in the update path resets
 * m_LastWelreZoVersion and removes the node from m_colOPCWCF. The same class also lists the
 * server's version lines newest-first, and the GetDatabaseData overloads fill in defaults and
 * forward to localGetDatabaseData.
 */
namespace BeldaTo
{
    public partial class Config
    {
        /// <summary>
        /// Returns "Success", a readable error text, the engine's own error string, or plain
        /// "Error" after any exception. Only an empty string in either custom path argument selects
        /// the default server, where the version lists decide the folder. A non-empty path is used
        /// as the full download location as given. The version lists are read only when the engine
        /// custom path is empty.
        /// </summary>
        private string localUpdateFENREVELVersion(string NetworkNode, string RemoteSCADAHostingName, string CustomServerFilePathFENREVEL, string CustomServerFilePathFENREVELUpdate, string FTPUser, string FTPPassword)
        {
            // A blank node means localhost, and this same value is the key removed from
            // m_colOPCWCF in the catch at the end.
            if (string.IsNullOrEmpty(NetworkNode))
                NetworkNode = "localhost";
            IOPCWCF iabOPC = null;
            try
            {
                // The connection object is used for the version query, and its UseProtobuf result
                // picks the wire format for both the query and the final update.
                iabOPC = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
                // An engine whose stored version is below 274 gets this message before any network
                // traffic or download happens.
                if ((m_LastWelreZoVersion < 274))
                {
                    // old version
                    return "Error - UpdateFENREVELVersion is not supported in the FENREVEL Engine, update the version of FENREVEL.";
                }

                string strURL = "https://filedownloads.example/";
                string strSubFolder = null;
                string strUpdateSubFolder = null;
                bool IsNetCore = false;
                bool IsWindows = false;
                bool IsLinux = false;
                string strVersion = null;
                // Stays "x64" when the reply carries no processor type, so the Linux switches
                // below fall to their default case.
                string ProcessorType = "x64";

                // retrieve the platform and running version of the engine
                if (m_LastWelreZoVersion >= 300 && iabOPC.UseProtobuf())
                {
                    // Protobuf query: the int 6 is serialized as the request body, wrapped in a
                    // packet with command 300, and the reply is read as Response_GetVersion_6.
                    var requestStream = new System.IO.MemoryStream();
                    int VersionRequest = 6;
                    ProtoBuf.Serializer.Serialize<int>(requestStream, VersionRequest);
                    byte[] requestBytes = requestStream.ToArray();
                    var packetStream = new System.IO.MemoryStream();
                    var packet = new FENREVELPacket();
                    // A hosting name turns the packet into a version 2 packet with LDCMode 1 and
                    // the host name. Otherwise it is a version 1 packet, and the update packet
                    // further down is built the same way.
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        packet.Version = 2;
                        packet.LDCMode = 1;
                        packet.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                    {
                        packet.Version = 1;
                    }

                    packet.CommandNumber = 300;
                    packet.DataAsBytes = requestBytes;
                    ProtoBuf.Serializer.Serialize<FENREVELPacket>(packetStream, packet);
                    byte[] packetBytes = packetStream.ToArray();
                    // The last argument tells SecureFENREVELProtobuf whether the call goes to a
                    // remote hosting name, and the same credentials helpers are passed on every
                    // call in this method.
                    var versionResponse = ProtoBuf.Serializer.Deserialize<Response_GetVersion_6>(new System.IO.MemoryStream(iabOPC.SecureFENREVELProtobuf(packetBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    IsNetCore = versionResponse.IsNetCore;
                    IsWindows = versionResponse.WinOS;
                    IsLinux = versionResponse.LinuxOS;
                    strVersion = versionResponse.AssemblyVersion;
                    ProcessorType = versionResponse.ProcessorType;
                }
                else
                {
                    // Legacy query: a remote call is the array {2, 1, host, "", method, args} and
                    // a local call is {1, method, args}. Both are round-tripped as bytes through
                    // ClassByteConvert and SecureWelreZo.
                    object[] VersionResult = null;
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        object[] RemoteCall = new object[] { 2, 1, RemoteSCADAHostingName, "", "GetVersion", new object[] { 5 } };
                        VersionResult = ClassByteConvert.FromByte(iabOPC.SecureWelreZo(ClassByteConvert.ToByte(RemoteCall)));
                    }
                    else
                    {
                        object[] LocalCall = new object[] { 1, "GetVersion", new object[] { 5 } };
                        VersionResult = ClassByteConvert.FromByte(iabOPC.SecureWelreZo(ClassByteConvert.ToByte(LocalCall)));
                    }

                    // Reply slots 1 to 4 hold the .NET Core, Windows and Linux flags and the
                    // version text. Slot 0 is not read here.
                    IsNetCore = System.Convert.ToBoolean(VersionResult[1]);
                    IsWindows = System.Convert.ToBoolean(VersionResult[2]);
                    IsLinux = System.Convert.ToBoolean(VersionResult[3]);
                    strVersion = System.Convert.ToString(VersionResult[4]);
                    // The processor type is read only when the reply has at least seven entries.
                    // With six or fewer entries it stays "x64".
                    if (VersionResult.GetLength(0) > 6)
                        ProcessorType = System.Convert.ToString(VersionResult[6]);
                }

                // Linux is tested first, so a Linux engine that also reports .NET Core still gets
                // a linux folder. For example, Linux with "arm64" gives "linux-arm64/" and
                // "linux-arm64-update/", while a non-Linux .NET Core engine gives "win-core/".
                if (IsLinux)
                {
                    switch (ProcessorType)
                    {
                        case "arm":
                            strSubFolder = "linux-arm/";
                            strUpdateSubFolder = "linux-arm-update/";
                            break;
                        case "arm64":
                            strSubFolder = "linux-arm64/";
                            strUpdateSubFolder = "linux-arm64-update/";
                            break;
                        default:
                            strSubFolder = "linux/";
                            strUpdateSubFolder = "linux-update/";
                            break;
                    }
                }
                else if (IsNetCore)
                {
                    strSubFolder = "win-core/";
                    strUpdateSubFolder = "win-core-update/";
                }
                else
                {
                    strSubFolder = "windows/";
                    strUpdateSubFolder = "windows-update/";
                }

                string strFullVersion = "";
                string strLatestVersion = "";
                string strUpdateLatestVersion = "";
                // Version lookup on the default server happens only when no custom engine path was
                // given. With a custom path, strLatestVersion and strUpdateLatestVersion stay
                // empty.
                if (CustomServerFilePathFENREVEL == "")
                {
                    // if the download server can't be reached the download further on reports the error
                    try
                    {
                        // Any exception in this block is swallowed and the method goes on to the
                        // download. That covers a failed request, an empty list or a running
                        // version that will not parse. Only an empty but successful response
                        // returns early.
                        var versionClient = new System.Net.WebClient();
                        versionClient.Headers.Add("User-Agent: BeldaTo assembly");
                        string strVersions = versionClient.DownloadString(strURL + "fenrevel-versions.txt");
                        if (string.IsNullOrEmpty(strVersions))
                            return "Could not access download server from Internet.";
                        var colVersions = new System.Collections.Generic.List<string>();
                        // Lines are split on Environment.NewLine and blank lines are dropped, so
                        // each remaining line counts as one version entry.
                        foreach (var strLine in strVersions.Split(new string[] { System.Environment.NewLine }, System.StringSplitOptions.RemoveEmptyEntries))
                            colVersions.Add(strLine);
                        colVersions.Sort(CompareVersionNumbers);
                        strLatestVersion = colVersions[colVersions.Count - 1];
                        strFullVersion = strLatestVersion;
                        if (strFullVersion.StartsWith("V"))
                            strFullVersion = strFullVersion.Remove(0, 1);
                        string[] astrLatestVersionSplit = strFullVersion.Split('.');
                        string[] astrRunningVersionSplit = strVersion.Split('.');
                        int LatestVersionA = 0;
                        int LatestVersionB = 0;
                        int LatestVersionC = 0;
                        int RunningVersionA = 0;
                        int RunningVersionB = 0;
                        int RunningVersionC = 0;
                        // A latest-version part that fails to parse stays 0, and a failure partway
                        // keeps the parts already parsed. Only the first three parts are compared,
                        // so a fourth part never affects the check.
                        try
                        {
                            LatestVersionA = System.Convert.ToInt32(astrLatestVersionSplit[0]);
                            LatestVersionB = System.Convert.ToInt32(astrLatestVersionSplit[1]);
                            LatestVersionC = System.Convert.ToInt32(astrLatestVersionSplit[2]);
                        }
                        catch (System.Exception)
                        {
                        }

                        RunningVersionA = System.Convert.ToInt32(astrRunningVersionSplit[0]);
                        RunningVersionB = System.Convert.ToInt32(astrRunningVersionSplit[1]);
                        RunningVersionC = System.Convert.ToInt32(astrRunningVersionSplit[2]);
                        if (RunningVersionA == LatestVersionA && RunningVersionB == LatestVersionB && RunningVersionC == LatestVersionC)
                        {
                            // nothing to download, already latest version
                            return "FENREVEL is already latest version, no upgrade is required.  Running version " + strVersion;
                        }
                    }
                    catch (System.Exception)
                    {
                    }

                    // The update package has its own version list, read the same way. If this read
                    // fails, strUpdateLatestVersion stays empty.
                    try
                    {
                        var updateVersionClient = new System.Net.WebClient();
                        updateVersionClient.Headers.Add("User-Agent: BeldaTo assembly");
                        string strUpdateVersions = updateVersionClient.DownloadString(strURL + "fenrevel-update-versions.txt");
                        if (string.IsNullOrEmpty(strUpdateVersions))
                            return "Could not access download server from Internet.";
                        var colUpdateVersions = new System.Collections.Generic.List<string>();
                        foreach (var strLine in strUpdateVersions.Split(new string[] { System.Environment.NewLine }, System.StringSplitOptions.RemoveEmptyEntries))
                            colUpdateVersions.Add(strLine);
                        colUpdateVersions.Sort(CompareVersionNumbers);
                        strUpdateLatestVersion = colUpdateVersions[colUpdateVersions.Count - 1];
                    }
                    catch (System.Exception)
                    {
                    }
                }

                string strFilenameUpdate = null;
                string strFilename = null;
                string strFolderNameUpdate = null;
                string strFolderName = null;
                // Package names follow the same Linux, then .NET Core, then Windows order as the
                // folder choice above, so the folder and file always match.
                if (IsLinux)
                {
                    switch (ProcessorType)
                    {
                        case "arm":
                            strFilenameUpdate = "fenrevel-update-linux-arm.zip";
                            strFilename = "fenrevel-linux-arm.zip";
                            break;
                        case "arm64":
                            strFilenameUpdate = "fenrevel-update-linux-arm64.zip";
                            strFilename = "fenrevel-linux-arm64.zip";
                            break;
                        default:
                            strFilenameUpdate = "fenrevel-update-linux.zip";
                            strFilename = "fenrevel-linux.zip";
                            break;
                    }
                }
                else if (IsNetCore)
                {
                    strFilenameUpdate = "fenrevel-update-win.zip";
                    strFilename = "fenrevel-win.zip";
                }
                else
                {
                    strFilenameUpdate = "fenrevel-update-windows.zip";
                    strFilename = "fenrevel-windows.zip";
                }

                // Dropping the last four characters strips ".zip", so "fenrevel-linux-arm.zip"
                // becomes "fenrevel-linux-arm". These names are sent to the engine as the zip
                // subdirectory names.
                strFolderNameUpdate = strFilenameUpdate.Remove(strFilenameUpdate.Length - 4);
                strFolderName = strFilename.Remove(strFilename.Length - 4);

                // This relies on BaseDirectory ending with a separator. Removing that last
                // character and then cutting at the last remaining separator gives the parent
                // folder, so "/opt/app/bin/" becomes "/opt/app" and downloads go to
                // "/opt/app/FENREVEL Downloads".
                string strAppPath = System.AppDomain.CurrentDomain.BaseDirectory;
                strAppPath = strAppPath.Remove(strAppPath.Length - 1);
                int FileSlashPos = strAppPath.LastIndexOf(System.IO.Path.DirectorySeparatorChar);
                if (FileSlashPos > -1)
                    strAppPath = strAppPath.Remove(FileSlashPos);
                string strFTPFolder = strAppPath + System.IO.Path.DirectorySeparatorChar;
                string strDownloadPath = "FENREVEL Downloads";
                string strFTPFpath = strFTPFolder + strDownloadPath;
                // Both local zip names are fixed, so each run reuses the same two file paths in
                // the downloads folder.
                string strZipFilePath = strFTPFpath + System.IO.Path.DirectorySeparatorChar + "fenrevel-file.zip";
                string strZipFilePathUpdate = strFTPFpath + System.IO.Path.DirectorySeparatorChar + "fenrevel-update-file.zip";
                string strFTP_Download_FilePath_Update = null;
                string strFTP_Download_FilePath = null;
                if (CustomServerFilePathFENREVEL == "")
                    strFTP_Download_FilePath = strURL + strSubFolder + strLatestVersion + "/" + strFilename;
                else
                    strFTP_Download_FilePath = CustomServerFilePathFENREVEL;
                if (CustomServerFilePathFENREVELUpdate == "")
                    strFTP_Download_FilePath_Update = strURL + strUpdateSubFolder + strUpdateLatestVersion + "/" + strFilenameUpdate;
                else
                    strFTP_Download_FilePath_Update = CustomServerFilePathFENREVELUpdate;

                // The folder is created here so that a failure gives a folder-specific message
                // before any download starts.
                if (!System.IO.Directory.Exists(strFTPFpath))
                {
                    try
                    {
                        System.IO.Directory.CreateDirectory(strFTPFpath);
                        if (!System.IO.Directory.Exists(strFTPFpath))
                            return "Directory " + strFTPFpath + " could not be created for download.";
                    }
                    catch
                    {
                        return "Directory " + strFTPFpath + " could not be created for download.";
                    }
                }

                // The update package is fetched first. If it fails, the engine package is not
                // fetched at all. Download reports success only with the literal "Success".
                string strResult = Download(strFTPFpath, strFTP_Download_FilePath_Update, strZipFilePathUpdate, FTPUser, FTPPassword);
                if (strResult != "Success")
                    return "Error downloading latest FENREVEL Update application from server. - " + strResult;
                strResult = Download(strFTPFpath, strFTP_Download_FilePath, strZipFilePath, FTPUser, FTPPassword);
                if (strResult != "Success")
                    return "Error downloading latest FENREVEL version from server. - " + strResult;

                byte[] bytDataFENREVEL = null;
                byte[] bytDataUpdate = null;
                try
                {
                    // Both files are read fully into memory because they are deleted next and sent
                    // as byte arrays. If a read fails, the method returns and the files are left
                    // on disk.
                    bytDataFENREVEL = System.IO.File.ReadAllBytes(strZipFilePath);
                    bytDataUpdate = System.IO.File.ReadAllBytes(strZipFilePathUpdate);
                }
                catch (System.Exception ex)
                {
                    return "Error reading downloaded file. - " + ex.Message;
                }

                // delete downloaded files
                strResult = DeleteFile(strZipFilePathUpdate);
                // A failed deletion aborts the update, even though both packages are already in
                // memory.
                if (strResult != "Success")
                    return "Error deleting " + strZipFilePathUpdate + " - " + strResult;
                strResult = DeleteFile(strZipFilePath);
                if (strResult != "Success")
                    return "Error deleting " + strZipFilePath + " - " + strResult;

                // This repeats the test used for the version query, so an engine queried by
                // protobuf is also updated by protobuf.
                if (m_LastWelreZoVersion >= 300 && iabOPC.UseProtobuf())
                {
                    var updateRequest = new Update_Version();
                    updateRequest.Version = 1;
                    // Below 311 the request carries the user and encrypted password. From 311 on
                    // with a hosting name, the user is empty and the password field holds
                    // ComputeABAsString of both. From 311 on with a local engine, neither field is
                    // set.
                    if (m_LastWelreZoVersion < 311)
                    {
                        updateRequest.UserName = theUser();
                        updateRequest.EncryptedPassword = theEncryptedPassword();
                    }
                    else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        updateRequest.UserName = "";
                        updateRequest.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
                    }

                    updateRequest.FENREVELBytes = bytDataFENREVEL;
                    updateRequest.UpdateBytes = bytDataUpdate;
                    updateRequest.EngineZipSubDirectory = strFolderName;
                    updateRequest.UpdateZipSubDirectory = strFolderNameUpdate;
                    var updateStream = new System.IO.MemoryStream();
                    ProtoBuf.Serializer.Serialize<Update_Version>(updateStream, updateRequest);
                    byte[] updateBytes = updateStream.ToArray();
                    var updatePacketStream = new System.IO.MemoryStream();
                    var updatePacket = new FENREVELPacket();
                    if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                    {
                        updatePacket.Version = 2;
                        updatePacket.LDCMode = 1;
                        updatePacket.LDCHost = RemoteSCADAHostingName;
                    }
                    else
                    {
                        updatePacket.Version = 1;
                    }

                    // Command 18 carries the serialized Update_Version request. The
                    // Result_And_ErrorString reply maps to "Success", or else to the engine's
                    // error string.
                    updatePacket.CommandNumber = 18;
                    updatePacket.DataAsBytes = updateBytes;
                    ProtoBuf.Serializer.Serialize<FENREVELPacket>(updatePacketStream, updatePacket);
                    byte[] updatePacketBytes = updatePacketStream.ToArray();
                    var updateResult = ProtoBuf.Serializer.Deserialize<Result_And_ErrorString>(new System.IO.MemoryStream(iabOPC.SecureFENREVELProtobuf(updatePacketBytes, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
                    if (updateResult.Success)
                        return "Success";
                    return updateResult.ErrorString;
                }

                // Legacy payload order: marker 1, engine bytes, update bytes, engine folder name,
                // update folder name. It is wrapped with marker 1 and the credentials in a
                // SecureUpdateFENREVELVersion call.
                object[] UpdateData = new object[] { 1, bytDataFENREVEL, bytDataUpdate, strFolderName, strFolderNameUpdate };
                object[] UpdateResult = null;
                if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
                {
                    object[] RemoteUpdateCall = new object[] { 2, 1, RemoteSCADAHostingName, "", "SecureUpdateFENREVELVersion", new object[] { 1, theUser(), theEncryptedPassword(), UpdateData } };
                    UpdateResult = ClassByteConvert.FromByte(iabOPC.SecureWelreZo(ClassByteConvert.ToByte(RemoteUpdateCall)));
                }
                else
                {
                    object[] LocalUpdateCall = new object[] { 1, "SecureUpdateFENREVELVersion", new object[] { 1, theUser(), theEncryptedPassword(), UpdateData } };
                    UpdateResult = ClassByteConvert.FromByte(iabOPC.SecureWelreZo(ClassByteConvert.ToByte(LocalUpdateCall)));
                }

                // A null reply gets a communication message. Otherwise slot 0 equal to "Success"
                // means success, and any other value returns slot 1 as the error text.
                if (UpdateResult == null)
                    return "Error communicating to Engine to send updates.";
                if (System.Convert.ToString(UpdateResult[0]) == "Success")
                    return "Success";
                return System.Convert.ToString(UpdateResult[1]);
            }
            catch (System.Exception)
            {
                m_LastWelreZoVersion = 0; // service might have restarted, need new error report and other parameters such as IsWindows
                try
                {
                    // A failing removal is ignored so the method still reaches its "Error" return.
                    m_colOPCWCF.Remove(NetworkNode);
                }
                catch (System.Exception)
                {
                }

                return "Error"; // trigger auto-connect upon next request of data
            }
        }

        /// <summary>
        /// Returns "Success" or the message of the first exception, and callers compare against
        /// that literal. The credentials are used only on the FTP branch.
        /// </summary>
        private string Download(string FTPFolder, string Download_FilePath, string ZipFilePath, string FTPUserName, string FTPPassword)
        {
            try
            {
                if (!System.IO.Directory.Exists(FTPFolder))
                {
                    System.IO.Directory.CreateDirectory(FTPFolder);
                }

                var FTPMode = false;


                // FTP mode is chosen when the path starts with "ftp:" or "ftp." in any letter
                // case. For example, "FTP.host/a.zip" selects FTP.
                if (Download_FilePath.ToLower().StartsWith("ftp:") | Download_FilePath.ToLower().StartsWith("ftp."))
                    FTPMode = true;
                if (FTPMode)
                {
                    // The FTP response stream is copied into a file created at ZipFilePath, which
                    // replaces any earlier file of that name.
                    var reqFTP = (System.Net.FtpWebRequest)System.Net.FtpWebRequest.Create(Download_FilePath);
                    reqFTP.Credentials = new System.Net.NetworkCredential(FTPUserName, FTPPassword);
                    reqFTP.Method = System.Net.WebRequestMethods.Ftp.DownloadFile;
                    System.IO.Stream ftpStream = reqFTP.GetResponse().GetResponseStream();
                    System.IO.Stream outputStream = System.IO.File.Create(ZipFilePath);
                    ftpStream.CopyTo(outputStream);
                    outputStream.Close();
                }
                else
                {
                    // Non-FTP paths go through WebClient.DownloadFile with no credentials and no
                    // User-Agent header.
                    var client = new System.Net.WebClient();
                    client.DownloadFile(Download_FilePath, ZipFilePath);
                }
            }
            catch (System.Exception ex)
            {
                return ex.Message;
            }

            return "Success";
        }

        /// <summary>
        /// Returns "Success" when the file was deleted or was not there at all, and otherwise the
        /// exception message.
        /// </summary>
        private string DeleteFile(string FilePath)
        {
            try
            {
                if (System.IO.File.Exists(FilePath))
                    System.IO.File.Delete(FilePath);
            }
            catch (System.Exception ex)
            {
                return ex.Message;
            }

            return "Success";
        }

        // Orders version lines by their numbers (a leading V ignored), so 10.0.0.1 comes after
        // 9.0.0.4; lines that are not version numbers compare as text.
        private static int CompareVersionNumbers(string a, string b)
        {
            // TrimStart removes every leading V. When either side does not parse as a Version,
            // string.Compare orders them by culture-sensitive text comparison.
            return System.Version.TryParse(a.TrimStart('V'), out var va) && System.Version.TryParse(b.TrimStart('V'), out var vb) ? va.CompareTo(vb) : string.Compare(a, b);
        }

        /// <summary>
        /// An empty path selects the default version list and empty FTP credentials. This overload
        /// and the one below fill in blanks for the arguments they lack.
        /// </summary>
        public string[] GetAvailableVersionsFromDownloadServer()
        {
            return localGetAvailableVersionsFromDownloadServer("", "", "");
        }

        public string[] GetAvailableVersionsFromDownloadServer(string CustomServerFilePath)
        {
            return localGetAvailableVersionsFromDownloadServer(CustomServerFilePath, "", "");
        }

        public string[] GetAvailableVersionsFromDownloadServer(string CustomServerFilePath, string FTPUser, string FTPPassword)
        {
            return localGetAvailableVersionsFromDownloadServer(CustomServerFilePath, FTPUser, FTPPassword);
        }

        /// <summary>
        /// Returns the version lines newest-first. Failures come back as a single entry starting
        /// with "Error - " rather than as an exception, so callers must check the first entry.
        /// </summary>
        private string[] localGetAvailableVersionsFromDownloadServer(string CustomServerFilePath, string FTPUserName, string FTPPassword)
        {
            string strFilePath = "";
            bool FTPMode = false;
            if (string.IsNullOrEmpty(CustomServerFilePath))
            {
                strFilePath = "https://filedownloads.example/fenrevel-versions.txt";
            }
            else
            {
                strFilePath = CustomServerFilePath;
            }

            // Uses the same FTP detection rule as Download: the path starts with "ftp:" or "ftp."
            // in any case.
            if (strFilePath.ToLower().StartsWith("ftp:") | strFilePath.ToLower().StartsWith("ftp."))
                FTPMode = true;
            try
            {
                // On the FTP branch the list is first written to this file in the application
                // folder and then read back. The file remains there and is overwritten on the next
                // FTP call.
                string LocalFileLocation = System.AppDomain.CurrentDomain.BaseDirectory + @"fenrevel-versions.txt";
                string Result = null;
                if (FTPMode)
                {
                    // Get the object used to communicate with the server.
                    var reqFTP = (System.Net.FtpWebRequest)System.Net.FtpWebRequest.Create(strFilePath);
                    reqFTP.Credentials = new System.Net.NetworkCredential(FTPUserName, FTPPassword);
                    reqFTP.Method = System.Net.WebRequestMethods.Ftp.DownloadFile;
                    System.IO.Stream ftpStream = reqFTP.GetResponse().GetResponseStream();
                    System.IO.Stream outputStream = System.IO.File.Create(LocalFileLocation);
                    ftpStream.CopyTo(outputStream);
                    outputStream.Close();
                    var objReader = new System.IO.StreamReader(LocalFileLocation);
                    Result = objReader.ReadToEnd();
                    objReader.Close();
                }
                else
                {
                    // On the HTTP branch the list is read straight into a string with the same
                    // User-Agent header used by the update code, and no local file is written.
                    var client = new System.Net.WebClient();
                    client.Headers.Add("User-Agent: BeldaTo assembly");
                    Result = client.DownloadString(strFilePath);
                }

                // An empty list becomes a one-entry error array that names the path that was read.
                if (string.IsNullOrEmpty(Result))
                    return new string[] { "Error - FENREVEL Versions could not be read from server " + strFilePath };
                string[] astrResult = Result.Split(new string[] { System.Environment.NewLine }, System.StringSplitOptions.RemoveEmptyEntries);
                var colVersions = new System.Collections.Generic.List<string>();
                foreach (var strLine in astrResult)
                    colVersions.Add(strLine);
                // Sorting is ascending by CompareVersionNumbers, and a single line needs no sort.
                if (colVersions.Count > 1)
                    colVersions.Sort(CompareVersionNumbers);
                var retVersions = new string[colVersions.Count];
                int i = colVersions.Count - 1;
                foreach (var value in colVersions)
                {
                    retVersions[i] = value;
                    i -= 1;
                }

                return retVersions;
            }
            catch (System.Exception ex)
            {
                // Any exception during the download or parse becomes a single error entry with the
                // exception message appended.
                return new string[] { "Error - Version from server verifcation failed.  " + ex.Message };
            }
        }

        [System.ComponentModel.Description("The GetDataHistory Function returns a DataTable of values from the local or remote service by obtaining database values where the service is running.\rReturns blank DataTable if service is not reachable.\rDBProvider is the database provider type to use.\rDBServer is the database server to connect to.  Not applicable for MS Access and Oracle.\rTableOrView is the table name or view name to query the data from.\rMSSQLWindowsAuthentication - when connecting with SQL Server use Windows Authentication.  When false specify the DBUser and DBPassword for SQL user login.\rDBUser is the user name for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rDBPassword is the password for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rFieldNames is a string array containing the field names to query from the table for view.\rDataTypes is an array of field data types for the fields.\rUseDates will enable using the StartDate and EndDate.\rStartDate as the start date and time of history to retrieve.\rEndDate as the end date and time of history to retrieve.\rQueryString is the WHERE condition to append to the query.  When blank it is not used.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public System.Data.DataTable GetDatabaseData(DBProviderTypes DBProvider, string DBServer, string Database, string TableOrView, bool MSSQLWindowsAuthentication, string DBUser, string DBPassword, string[] FieldNames, FieldDataTypes[] DataTypes, bool UseDates, string DateTimeFieldName, System.DateTime StartDate, System.DateTime EndDate, string QueryString)
        {
            // The error text stays in this local and is never returned, and the call goes to
            // "localhost" with no hosting name.
            string ErrorString = "Success";
            return localGetDatabaseData(DBProvider, DBServer, Database, TableOrView, MSSQLWindowsAuthentication, DBUser, DBPassword, FieldNames, DataTypes, UseDates, DateTimeFieldName, StartDate, EndDate, QueryString, "localhost", ref ErrorString,"");
        }

        [System.ComponentModel.Description("The GetDataHistory Function returns a DataTable of values from the local or remote service by obtaining database values where the service is running.\rReturns blank DataTable if service is not reachable.\rDBProvider is the database provider type to use.\rDBServer is the database server to connect to.  Not applicable for MS Access and Oracle.\rTableOrView is the table name or view name to query the data from.\rMSSQLWindowsAuthentication - when connecting with SQL Server use Windows Authentication.  When false specify the DBUser and DBPassword for SQL user login.\rDBUser is the user name for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rDBPassword is the password for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rFieldNames is a string array containing the field names to query from the table for view.\rDataTypes is an array of field data types for the fields.\rUseDates will enable using the StartDate and EndDate.\rStartDate as the start date and time of history to retrieve.\rEndDate as the end date and time of history to retrieve.\rQueryString is the WHERE condition to append to the query.  When blank it is not used.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public System.Data.DataTable GetDatabaseData(DBProviderTypes DBProvider, string DBServer, string Database, string TableOrView, bool MSSQLWindowsAuthentication, string DBUser, string DBPassword, string[] FieldNames, FieldDataTypes[] DataTypes, bool UseDates, string DateTimeFieldName, System.DateTime StartDate, System.DateTime EndDate, string QueryString, string NetworkNode)
        {
            // Same as above, but the caller picks the network node. The error text is still
            // dropped.
            string ErrorString = "Success";
            return localGetDatabaseData(DBProvider, DBServer, Database, TableOrView, MSSQLWindowsAuthentication, DBUser, DBPassword, FieldNames, DataTypes, UseDates, DateTimeFieldName, StartDate, EndDate, QueryString, NetworkNode, ref ErrorString,"");
        }

        [System.ComponentModel.Description("The GetDataHistory Function returns a DataTable of values from the local or remote service by obtaining database values where the service is running.\rReturns blank DataTable if service is not reachable.\rDBProvider is the database provider type to use.\rDBServer is the database server to connect to.  Not applicable for MS Access and Oracle.\rTableOrView is the table name or view name to query the data from.\rMSSQLWindowsAuthentication - when connecting with SQL Server use Windows Authentication.  When false specify the DBUser and DBPassword for SQL user login.\rDBUser is the user name for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rDBPassword is the password for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rFieldNames is a string array containing the field names to query from the table for view.\rDataTypes is an array of field data types for the fields.\rUseDates will enable using the StartDate and EndDate.\rStartDate as the start date and time of history to retrieve.\rEndDate as the end date and time of history to retrieve.\rQueryString is the WHERE condition to append to the query.  When blank it is not used.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public System.Data.DataTable GetDatabaseData(DBProviderTypes DBProvider, string DBServer, string Database, string TableOrView, bool MSSQLWindowsAuthentication, string DBUser, string DBPassword, string[] FieldNames, FieldDataTypes[] DataTypes, bool UseDates, string DateTimeFieldName, System.DateTime StartDate, System.DateTime EndDate, string QueryString, string NetworkNode, ref string ErrorString)
        {
            // The caller's ErrorString is passed by reference, so errors become visible. The
            // hosting name stays empty.
            return localGetDatabaseData(DBProvider, DBServer, Database, TableOrView, MSSQLWindowsAuthentication, DBUser, DBPassword, FieldNames, DataTypes, UseDates, DateTimeFieldName, StartDate, EndDate, QueryString, NetworkNode, ref ErrorString,"");
        }

        [System.ComponentModel.Description("The GetDataHistory Function returns a DataTable of values from the local or remote service by obtaining database values where the service is running.\rReturns blank DataTable if service is not reachable.\rDBProvider is the database provider type to use.\rDBServer is the database server to connect to.  Not applicable for MS Access and Oracle.\rTableOrView is the table name or view name to query the data from.\rMSSQLWindowsAuthentication - when connecting with SQL Server use Windows Authentication.  When false specify the DBUser and DBPassword for SQL user login.\rDBUser is the user name for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rDBPassword is the password for security authentication.  Not applicable if using SQL Server and MSSQLWindowsAuthentication is set to true.\rFieldNames is a string array containing the field names to query from the table for view.\rDataTypes is an array of field data types for the fields.\rUseDates will enable using the StartDate and EndDate.\rStartDate as the start date and time of history to retrieve.\rEndDate as the end date and time of history to retrieve.\rQueryString is the WHERE condition to append to the query.  When blank it is not used.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
        public System.Data.DataTable GetDatabaseData(DBProviderTypes DBProvider, string DBServer, string Database, string TableOrView, bool MSSQLWindowsAuthentication, string DBUser, string DBPassword, string[] FieldNames, FieldDataTypes[] DataTypes, bool UseDates, string DateTimeFieldName, System.DateTime StartDate, System.DateTime EndDate, string QueryString, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
        {
            // Every argument is forwarded unchanged, including the hosting name, so a remote Live
            // Data Cloud service can be reached.
            return localGetDatabaseData(DBProvider, DBServer, Database, TableOrView, MSSQLWindowsAuthentication, DBUser, DBPassword, FieldNames, DataTypes, UseDates, DateTimeFieldName, StartDate, EndDate, QueryString, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
        }
    }
}
