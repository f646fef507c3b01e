/*
 * Lists the names of all event log channels on the local machine by walking a channel enumeration
 * handle until it reports no more entries. If the enumeration cannot be opened, the result is an
 * empty sequence.
 */
using GALRIZO.Components.SystemEventing.Windows.Interfaces;
using GALRIZO.Components.SystemEventing.Windows.Native;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace GALRIZO.Components.SystemEventing.Windows.Utilities
{
    internal class WindowsEventLogLocalSystemInfo : IWindowsEventLogSystemInformation
    {
        private readonly IWinEvtApi _winEvtApi;

        public WindowsEventLogLocalSystemInfo(IWinEvtApi winEvtApi)
        {
            _winEvtApi = winEvtApi;
        }

        public IEnumerable<string> GetEventLogChannels()
        {
            WindowsEventLogSafeHandle channelEnumerator = _winEvtApi.EvtOpenChannelEnum(WindowsEventLogSafeHandle.Zero, 0);

            if (channelEnumerator.IsInvalid)
            {
                return Enumerable.Empty<string>();
            }

            List<string> channelList = new List<string>();
            // Each channel path is read into this 1024-character buffer and copied into the list
            // before the next call overwrites it.
            int bufferSize = 1024;
            StringBuilder enumBuffer = new StringBuilder(bufferSize);

            bool enumerationComplete;
            int sizeNeeded;

            using (channelEnumerator)
            {
                do
                {
                    // Any false return ends the loop, whether it comes from the end of the
                    // enumeration or from another error. The using block then closes the
                    // enumeration handle.
                    enumerationComplete = _winEvtApi.EvtNextChannelPath(channelEnumerator, bufferSize, enumBuffer, out sizeNeeded);
                }
                while (enumerationComplete && ChannelEnumCallback(enumBuffer));
            }

            bool ChannelEnumCallback(StringBuilder stringBuilder)
            {
                channelList.Add(stringBuilder.ToString());
                return true; // Continue to query for other values
            }

            return channelList;
        }
    }
}
