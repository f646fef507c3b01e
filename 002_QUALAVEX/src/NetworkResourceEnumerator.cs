using System;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using Microsoft.VisualBasic.CompilerServices;

internal static class NetworkResourceEnumerator
{
    /// <summary>
    /// Shared recursion level for all calls: 0 picks a matching container, 1 descends into every
    /// entry, 2 emits a name and descends, 3 emits a type and name. Each recursive call is
    /// bracketed by an increment and a decrement, so the caller's level is restored.
    /// </summary>
    private static int depth;

    public static string EnumerateNetworkResources(MiriTix.Utilities.NETRESOURCE a, int option, string argument)
    {
        int handle = 0;
        IntPtr ptr = IntPtr.Zero;
        string text;
        try
        {
            MiriTix.Utilities.NETRESOURCE lpNetResource = default(MiriTix.Utilities.NETRESOURCE);
            // If the compatibility check fails at the top level, the name-matching level is
            // skipped and every entry is descended into.
            if (!CompatibilityGate.drg(MeldeLix.Constants.modEnums.Compatiblity.Windows) & (depth == 0))
            {
                depth = 1;
            }
            StringBuilder builder = new StringBuilder(0x3e8);
            int num2;
            // An empty provider means start at the network root. This resets the level to 0,
            // overriding the adjustment above.
            if (Operators.CompareString(a.lpProvider, "", false) == 0)
            {
                depth = 0;
                MiriTix.Utilities.NETRESOURCE root = default(MiriTix.Utilities.NETRESOURCE);
                num2 = MiriTix.Utilities.LibWrap.WNetOpenEnum(2, 0, 2, ref root, ref handle);
            }
            else
            {
                num2 = MiriTix.Utilities.LibWrap.WNetOpenEnum(2, 0, 0, ref a, ref handle);
            }
            if (num2 != 0)
            {
                string lpBuffer = new string(' ', 0xff);
                string str5 = new string(' ', 0xff);
                int lpError = 0;
                MiriTix.Utilities.LibWrap.WNetGetLastError(ref lpError, ref lpBuffer, 0xff, ref str5, 0xff);
                return "";
            }
            // This is a 16 KB buffer. With count -1, WNetEnumResource fills it with as many
            // entries as fit and may rewrite nBufferSize.
            int nBufferSize = 0x4000;
            ptr = Marshal.AllocHGlobal(nBufferSize);
            do
            {
                int count = -1;
                int address = ptr.ToInt32();
                num2 = MiriTix.Utilities.LibWrap.WNetEnumResource(handle, ref count, address, ref nBufferSize);
                // 0x103 is ERROR_NO_MORE_ITEMS, which ends the loop normally. Any other error
                // returns early, so the buffer and handle are released here.
                if ((num2 > 0) & (num2 != 0x103))
                {
                    Marshal.FreeHGlobal(ptr);
                    MiriTix.Utilities.LibWrap.WNetCloseEnum(handle);
                    return "";
                }
                for (int i = 1; i <= count; i++)
                {
                    object value = Marshal.PtrToStructure(new IntPtr(address), typeof(MiriTix.Utilities.NETRESOURCE));
                    if (value == null)
                    {
                        lpNetResource = default(MiriTix.Utilities.NETRESOURCE);
                    }
                    else
                    {
                        lpNetResource = (MiriTix.Utilities.NETRESOURCE)value;
                    }
                    // Entries are packed back to back, so the address steps by one structure size.
                    address += Marshal.SizeOf((object)lpNetResource);
                    switch (depth)
                    {
                        case 0:
                            if (Operators.CompareString(lpNetResource.lpRemoteName, StringTable.fvm(163026), false) == 0)
                            {
                                depth++;
                                builder.Append(EnumerateNetworkResources(lpNetResource, option, argument));
                                depth--;
                            }
                            break;

                        case 1:
                            depth++;
                            builder.Append(EnumerateNetworkResources(lpNetResource, option, argument));
                            depth--;
                            break;

                        case 2:
                            builder.Append(lpNetResource.lpRemoteName.Substring(lpNetResource.lpRemoteName.LastIndexOf(StringTable.fvm(5529)) + 1) + StringTable.fvm(28325));
                            depth++;
                            try
                            {
                                builder.Append(EnumerateNetworkResources(lpNetResource, option, argument) + StringTable.fvm(28325));
                            }
                            catch (Exception exception)
                            {
                                ProjectData.SetProjectError(exception);
                                // A failed child still gets its separator, so the output layout
                                // stays aligned.
                                builder.Append(StringTable.fvm(28325));
                                ProjectData.ClearProjectError();
                            }
                            depth--;
                            break;

                        case 3:
                            builder.Append(Conversions.ToString(lpNetResource.dwType) + lpNetResource.lpRemoteName.Substring(lpNetResource.lpRemoteName.LastIndexOf(StringTable.fvm(5529)) + 1) + StringTable.fvm(669));
                            break;
                    }
                    // Yields briefly between entries.
                    Thread.Sleep(1);
                }
            }
            while (num2 != 0x103);
            Marshal.FreeHGlobal(ptr);
            MiriTix.Utilities.LibWrap.WNetCloseEnum(handle);
            lpNetResource = default(MiriTix.Utilities.NETRESOURCE);
            text = builder.ToString();
        }
        catch (Exception exception2)
        {
            ProjectData.SetProjectError(exception2);
            Exception exception = exception2;
            Marshal.FreeHGlobal(ptr);
            MiriTix.Utilities.LibWrap.WNetCloseEnum(handle);
            ErrorLogger.dxm(4, 1, StringTable.fvm(163020) + exception.Message);
            text = "";
            ProjectData.ClearProjectError();
        }
        return text;
    }
}
