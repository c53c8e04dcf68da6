/*
 * Lists drives, directories, files and registered OPC servers from the service on a network node,
 * optionally relayed through a named hosting service. Each public overload fills in defaults and
 * hands off to a private worker. The worker gets a proxy from GetOPCWCF and reads
 * m_LastWelreZoVersion. From that version it either rejects the call, sends a two-layer protobuf
 * packet through SecureFENREVELProtobuf, or sends nested object arrays through ClassByteConvert
 * and SecureWelreZo. Most failures return an empty array and put the reason in ErrorString; an
 * exception also resets the stored version and drops the node's entry from m_colOPCWCF.
 */
using System;
using System.ComponentModel;

namespace BeldaTo
{
	public partial class Config
	{
		// -----------------------------------
		// CENTRALIZED INTERFACE
		// -----------------------
		private string[] localGetListOfDirectories(string DirectoryPath, bool ReturnFullPath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Returns the drives when DirectoryPath is null or empty, and the subdirectories of
			// DirectoryPath otherwise. Each failure branch returns this empty array and leaves the
			// reason in ErrorString.
			string[] EmptyArray = new string[0];
			if (DirectoryPath == null)
			{
				DirectoryPath = "";
			}
			if (string.IsNullOrEmpty(NetworkNode))
			{
				// An empty node becomes "localhost", which is also the key removed from
				// m_colOPCWCF if the call throws.
				NetworkNode = "localhost";
			}


			bool GetDrivesInstead = false;
			if (string.IsNullOrEmpty(DirectoryPath))
			{
				// An empty path switches the request from directories to drives; this one flag
				// sets both GetDrives and GetDirectories below, so exactly one of them is true.
				GetDrivesInstead = true;
			}

			IOPCWCF theFENREVEL = null;
			// Set before any request so that every success branch reports Success, even one that
			// does not assign ErrorString again.
			ErrorString = "Success";
			try
			{
				string CheckString = DirectoryPath;

				if (!CheckString.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
				{
					CheckString += System.IO.Path.DirectorySeparatorChar.ToString();
				}

				// GetOPCWCF gets both the node and the relay name; an exception from it or from
				// any later step lands in the outer catch.
				theFENREVEL = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// m_LastWelreZoVersion is read only after GetOPCWCF returns. For example, 290
				// takes the object-array path, 300 with UseProtobuf true takes the protobuf path,
				// 300 with UseProtobuf false falls back to object arrays, and 250 gets the
				// unsupported message.
				if (m_LastWelreZoVersion >= 275)
				{
					if (m_LastWelreZoVersion >= 300 && theFENREVEL.UseProtobuf())
                    {
						Browse_File bytSecureBrowseFile = new Browse_File();
						bytSecureBrowseFile.Version = 1;
						// Servers below 311 expect the user and encrypted password inside the
						// request body. From 311 on, credentials go in the body only when relayed
						// through a cloud host: the user name is empty and a value computed from
						// user and password takes its place. A direct call at 311 or later leaves
						// both fields unset and relies on the credentials passed to
						// SecureFENREVELProtobuf.
						if (m_LastWelreZoVersion < 311)
						{
							bytSecureBrowseFile.UserName = theUser();
							bytSecureBrowseFile.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								bytSecureBrowseFile.UserName = "";
								bytSecureBrowseFile.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}
						// Only one listing kind is requested. The extension is "*" because this
						// call asks for directories, not files, so there is nothing to filter.
						bytSecureBrowseFile.GetDrives = GetDrivesInstead;
						bytSecureBrowseFile.GetDirectories = !GetDrivesInstead;
						bytSecureBrowseFile.GetFiles = false;
						bytSecureBrowseFile.DirectoryPath = DirectoryPath;
						bytSecureBrowseFile.FileExtension = "*";
						// The request is serialized twice: first the Browse_File body into bytes,
						// then those bytes become DataAsBytes of a FENREVELPacket that carries the
						// command number.
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, bytSecureBrowseFile);
						byte[] byt2Send = ms.ToArray();

						System.IO.MemoryStream msOP = new System.IO.MemoryStream();
						FENREVELPacket opPacket = new FENREVELPacket();
						// A relayed call uses packet version 2, which adds the relay mode and host
						// name. A direct call uses version 1 without them. The last argument to
						// SecureFENREVELProtobuf signals the same relay choice.
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							opPacket.Version = 2;
							opPacket.LDCMode = Protobuf_FENREVELComms_Enum.LDC_Host_Modes.TransInFENREVELToHost.ToInt();
							opPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							opPacket.Version = 1;
						}

						opPacket.CommandNumber = Protobuf_FENREVELComms_Enum.CommandTypes.BrowseFile.ToInt();
						opPacket.DataAsBytes = byt2Send;
						ProtoBuf.Serializer.Serialize(msOP, opPacket);
						byte[] bytOP = msOP.ToArray();
						// The reply bytes are deserialized straight into Browse_File_Result. The
						// user and encrypted password also travel as arguments, and the bool is
						// true only for a relayed call.
						Browse_File_Result brBrowseResult = ProtoBuf.Serializer.Deserialize<Browse_File_Result>(new System.IO.MemoryStream(theFENREVEL.SecureFENREVELProtobuf(bytOP, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
						if(brBrowseResult.Success)
						{
							// The array is picked from the request mode: Drives in drive mode,
							// Directories for full paths, ShortDirectories for bare names. A null
							// directory array becomes the empty array, while Drives is returned as
							// received.
							if (GetDrivesInstead)
							{
								string[] returnDirectories = brBrowseResult.Drives;
								ErrorString = "Success";
								return returnDirectories;
							}
							else if (ReturnFullPath)
							{
								string[] returnDirectories = brBrowseResult.Directories;
								ErrorString = "Success";
								if (returnDirectories == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnDirectories;
								}
							}
							else
							{
								string[] returnDirectories = brBrowseResult.ShortDirectories;
								ErrorString = "Success";
								if (returnDirectories == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnDirectories;
								}
							}
						}
						else
						{
							// On a reported failure the service's own message is passed through,
							// and the result is the empty array.
							ErrorString = brBrowseResult.ErrorString;
							return EmptyArray;
						}
					}
					else
					{
						// Object-array form of the same request. The inner array is {1, GetDrives,
						// GetDirectories, GetFiles, path, extension}, wrapped as {1, user,
						// encrypted password, inner}. That is wrapped again with the call name
						// "SecureBrowseFile", or with version 2, relay mode, host and an empty
						// string when relayed.
						object[] returnedSecDirs = null;
						object[] tmpByteArrayFunc = new object[]{ 1, GetDrivesInstead, !GetDrivesInstead, false, DirectoryPath, "*" };
						object[] tmpSecureArray = new object[]{ 1, theUser(), theEncryptedPassword(), tmpByteArrayFunc };
						// This inner catch reports a transport error without resetting the stored
						// version or the cached proxy, unlike the outer catch.
						try
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								object[] protoSecureCallSecureInfo = new object[] { 2, (int)Protobuf_FENREVELComms_Enum.LDC_Host_Modes.TransInFENREVELToHost, RemoteSCADAHostingName, "", "SecureBrowseFile", tmpSecureArray };
								returnedSecDirs = (object[])ClassByteConvert.FromByte(theFENREVEL.SecureWelreZo(ClassByteConvert.ToByte(protoSecureCallSecureInfo)));
							}
							else
							{
								object[] protoSecureCallSecureInfo = new object[] { 1, "SecureBrowseFile", tmpSecureArray };
								returnedSecDirs = (object[])ClassByteConvert.FromByte(theFENREVEL.SecureWelreZo(ClassByteConvert.ToByte(protoSecureCallSecureInfo)));
							}
						}
						catch (Exception ex)
						{
							ErrorString = "Error obtaining directories. " + ex.Message;
							return EmptyArray;
						}
						// The reply array has its status text at [0]. On success, [1] holds
						// drives, [2] full directory paths and [3] short directory names. On
						// failure, [1] holds the error message.
						if (returnedSecDirs == null)
						{
							ErrorString = "Error obtaining directories.";
							return EmptyArray;
						}
						else if (returnedSecDirs[0].ToString() == "Success")
						{
							if (GetDrivesInstead)
							{
								string[] returnDirectories = (string[])returnedSecDirs[1];
								ErrorString = "Success";
								return returnDirectories;
							}
							else if (ReturnFullPath)
							{
								string[] returnDirectories = (string[])returnedSecDirs[2];
								ErrorString = "Success";
								if (returnDirectories == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnDirectories;
								}
							}
							else
							{
								string[] returnDirectories = (string[])returnedSecDirs[3];
								ErrorString = "Success";
								if (returnDirectories == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnDirectories;
								}

							}

						}
						else
						{
							// Any status other than "Success" is treated as failure, and element 1
							// is taken as the message.
							ErrorString = returnedSecDirs[1].ToString();
							return EmptyArray;
						}


					}
				}
				else
				{
					// Versions below 275 are refused before any request is built.
					ErrorString = "The version of FENREVEL Engine does not support this function.  Update the FENREVEL Engine.";
					return EmptyArray;
				}
			}
			catch (Exception ex)
			{
				// Setting the version to 0 and removing the node's proxy drops the cached
				// connection state for that node. A failing Remove is swallowed so that the
				// original exception message is still reported.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error obtaining directories.  Exception: " + ex.Message;
				return EmptyArray;
			}
		}


		/// <summary>
		/// Each GetListOfFiles overload fills in missing arguments and forwards to
		/// localGetListOfFiles. This one uses localhost, a direct connection and a discarded
		/// ErrorString, so its caller sees only the array.
		/// </summary>
		[Description("The GetListOfFiles function returns a list of files for the path provided from the FENREVEL Engine system.\rReturns a string array of files or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the files from.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rFileExtension is a string containing the extension to filter files upon.  Use * to return all files.\rReturnFullPath when set to true will return the full file path for each file name.  When set to false only the file names without the full directory path will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetListOfFiles(string DirectoryPath, string FileExtension, bool ReturnFullPath)
		{
			string ErrorString = "Success";
			return localGetListOfFiles(DirectoryPath, FileExtension, ReturnFullPath, "localhost", ref ErrorString, "");
		}

		[Description("The GetListOfFiles function returns a list of files for the path provided from the FENREVEL Engine system.\rReturns a string array of files or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the files from.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rFileExtension is a string containing the extension to filter files upon.  Use * to return all files.\rReturnFullPath when set to true will return the full file path for each file name.  When set to false only the file names without the full directory path will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetListOfFiles(string DirectoryPath, string FileExtension, bool ReturnFullPath, string NetworkNode)
		{
			// An empty node means localhost. The error text stays local to this overload.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetListOfFiles(DirectoryPath, FileExtension, ReturnFullPath, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetListOfFiles function returns a list of files for the path provided from the FENREVEL Engine system.\rReturns a string array of files or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the files from.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rFileExtension is a string containing the extension to filter files upon.  Use * to return all files.\rReturnFullPath when set to true will return the full file path for each file name.  When set to false only the file names without the full directory path will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetListOfFiles(string DirectoryPath, string FileExtension, bool ReturnFullPath, string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// The worker assigns ErrorString before every return, so the value passed in never
			// reaches the caller. This check only replaces a null or empty value.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetListOfFiles(DirectoryPath, FileExtension, ReturnFullPath, NetworkNode, ref ErrorString, "");
		}

		[Description("The GetListOfFiles function returns a list of files for the path provided from the FENREVEL Engine system.\rReturns a string array of files or an empty string array if an error occurs.  Use the ErrorString to see what the error is.\rDirectoryPath is a string containing the directory path to return the files from.  The DirectoryPath should end with a directory seperator character for the operating system.  \\ for Windows / for Linux.\rFileExtension is a string containing the extension to filter files upon.  Use * to return all files.\rReturnFullPath when set to true will return the full file path for each file name.  When set to false only the file names without the full directory path will be returned.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")]
		public string[] GetListOfFiles(string DirectoryPath, string FileExtension, bool ReturnFullPath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// An empty RemoteSCADAHostingName means a direct connection; a non-empty one makes the
			// worker build relayed requests.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetListOfFiles(DirectoryPath, FileExtension, ReturnFullPath, NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private string[] localGetListOfFiles(string DirectoryPath, string FileExtension, bool ReturnFullPath, string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Returns the files in DirectoryPath that match FileExtension, as full paths or as
			// bare names. Failures return this empty array with the reason in ErrorString.
			string[] EmptyArray = new string[0];
			if (DirectoryPath == null)
			{
				DirectoryPath = "";
			}
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// Unlike the directory listing, an empty path is an error here rather than a request
			// for drives.
			if (string.IsNullOrEmpty(DirectoryPath))
			{
				ErrorString = "The DirectoryPath was not specified.";
				return EmptyArray;
			}
			IOPCWCF theFENREVEL = null;
			ErrorString = "Success";
			try
			{
				string CheckString = DirectoryPath;

				if (!CheckString.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()))
				{
					CheckString += System.IO.Path.DirectorySeparatorChar.ToString();
				}

				theFENREVEL = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				// The same version gates apply as in localGetListOfDirectories: at least 275 to
				// run at all, and at least 300 plus UseProtobuf for the protobuf packet.
				if (m_LastWelreZoVersion >= 275)
				{
					if (m_LastWelreZoVersion >= 300 && theFENREVEL.UseProtobuf())
					{
						Browse_File bytSecureBrowseFile = new Browse_File();
						bytSecureBrowseFile.Version = 1;
						if (m_LastWelreZoVersion < 311)
						{
							bytSecureBrowseFile.UserName = theUser();
							bytSecureBrowseFile.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								bytSecureBrowseFile.UserName = "";
								bytSecureBrowseFile.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}
						// This is a files-only request, and the caller's FileExtension is passed
						// through as the filter, for example "*" for every file.
						bytSecureBrowseFile.GetDrives = false;
						bytSecureBrowseFile.GetDirectories = false;
						bytSecureBrowseFile.GetFiles = true;
						bytSecureBrowseFile.DirectoryPath = DirectoryPath;
						bytSecureBrowseFile.FileExtension = FileExtension;
						System.IO.MemoryStream ms = new System.IO.MemoryStream();
						ProtoBuf.Serializer.Serialize(ms, bytSecureBrowseFile);
						byte[] byt2Send = ms.ToArray();
						
						System.IO.MemoryStream msOP = new System.IO.MemoryStream();
						FENREVELPacket opPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							opPacket.Version = 2;
							opPacket.LDCMode = Protobuf_FENREVELComms_Enum.LDC_Host_Modes.TransInFENREVELToHost.ToInt();
							opPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							opPacket.Version = 1;
						}
						opPacket.CommandNumber = Protobuf_FENREVELComms_Enum.CommandTypes.BrowseFile.ToInt();
						opPacket.DataAsBytes = byt2Send;
						ProtoBuf.Serializer.Serialize(msOP, opPacket);
						byte[] bytOP = msOP.ToArray();
						Browse_File_Result brBrowseResult = ProtoBuf.Serializer.Deserialize<Browse_File_Result>(new System.IO.MemoryStream(theFENREVEL.SecureFENREVELProtobuf(bytOP, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName))));
						// On success ErrorString keeps the Success value set before the request.
						if(brBrowseResult.Success)
						{
							// Full paths come from Files and bare names from ShortFileNames. A
							// null array becomes the empty array.
							if (ReturnFullPath)
							{
								string[] returnFiles = brBrowseResult.Files;
								if (returnFiles == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnFiles;
								}
							}
							else
							{
								string[] returnFiles = brBrowseResult.ShortFileNames;
								if (returnFiles == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnFiles;
								}
							}
						}
						else
						{
							ErrorString = brBrowseResult.ErrorString;
							return EmptyArray;
						}

					}
					else
					{
						object[] returnedSecDirs = null;
						// The same layout as the directory request with the flags set to files
						// only. In the reply, files are at index 4 for full paths and index 5 for
						// bare names.
						object[] tmpByteArrayFunc = new object[] { 1, false, false, true, DirectoryPath, FileExtension };
						object[] tmpSecureArray = new object[] { 1, theUser(), theEncryptedPassword(), tmpByteArrayFunc };
						try
						{
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								object[] protoSecureCallSecureInfo = new object[] { 2, (int)Protobuf_FENREVELComms_Enum.LDC_Host_Modes.TransInFENREVELToHost, RemoteSCADAHostingName, "", "SecureBrowseFile", tmpSecureArray };
								returnedSecDirs = (object[])ClassByteConvert.FromByte(theFENREVEL.SecureWelreZo(ClassByteConvert.ToByte(protoSecureCallSecureInfo)));
							}
							else
							{
								object[] protoSecureCallSecureInfo = new object[] { 1, "SecureBrowseFile", tmpSecureArray };
								returnedSecDirs = (object[])ClassByteConvert.FromByte(theFENREVEL.SecureWelreZo(ClassByteConvert.ToByte(protoSecureCallSecureInfo)));
							}
						}
						catch (Exception ex)
						{
							ErrorString = "Error obtaining files. " + ex.Message;
							return EmptyArray;
						}
						if (returnedSecDirs == null)
						{
							ErrorString = "Error obtaining files.";
							return EmptyArray;
						}
						else if (returnedSecDirs[0].ToString() == "Success")
						{
							if (ReturnFullPath)
							{
								string[] returnFiles = (string[])returnedSecDirs[4];
								if (returnFiles == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnFiles;
								}
							}
							else
							{
								string[] returnFiles = (string[])returnedSecDirs[5];
								if (returnFiles == null)
								{
									return EmptyArray;
								}
								else
								{
									return returnFiles;
								}

							}

						}
						else
						{
							// A non-success status returns the message at index 1 and an empty
							// array.
							ErrorString = returnedSecDirs[1].ToString();
							return EmptyArray;
						}


					}
				}
				else
				{
					ErrorString = "The version of FENREVEL Engine does not support this function.  Update the FENREVEL Engine.";
					return EmptyArray;
				}
			}
			catch (Exception ex)
			{
				// The recovery matches the directory listing: the stored version goes to 0, the
				// node's proxy is removed from m_colOPCWCF, and the exception message is returned.
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error obtaining files.  Exception: " + ex.Message;
				return EmptyArray;
			}
		}

		/// <summary>
		/// Each GetListOfOPCServers overload defaults the node to localhost and forwards to
		/// localGetListOfOPCServers. Overloads without an ErrorString parameter discard the error
		/// text.
		/// </summary>
		[Description("The GetListOfOPCServers Function returns a list of Registered OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfOPCServers()
		{
			string ErrorString = "Success";
			return localGetListOfOPCServers("localhost", ref ErrorString, "");
		}
		
		[Description("The GetListOfOPCServers Function returns a list of Registered OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfOPCServers(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetListOfOPCServers(NetworkNode, ref ErrorString, "");
		}

		[Description("The GetListOfOPCServers Function returns a list of Registered OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfOPCServers(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// The worker sets ErrorString before doing anything else, so the value passed in is
			// always replaced.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetListOfOPCServers(NetworkNode, ref ErrorString, "");
		}

		[Description("The GetListOfOPCServers Function returns a list of Registered OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfOPCServers(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetListOfOPCServers(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}

		private string[] localGetListOfOPCServers(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// Returns the names of the OPC servers registered on the node, or the empty array with
			// ErrorString set. Only versions of 128 or above are served.
			string[] EmptyArray = new string[0];
			string sInstanceID = null;
			string[] TheResult = null;
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			IOPCWCF theFENREVEL = null;
			ErrorString = "Success";
			try
			{
				theFENREVEL = GetOPCWCF(NetworkNode, RemoteSCADAHostingName);
				if (m_LastWelreZoVersion >= 128)
				{
					// "localhost" is turned into an empty node so that the instance ID gets the
					// prefix "L" for a local node and "R" for a remote one. For example, node
					// "PLANT1" gives "R" followed by InstanceGUID().
					if (NetworkNode == "localhost")
					{
						NetworkNode = "";
					}
					if (string.IsNullOrEmpty(NetworkNode))
					{
						sInstanceID = "L" + ModuleNetworkConnect.InstanceGUID();
					}
					else
					{
						sInstanceID = "R" + ModuleNetworkConnect.InstanceGUID();
					}

					string[] protoReturnString = null;
					if (m_LastWelreZoVersion >= 300 && theFENREVEL.UseProtobuf())
					{
                        System.IO.MemoryStream ms = new System.IO.MemoryStream();
                        // The request body carries an empty NodeName, the instance ID as
                        // SendAppGUID, and SpecVersion 0. The object-array paths below send the
                        // same values in the same order.
                        Get_List_Of_OPCServers_3 bytSecureGetListOfOPCServers = new Get_List_Of_OPCServers_3();
                        bytSecureGetListOfOPCServers.Version = 1;
                        if (m_LastWelreZoVersion < 311)
						{
							bytSecureGetListOfOPCServers.UserName = theUser();
							bytSecureGetListOfOPCServers.EncryptedPassword = theEncryptedPassword();
						}
						else
						{
							if(!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								bytSecureGetListOfOPCServers.UserName = "";
								bytSecureGetListOfOPCServers.EncryptedPassword = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
						}
						bytSecureGetListOfOPCServers.NodeName = "";
						bytSecureGetListOfOPCServers.SendAppGUID = sInstanceID;
						bytSecureGetListOfOPCServers.SpecVersion = 0;
						ProtoBuf.Serializer.Serialize(ms, bytSecureGetListOfOPCServers);
						byte[] byt2Send = ms.ToArray();
						
						System.IO.MemoryStream msOP = new System.IO.MemoryStream();
						FENREVELPacket opPacket = new FENREVELPacket();
						if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
						{
							opPacket.Version = 2;
							opPacket.LDCMode = Protobuf_FENREVELComms_Enum.LDC_Host_Modes.TransInFENREVELToHost.ToInt();
							opPacket.LDCHost = RemoteSCADAHostingName;
						}
						else
						{
							opPacket.Version = 1;
						}
						opPacket.CommandNumber = Protobuf_FENREVELComms_Enum.CommandTypes.SecureGetListOfOPCServers3.ToInt();
						opPacket.DataAsBytes = byt2Send;
						ProtoBuf.Serializer.Serialize(msOP, opPacket);
						byte[] bytOP = msOP.ToArray();
						// Before any unpacking, the raw reply holds serialized bytes rather than a
						// Browse_File_Result.
						byte[] protoresult = theFENREVEL.SecureFENREVELProtobuf(bytOP, theUser(), theEncryptedPassword(), !string.IsNullOrEmpty(RemoteSCADAHostingName));
						bool unpackFailed = false;
						// From version 311 on, the reply is packed. It is unpacked with a key
						// computed from the user and encrypted password and an instance ID. When
						// relayed, that instance ID is the same computed value; when direct, it is
						// the proxy's BaseInstanceID.
						if (m_LastWelreZoVersion >= 311)
						{
							string instanceID = "";
							if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
							{
								instanceID = ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword());
							}
							else
							{
								instanceID = theFENREVEL.BaseInstanceID();
							}
							try
							{
								protoresult = ABFunctions.ConfigUnPack(ABFunctions.ComputeABAsString(theUser(), theEncryptedPassword()), instanceID, protoresult);
							}
							catch (Exception)
							{
								// A failed unpack yields {"Error", "Invalid security access."}, so
								// the shared status check below reports it like a service error.
								protoReturnString = new string[2];
								protoReturnString[0] = "Error";
								protoReturnString[1] = "Invalid security access.";
								unpackFailed = true;
							}
						}
						if (!unpackFailed)
						{
							// Reached when no unpack was needed or the unpack succeeded; the bytes
							// are deserialized as a plain string array.
							protoReturnString = ProtoBuf.Serializer.Deserialize<string[]>(new System.IO.MemoryStream(protoresult));
						}
						
					}
					else if (!string.IsNullOrEmpty(RemoteSCADAHostingName))
					{
						// A relayed object-array call wraps the argument array {1, user, encrypted
						// password, "", instance ID, 0} with version 2, relay mode, host and an
						// empty string.
						object[] protoCallSecureInfo = new object[] { 2, (int)Protobuf_FENREVELComms_Enum.LDC_Host_Modes.TransInFENREVELToHost, RemoteSCADAHostingName, "", "SecureGetListOfOPCServers3", new object[] { 1, theUser(), theEncryptedPassword(), "", sInstanceID, 0 } };
						protoReturnString = (string[])ClassByteConvert.FromByte(theFENREVEL.SecureWelreZo(ClassByteConvert.ToByte(protoCallSecureInfo)));
					}
					else
					{
						object[] protoCallSecureInfo = new object[3];
						protoCallSecureInfo[0] = 1;
						protoCallSecureInfo[1] = "SecureGetListOfOPCServers3";
						protoCallSecureInfo[2] = new object[] { 1, theUser(), theEncryptedPassword(), "", sInstanceID, 0 };
						protoReturnString = (string[])ClassByteConvert.FromByte(theFENREVEL.SecureWelreZo(ClassByteConvert.ToByte(protoCallSecureInfo)));
					}
					// The reply array has its status at [0]. On success the remaining elements are
					// server names; otherwise [1] is the error message.
					if (protoReturnString == null)
					{
						ErrorString = "Error obtaining List of OPC Servers";
					}
					else if (protoReturnString[0] == "Success")
					{
                        // Everything after the status is copied. For example, {"Success", "A",
                        // "B"} has length 3, so TheResult gets 3 - 2 + 1 = 2 slots, and i = 1 and
                        // 2 fill slots 0 and 1 with "A" and "B".
                        TheResult = new string[protoReturnString.GetLength(0) - 2 + 1];
						int upper = protoReturnString.GetLength(0);
						for (int i = 1; i < upper; i++)
                        {
                            TheResult[i-1] = protoReturnString[i];
                        }
					}
					else
					{
						ErrorString = protoReturnString[1];
					}
				}
				else
				{
					// Below version 128 no request is sent.
					ErrorString = "Unable to access service";
					return EmptyArray;
				}

				// TheResult stays null when the reply was null or reported an error; in both cases
				// ErrorString has already been set and the empty array is returned.
				if (TheResult == null)
				{
					return EmptyArray;
				}
				else
				{
					return TheResult;
				}
				
			}
			catch (Exception ex)
			{
				// Same recovery as the other listings. NetworkNode may already have been rewritten
				// from "localhost" to "" by this point, so an empty node is removed as "localhost".
				m_LastWelreZoVersion = 0;
				try
				{
					m_colOPCWCF.Remove(string.IsNullOrEmpty(NetworkNode) ? "localhost" : NetworkNode);
				}
				catch
				{
				}
				ErrorString = "Error obtaining List of OPC Servers\r\nException: " + ex.Message;
				return EmptyArray;
			}
		}

		/// <summary>
		/// Each GetListOfAEOPCServers overload applies the same localhost default and forwards to
		/// localGetListOfAEOPCServers. This one uses a direct connection and discards the error
		/// text.
		/// </summary>
		[Description("The GetListOfAEOPCServers Function returns a list of Registered AE OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfAEOPCServers()
		{
			string ErrorString = "Success";
			return localGetListOfAEOPCServers("localhost", ref ErrorString, "");
		}

		[Description("The GetListOfAEOPCServers Function returns a list of Registered AE OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfAEOPCServers(string NetworkNode)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			string ErrorString = "Success";
			return localGetListOfAEOPCServers(NetworkNode, ref ErrorString, "");
		}

		[Description("The GetListOfAEOPCServers Function returns a list of Registered AE OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfAEOPCServers(string NetworkNode, ref string ErrorString)
		{
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			// As with the other overloads, only a null or empty incoming ErrorString is replaced
			// before forwarding.
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetListOfAEOPCServers(NetworkNode, ref ErrorString, "");
		}

		[Description("The GetListOfAEOPCServers Function returns a list of Registered AE OPC Servers from the Network Node as a String Array.\rReturns empty String Array if no Registered Servers are found or if the FENREVEL Service is not reachable.\rNetworkNode is the name of the network node of the FENREVEL Service to connect to.  Leave blank for localhost connection.\rErrorString will be set to Success when function is successful and an error message when in error.\rRemoteSCADAHostingName is the name of the Live Data Cloud FENREVEL Service to connect to.")] 
		public string[] GetListOfAEOPCServers(string NetworkNode, ref string ErrorString, string RemoteSCADAHostingName)
		{
			// The node is defaulted here before the relay name is passed through unchanged.
			if (string.IsNullOrEmpty(NetworkNode))
			{
				NetworkNode = "localhost";
			}
			if (string.IsNullOrEmpty(ErrorString))
			{
				ErrorString = "Success";
			}
			return localGetListOfAEOPCServers(NetworkNode, ref ErrorString, RemoteSCADAHostingName);
		}
	}
}
