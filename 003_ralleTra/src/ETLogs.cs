/*
 * Keeps a plain-text log file and a small key=value settings store. ET_GetTempPath picks the log
 * folder: it reads the TempPath setting through ET_ReadSetting. When that setting is empty or
 * names a missing folder, ET_SetWinTempPath finds a Temp folder above the system temp directory
 * with ET_GetTrueWinTemp and stores a path under it through ET_WriteSetting. The three log methods
 * resolve the folder again on each call. Settings are read from two files, with the per-user file
 * winning, but are written only to the per-user file. Each method catches its own errors and
 * returns false or an empty string.
 */
using System;
using System.IO;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.VisualBasic.FileIO;
using ralleTra.My;

namespace ralleTra
{
	[StandardModule()]
	sealed class ETLogs
	{
		/// <summary>
		/// Appends one line: the message and function name joined by two spaces, with the date and
		/// time added when bDate is true. If the log is missing, it first gets the same two-line
		/// header that ETO_ClearLog writes. An empty temp path makes the DirectoryInfo constructor
		/// throw, so the catch shows a message box and returns false. The ref arguments are never
		/// changed.
		/// </summary>
		internal static bool ETO_WriteLogEntry(ref string sMessage, ref string sFunction, bool bDate = false)
		{
			bool r;
			try
			{
				string sTempPath = ET_GetTempPath();
				string sLogPath = sTempPath + @"\ETGeoWizards.log";
				DirectoryInfo objTempDir = new DirectoryInfo(sTempPath);
				// ReadOnly & Attributes is nonzero only when the folder has the read-only
				// attribute.
				if (Conversions.ToBoolean(FileAttributes.ReadOnly & objTempDir.Attributes))
				{
					Interaction.MsgBox("The temp path folder is read-only!!!");
					r = false;
				}
				else
				{
					FileInfo objLogFile = new FileInfo(sLogPath);
					if (!objLogFile.Exists)
					{
						using (StreamWriter objStreamWriter = File.CreateText(sLogPath))
						{
							objStreamWriter.WriteLine("Begin log  Date: " + Conversions.ToString(DateAndTime.Today) + "  Time: " + Conversions.ToString(DateAndTime.TimeOfDay));
							objStreamWriter.WriteLine("======================================================");
							objStreamWriter.Close();
						}
						// Refreshes the FileInfo so the IsReadOnly check below sees the file that
						// was just created.
						objLogFile = new FileInfo(sLogPath);
					}
					if (objLogFile.IsReadOnly)
					{
						Interaction.MsgBox("Log file is read only!!!");
						r = false;
					}
					else
					{
						using (StreamWriter objStreamWriter = File.AppendText(sLogPath))
						{
							if (bDate)
							{
								objStreamWriter.WriteLine(sMessage + "  " + sFunction + "  Date: " + Conversions.ToString(DateAndTime.Today) + "  Time: " + Conversions.ToString(DateAndTime.TimeOfDay));
							}
							else
							{
								objStreamWriter.WriteLine(sMessage + "  " + sFunction);
							}
							objStreamWriter.Close();
						}
						r = true;
					}
				}
			}
			catch
			{
				Interaction.MsgBox("Error trying to write to log file!!!");
				r = false;
			}
			return r;
		}
		/// <summary>
		/// Resets the log to just its header, or creates it when it is missing. The folder's
		/// read-only attribute is checked only when the file is missing; an existing file is
		/// checked for its own read-only flag instead.
		/// </summary>
		internal static bool ETO_ClearLog()
		{
			bool r;
			try
			{
				string sTempPath = ET_GetTempPath();
				string sLogPath = ET_GetTempPath() + @"\ETGeoWizards.log";
				FileInfo objLogFile = new FileInfo(sLogPath);
				DirectoryInfo objTempDir = new DirectoryInfo(sTempPath);
				if (objLogFile.Exists)
				{
					if (objLogFile.IsReadOnly)
					{
						Interaction.MsgBox("Log file is read only!!!");
						r = false;
					}
					else
					{
						using (StreamWriter objStreamWriter = File.CreateText(sLogPath))
						{
							objStreamWriter.WriteLine("Begin log  Date: " + Conversions.ToString(DateAndTime.Today) + "  Time: " + Conversions.ToString(DateAndTime.TimeOfDay));
							objStreamWriter.WriteLine("======================================================");
							objStreamWriter.Close();
						}
						r = true;
					}
				}
				else
				{
					if (Conversions.ToBoolean(FileAttributes.ReadOnly & objTempDir.Attributes))
					{
						Interaction.MsgBox("The temp path folder is read-only!!!");
						r = false;
					}
					else
					{
						using (StreamWriter objMyStreamWriter = File.CreateText(sLogPath))
						{
							objMyStreamWriter.WriteLine("Begin log  Date: " + Conversions.ToString(DateAndTime.Today) + "  Time: " + Conversions.ToString(DateAndTime.TimeOfDay));
							objMyStreamWriter.WriteLine("======================================================");
							objMyStreamWriter.Close();
						}
						r = true;
					}
				}
			}
			catch
			{
				Interaction.MsgBox("Error trying to clear the log file!!!");
				r = false;
			}
			return r;
		}
		/// <summary>
		/// Each line is prefixed with CR LF, so the result starts with a line break. For example, a
		/// header-only log gives CR LF, header, CR LF, separator. strLog keeps its old value when
		/// the file is missing or the read fails.
		/// </summary>
		internal static bool ETO_ReadLog(ref string strLog)
		{
			string strRec = string.Empty;
			try
			{
				string strTempPath = ET_GetTempPath();
				string sLogPath = strTempPath + @"\ETGeoWizards.log";
				FileInfo objLogFile = new FileInfo(sLogPath);

				if (objLogFile.Exists)
				{

					StreamReader objStreamReader = objLogFile.OpenText();
					while (objStreamReader.Peek() >= 0)
					{
						strRec = strRec + "\r\n" + objStreamReader.ReadLine();
					}
					objStreamReader.Close();
					strLog = strRec;
					return true;
				} else
				    return false;
			}
			catch
			{
				return false;
			}

		}
		/// <summary>
		/// An empty setting triggers ET_SetWinTempPath and a second read. A setting that names a
		/// missing folder is replaced; on success the path is rebuilt as the Temp folder plus
		/// \ET_Temp, which is the value just stored. If the reset fails, the old setting is read
		/// again and returned.
		/// </summary>
		internal static string ET_GetTempPath()
		{

			string sPath = string.Empty;
			try
			{
				sPath = ET_ReadSetting("TempPath");
				if (Operators.CompareString(sPath, string.Empty, false) == 0)
				{
					ET_SetWinTempPath();
					sPath = ET_ReadSetting("TempPath");
				}
				else if (!MyProject.Computer.FileSystem.GetDirectoryInfo(sPath).Exists)
				{
					if (ET_SetWinTempPath())
					{
						sPath = ET_GetTrueWinTemp(MyProject.Computer.FileSystem.SpecialDirectories.Temp) + @"\ET_Temp";
					}
					else
					{
						sPath = ET_ReadSetting("TempPath");
					}
				}
				return sPath;
			}
			catch
			{
				return string.Empty;
			}
		}
		/// <summary>
		/// Each line is split at "=". A later matching line overwrites an earlier one, so the last
		/// match in the per-user file wins. Name matching is case-sensitive, and an unknown name
		/// returns empty. A matching line with no "=" has no fields[1], and the resulting exception
		/// makes the lookup return empty.
		/// </summary>
		internal static string ET_ReadSetting(string sName)
		{
			string rSetVal = string.Empty;
			try
			{
				string sIniPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + @"\ETSpatialTechniques\VelriVan\CYVOVO_data.cfg";
				string sIniPath2 = sIniPath;
                string sIniPath3 = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + @"\ETSpatialTechniques\VelriVan\CYVOVO_data.cfg";
				FileInfo oFileInfo = new FileInfo(sIniPath);

				// Both files are read; entries in the LocalApplicationData file take precedence over
				// the CommonApplicationData file.
				if (oFileInfo.Exists)
				{
					using (TextFieldParser parser = new TextFieldParser(sIniPath2))
					{
						parser.TextFieldType = FieldType.Delimited;
						parser.SetDelimiters("=");
                        
						while (!parser.EndOfData)
						{
							//Processing row
							string[] fields = parser.ReadFields();
							if (Operators.CompareString(fields[0], sName, false) == 0)
							{
								rSetVal = fields[1];
							}
						}
					}
				}

				oFileInfo = new FileInfo(sIniPath3);
				if (oFileInfo.Exists)
				{
					using (TextFieldParser parser = new TextFieldParser(sIniPath3))
					{
						parser.TextFieldType = FieldType.Delimited;
						parser.SetDelimiters("=");

						while (!parser.EndOfData)
						{
							//Processing row
							string[] fields = parser.ReadFields();
							if (Operators.CompareString(fields[0], sName, false) == 0)
							{
								rSetVal = fields[1];
							}
						}
					}
				}

				return rSetVal;
			}
			catch
			{
				return string.Empty;
			}
		}
		/// <summary>
		/// Needs a Temp folder that exists and is not read-only. It then ensures an ET_Temp
		/// subfolder there and stores that path as TempPath. Each failed check shows the same
		/// message and returns false.
		/// </summary>
		internal static bool ET_SetWinTempPath()
		{
			bool r;
			try
			{
				string sPath = ET_GetTrueWinTemp(MyProject.Computer.FileSystem.SpecialDirectories.Temp);
				if (Strings.Len(Strings.Trim(sPath)) == 0)
				{
					Interaction.MsgBox("Could not set temp folder!!! Please use the Settings menu item to set it to a writable location");
					r = false;
				}
				else
				{
					DirectoryInfo objTempDir = MyProject.Computer.FileSystem.GetDirectoryInfo(sPath);
					if (!objTempDir.Exists)
					{
						Interaction.MsgBox("Could not set temp folder!!! Please use the Settings menu item to set it to a writable location");
						r = false;
					}
					else
					{
						if (Conversions.ToBoolean(FileAttributes.ReadOnly & objTempDir.Attributes))
						{
							Interaction.MsgBox("Could not set temp folder!!! Please use the Settings menu item to set it to a writable location");
							r = false;
						}
						else
						{
							objTempDir.CreateSubdirectory("ET_Temp");
							ET_WriteSetting("TempPath", sPath + @"\ET_Temp");
							r = true;
						}
					}
				}
			}
			catch
			{
				r = false;
			}
			return r;
		}
		/// <summary>
		/// Loads every key=value line into a dictionary, replaces or adds sName, then deletes and
		/// rewrites the file. A repeated key makes Add throw, and a line with no "=" lacks
		/// fields[1]. Both cases reach the catch before the delete, so the method returns false and
		/// the file is left unchanged.
		/// </summary>
		internal static bool ET_WriteSetting(string sName, string sValue)
		{
			bool r;
			try
			{
				string sLocalPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
				string sIniPath = sLocalPath + @"\ETSpatialTechniques\VelriVan\CYVOVO_data.cfg";
				FileInfo oFileInfo = new FileInfo(sIniPath);
				var lstSettings = new System.Collections.Generic.Dictionary<string, string>();
				bool bnmFound = false;
				if (oFileInfo.Exists)
				{
					using (TextFieldParser parser = new TextFieldParser(sIniPath))
					{
						parser.TextFieldType = FieldType.Delimited;
						parser.SetDelimiters("=");
						while (!parser.EndOfData)
						{
							//Processing row
							string[] fields = parser.ReadFields();
							lstSettings.Add(fields[0], fields[1]);
						}
					}
					foreach (string sKey in lstSettings.Keys)
					{
						if (Operators.CompareString(sKey, sName, false) == 0)
						{
							lstSettings[sKey] = sValue;
							bnmFound = true;
							// Breaking right after the assignment keeps the foreach from advancing
							// over the changed dictionary.
							break;
						}
					}
					if (!bnmFound)
					{
						lstSettings.Add(sName, sValue);
					}
					MyProject.Computer.FileSystem.DeleteFile(sIniPath);
					using (StreamWriter objStreamWriter = File.CreateText(sIniPath))
					{
						foreach (string sKey in lstSettings.Keys)
						{
							objStreamWriter.WriteLine(sKey + "=" + lstSettings[sKey]);
						}
					}
				}
				else
				{
					DirectoryInfo oDirInfo = new DirectoryInfo(sLocalPath);
					// The created subfolder is the folder of sIniPath, so CreateText finds it.
					oDirInfo.CreateSubdirectory(@"ETSpatialTechniques\VelriVan");
					using (StreamWriter objStreamWriter = File.CreateText(sIniPath))
					{
						objStreamWriter.WriteLine(sName + "=" + sValue);
					}
				}
				r = true;
			}
			catch
			{
				r = false;
			}
			return r;
		}
		internal static string ET_GetTrueWinTemp(string sPath)
		{
			string result;
			try
			{
				string[] sAry;
				int iCnt;
				bool btmpFound;
				string sTempPath;
				string sPrivate;
				sAry = Strings.Split(sPath, @"\", -1, CompareMethod.Binary);
				iCnt = Information.UBound(sAry, 1);
				btmpFound = false;
				sTempPath = sAry[iCnt];
				sPrivate = sAry[0];
				if (Operators.CompareString(Strings.UCase(sTempPath), "TEMP", false) != 0)
				{
					sPrivate = sAry[0];
					int some = iCnt;
					// The loop starts at 1 because sPrivate already holds segment 0.
					for (int i = 1; i <= some; i++)
					{
						sPrivate = sPrivate + @"\" + sAry[i];
						if (Operators.CompareString(Strings.UCase(sAry[i]), "TEMP", false) == 0)
						{
							btmpFound = true;
							break;
						}
					}
				}
				else
				{
					btmpFound = true;
					sPrivate = sPath;
				}
				if (btmpFound)
				{
					result = sPrivate;
					return result;
				}
				result = "";
			}
			catch
			{
				result = "";
			}
			return result;
		}
	}
}
