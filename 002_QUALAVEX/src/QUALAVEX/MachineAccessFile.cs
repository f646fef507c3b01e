/*
 * Answers file and directory checks with string results. CheckFile dispatches on a check-type name
 * and reports a path, a date, a version, a size, the text or a hash of one item. For a numeric
 * check type, it splits an '&'-joined pair of paths and hands them to CompareFiles. CompareFiles
 * returns "!E_True" or "!E_False" for a pair of existing files, and LabTechHashFile supplies the
 * hex digest used by both hash checks. CheckFile and CompareFiles report failures as strings
 * starting with "!ERROR" rather than by throwing. ErrorLevel is only ever written as 0, so a
 * caller's prior value survives every path that does not set it.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Interfaces;

namespace QUALAVEX
{

/// <summary>
/// File/Directory check routines
/// </summary>
public class MachineAccessFile
{
    
    /// <summary>
    /// Compare two files with the Check type and return the result
    /// </summary>
    /// <param name="CheckType">CheckCreateTime,CheckDateTime,CheckAccessTime,CheckVersion,CheckContents,CheckSize,CheckHash</param>
    /// <param name="FileName1">File 1 to compare</param>
    /// <param name="FileName2">File 2 to compare</param>
    /// <param name="ErrorLevel">0 Success, 1 Failed</param>
    public static string CompareFiles(IRemoteAgentHost rah, string CheckType, string FileName1, string FileName2, [Optional, DefaultParameterValue(0)] ref int ErrorLevel)
    {
        // Stays empty when both files exist but CheckType matches no case below; the method then
        // returns "" with ErrorLevel set to 0.
        string CompareFiles = "";
        
        try
        {
            // Both files must exist before any comparison runs; otherwise one of the three
            // messages below names the missing path, and ErrorLevel is left as the caller passed
            // it.
            if (File.Exists(FileName1) && File.Exists(FileName2))
            {
                switch (CheckType)
                {
                    
                    case "CheckCreateTime":
                        {
                            // DateTime.Compare returns 0 only for identical tick counts, so
                            // timestamps that differ by any fraction of a second count as
                            // different; the write-time and access-time cases below work the same
                            // way.
                            if (DateTime.Compare(File.GetCreationTime(FileName1), File.GetCreationTime(FileName2)) == 0)
                            {
                                CompareFiles = "!E_True";
                                break;
                            }
                            else
                            {
                                CompareFiles = "!E_False";
                            }

                            break;
                        }
                    
                    case "CheckDateTime":
                        {
                            if (DateTime.Compare(File.GetLastWriteTime(FileName1), File.GetLastWriteTime(FileName2)) == 0)
                            {
                                CompareFiles = "!E_True";
                                break;
                            }
                            CompareFiles = "!E_False";
                            break;
                        }
                    
                    case "CheckAccessTime":
                        {
                            if (DateTime.Compare(File.GetLastAccessTime(FileName1), File.GetLastAccessTime(FileName2)) == 0)
                            {
                                CompareFiles = "!E_True";
                                break;
                            }
                            CompareFiles = "!E_False";
                            break;
                        }
                    
                    case "CheckVersion":
                        {
                            FileVersionInfo v1 = FileVersionInfo.GetVersionInfo(FileName1);
                            FileVersionInfo v2 = FileVersionInfo.GetVersionInfo(FileName2);
                            // CompareString with false compares the two version strings ordinally,
                            // so "1.0" and "1.0.0" are treated as different.
                            if (Operators.CompareString(v1.FileVersion, v2.FileVersion, false) == 0)
                            {
                                CompareFiles = "!E_True";
                                break;
                            }
                            CompareFiles = "!E_False";
                            break;
                        }
                    
                    case "CheckContents":
                        {
                            // ReadAllText decodes each file before comparing, so the test is on
                            // text rather than raw bytes, and both files are held whole in memory.
                            var f1 = File.ReadAllText(FileName1);
                            var f2 = File.ReadAllText(FileName2);
                            if (Operators.CompareString(f1, f2, false) == 0)
                            {
                                CompareFiles = "!E_True";
                            }
                            else
                            {
                                CompareFiles = "!E_False";
                            }
                            f2 = "";
                            break;
                        }
                    
                    case "CheckSize":
                        {
                            var f1 = new FileInfo(FileName1);
                            var f2 = new FileInfo(FileName2);
                            // Only byte counts are compared, so two files of equal length but
                            // different content still yield "!E_True".
                            if (f1.Length == f2.Length)
                            {
                                CompareFiles = "!E_True";
                            }
                            else
                            {
                                CompareFiles = "!E_False";
                            }
                            f2 = null;
                            break;
                        }
                    
                    case "CheckHash":
                        {
                            // Each file is read and hashed in full, and equal hex digests give
                            // "!E_True". An error thrown inside LabTechHashFile lands in the catch
                            // below.
                            if (Operators.CompareString(LabTechHashFile(rah, FileName1), LabTechHashFile(rah, FileName2), false) == 0)
                            {
                                CompareFiles = "!E_True";
                            }
                            else
                            {
                                CompareFiles = "!E_False";
                            }
                            break;
                        }
                }
                
                ErrorLevel = 0;
            }
            else if (File.Exists(FileName1))
            {
                CompareFiles = "!ERROR: FileName2 does not exist.";
            }
            else if (File.Exists(FileName2))
            {
                CompareFiles = "!ERROR: FileName1 does not exist.";
            }
            else
            {
                CompareFiles = "!ERROR: FileName1 and FileName2 does not exist.";
            }
        }
        catch (Exception e)
        {
            // The exception is swallowed and its message is returned as "!ERROR: Check File -
            // <message>"; ErrorLevel is not changed on this path.
            ProjectData.SetProjectError(e);
            var Ex = e;
            CompareFiles = "!ERROR: Check File" + " - " + Ex.Message;
            ProjectData.ClearProjectError();
        }
        
        return CompareFiles;
    }
    
    /// <summary>
    /// Check the specified file/directory with the Check type and validate result
    /// </summary>
    /// <param name="CheckType">CheckFileOrDir,LabTechHash,LabTechUSTime,CheckDateTime,VersionCompare,CheckSize,CheckCreateTime,CheckContents</param>
    /// <param name="FileName">File to check or File1&File2 to compare</param>
    /// <param name="ErrorLevel">0 Success, 1 Failed</param>
    public static string CheckFile(IRemoteAgentHost rah, string CheckType, string FileName, [Optional, DefaultParameterValue(0)] ref int ErrorLevel)
    {
        // The order of the tests below matters: the named check types and numeric types are
        // matched before the path is tested as a file or a directory.
        string CheckFile = "";
        
        try
        {
            // Echoes the path of a file or directory that exists; a missing one is reported below.
            if (Operators.CompareString(CheckType, "CheckFileOrDir", false) == 0 && (File.Exists(FileName) || Directory.Exists(FileName)))
            {
                CheckFile = FileName;
                ErrorLevel = 0;
            }
            else if (Operators.CompareString(CheckType, "LabTechHash", false) == 0)
            {
                // A missing file makes LabTechHashFile return "", which leaves ErrorLevel as the
                // caller passed it.
                CheckFile = LabTechHashFile(rah, FileName);
                if (CheckFile.Length > 0)
                    ErrorLevel = 0;
            }
            else if (Operators.CompareString(CheckType, "LabTechUSTime", false) == 0)
            {
                // Builds a multi-line report with each line ended by CRLF. A missing file leaves
                // the result empty and ErrorLevel unchanged.
                if (File.Exists(FileName))
                {
                    CheckFile = "FileName: " + Path.GetFileName(FileName) + Constants.vbCrLf;
                    CheckFile += "Last Write: " + File.GetLastWriteTime(FileName).ToString() +
                                 Constants.vbCrLf;
                    CheckFile += "Create: " + File.GetCreationTime(FileName).ToString() + Constants.vbCrLf;
                    // Size and version are each read in their own try, so a failure drops only
                    // that line. For example, a file with no version resource has a null
                    // FileVersion, the ToString call throws, and the report simply lacks its
                    // Version line.
                    try
                    {
                        var FI = new FileInfo(FileName);
                        CheckFile += "Size: " + FI.Length.ToString() + Constants.vbCrLf;
                        FI = null;
                    }
                    catch (Exception e)
                    {
                        ProjectData.SetProjectError(e);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        var FI2 = FileVersionInfo.GetVersionInfo(FileName);
                        CheckFile += "Version: " + FI2.FileVersion.ToString() + Constants.vbCrLf;
                        FI2 = null;
                    }
                    catch (Exception e)
                    {
                        ProjectData.SetProjectError(e);
                        ProjectData.ClearProjectError();
                    }
                }
                
                if (CheckFile.Length > 0)
                    ErrorLevel = 0;
            }
            else if (Information.IsNumeric(CheckType) && Conversions.ToInteger(CheckType) > 6)
            {
                // Only the first two parts are used, so "a&b&c" compares a with b, each part
                // decoded with PathCodec.Decode first. A string with no '&' yields one part and
                // the error message, while "a&" yields an empty second path that CompareFiles
                // reports as missing.
                string[] FileNames = FileName.Split('&');
                if (FileNames.Length > 1)
                {
                    CheckFile = CompareFiles(rah, CheckType, PathCodec.Decode(FileNames[0]), PathCodec.Decode(FileNames[1]), ref ErrorLevel);
                }
                else
                {
                    CheckFile = "!ERROR: Unable to split the filenames for comparison.";
                }
            }
            else if (File.Exists(FileName))
            {
                // Dates come from DateTime.ToString with no format, so their text follows the
                // current culture.
                switch (CheckType)
                {
                    
                    case "CheckDateTime":
                        {
                            CheckFile = File.GetLastWriteTime(FileName).ToString();
                            break;
                        }
                    
                    case "VersionCompare":
                        {
                            CheckFile = FileVersionInfo.GetVersionInfo(FileName).FileVersion;
                            break;
                        }
                    
                    case "CheckSize":
                        {
                            var FI = new FileInfo(FileName);
                            CheckFile = FI.Length.ToString();
                            break;
                        }
                    
                    case "CheckCreateTime":
                        {
                            CheckFile = File.GetCreationTime(FileName).ToString();
                            break;
                        }
                    
                    case "CheckContents":
                        {
                            CheckFile = File.ReadAllText(FileName);
                            break;
                        }
                    
                    default:
                        {
                            CheckFile = "!E_UnknownCheckType";
                            break;
                        }
                }
                
                ErrorLevel = 0;
            }
            else if (Directory.Exists(FileName))
            {
                switch (CheckType)
                {
                    
                    case "CheckDateTime":
                        {
                            CheckFile = Directory.GetLastWriteTime(FileName).ToString();
                            break;
                        }
                    
                    case "CheckSize":
                        {
                            var DI = new DirectoryInfo(FileName);
                            // For a directory, CheckSize counts the files directly inside it, not
                            // their bytes and not subdirectories: a folder holding 3 files and 2
                            // subfolders gives "3".
                            CheckFile = DI.GetFiles().Length.ToString();
                            break;
                        }
                    
                    case "CheckCreateTime":
                        {
                            CheckFile = Directory.GetCreationTime(FileName).ToString();
                            break;
                        }
                    
                    default:
                        {
                            CheckFile = "!E_UnknownCheckType";
                            break;
                        }
                }
                
                ErrorLevel = 0;
            }
            else
            {
                // A path that is neither a file nor a directory is not treated as an error. The
                // result is "!E_False" with ErrorLevel 0, which also covers CheckFileOrDir on a
                // missing path.
                CheckFile = "!E_False";
                ErrorLevel = 0;
            }
        }
        catch (Exception e)
        {
            ProjectData.SetProjectError(e);
            var Ex = e;
            CheckFile = "!ERROR: Check File" + " - " + Ex.Message;
            ProjectData.ClearProjectError();
        }
        
        return CheckFile;
    }
    
    /// <summary>
    /// Return the Hash of a file.
    /// </summary>
    public static string LabTechHashFile(IRemoteAgentHost mah, string FileName)
    {
        // Stays empty for a missing file. Read or hash errors are not caught here and propagate to
        // the caller.
        string LabTechHashFile = "";
        
        if (File.Exists(FileName))
        {
                using (var fs = File.OpenRead(FileName))
                {
                    // Sizes the buffer to the stream length: (int)(10 - 1) + 1 gives 10 bytes for
                    // a 10-byte file, and 0 bytes for an empty one.
                    var fileData = new byte[(int)(fs.Length - 1L) + 1];
                    fs.Read(fileData, 0, fileData.Length);
                    fs.Close();
                    try
                    {
                        MeldeLix.Utilities.LabTechHash LTHASH = new MeldeLix.Utilities.LabTechHash();
                        LTHASH.ComputeHash(fileData);
                        var s = new System.Text.StringBuilder();
                        var fileHashData = LTHASH.GetDigestBytes();
                        // Each digest byte becomes two uppercase hex digits, so a byte of 10
                        // appends "0A" and the result is twice as long as the digest.
                        for (var i = 0; i <= fileHashData.Length - 1; i++)
                            s.Append(fileHashData[i].ToString("X2"));
                        LabTechHashFile = s.ToString();
                    }
                        finally
                        {
                            fileData = null;
                        }
                }
        }
        
        return LabTechHashFile;
    }
}

}
