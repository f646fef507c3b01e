/*
 * Reports facts about the running platform: the process bit width from IntPtr.Size, the OS version
 * from Environment.OSVersion, and an edition name read from the WMI Win32_OperatingSystem class.
 * IsOperatingSystemServer builds on that edition name, so its answer depends on the WMI query
 * succeeding.
 */
using System;
using System.Management;
using System.Runtime.CompilerServices;
using Microsoft.VisualBasic;
using Interfaces;
using Microsoft.VisualBasic.CompilerServices;

namespace QUALAVEX
{
/// <summary>
/// Operating System check routines
/// </summary>
public class MachineAccessOperatingSystem
{
    
    /// <summary>
    /// Get the bitsize of the running process.
    /// </summary>
    public static int GetOperatingSystemBitSize(IRemoteAgentHost rah)
    {
        // This is the width of the current process, not the OS: a 32-bit process on a 64-bit
        // system has IntPtr.Size 4 and reports 32.
        switch (IntPtr.Size)
        {
            case 8:
            {
                return 64;
            }
            default:
            {
                return 32;
            }
        }
    }
    
    /// <summary>
    /// Return the version
    /// </summary>
    public static Version GetOperatingSystemVersion(IRemoteAgentHost rah)
    {
        return Environment.OSVersion.Version;
    }
    
    public static bool IsOperatingSystemServer(IRemoteAgentHost rah)
    {
        // The lowercase match finds "Server" anywhere in the edition name. The error text returned
        // on failure contains no "server", so a failed query gives false.
        return GetOperatingSystem(rah).ToLower().Contains("server");
    }
    
    /// <summary>
    /// Returns the running operating system
    /// </summary>
    public static string GetOperatingSystem(IRemoteAgentHost mah)
    {
        try
        {
            using (var OSMgmt = new ManagementClass("Win32_OperatingSystem"))
            {
                using (var OSRecords = OSMgmt.GetInstances())
                {
                    // Only the first record is used: success returns at once, and after a failed
                    // first record, Complete makes the loop skip and dispose the rest.
                    bool Complete = false;
                    foreach (ManagementObject OSRec in OSRecords)
                    {
                        using (OSRec)
                        {
                            if (Complete)
                                    continue;
                            var EachRecord = OSRec;
                            try
                            {
                                string OSEditionTmp = "";
                                // The word before the first space of Caption is dropped. A
                                // caption with no space is used whole.
                                OSEditionTmp = EachRecord["Caption"].ToString();
                                // Remove the part we don't like
                                if (OSEditionTmp.IndexOf(" ") > -1)
                                    OSEditionTmp = OSEditionTmp.Substring(OSEditionTmp.IndexOf(" ") + 1).Trim();
                                // The suffix follows the process width, as in
                                // GetOperatingSystemBitSize: "Microsoft Windows 10 Pro" becomes
                                // "Windows 10 Pro x64" in a 64-bit process.
                                if (IntPtr.Size == 8)
                                    OSEditionTmp += " x64";
                                return OSEditionTmp;
                            }
                            catch (Exception e)
                            {
                                ProjectData.SetProjectError(e);
                                var Ex = e;
                                mah.LogSectionEvent(1, 1, "!ERROR: Unable to determine OS correctly - " + Ex.Message);
                                ProjectData.ClearProjectError();
                            }
                            EachRecord = null;
                            Complete = true;
                        }
                    }
                }
            }
        }
        catch (Exception e)
        {
            ProjectData.SetProjectError(e);
            var Ex = e;
            mah.LogSectionEvent(1, 1, "!ERROR: Unable to determine OS correctly - " + Ex.Message);
            ProjectData.ClearProjectError();
        }
        
        // Reached when the query throws, returns no instances, or its first record fails.
        return "!E_ERROR DETECTING OS";
    }
}

}
