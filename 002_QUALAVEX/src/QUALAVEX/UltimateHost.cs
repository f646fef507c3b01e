using System;
using System.Text;
using LabTech.Interfaces;
using LabTech.WebCommunication;
using QualaVex.Core;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace QUALAVEX
{
    public class UltimateHost : MeldeLix.Scripting.IScriptProcessingUnitHost, IRemoteAgentHost
    {
        public UltimateHost()
        {
        }

        public void LogSectionEvent(int section, int level, string message)
        {
            LabTechClient.WriteLogEntry(section, level, message);
        }

        public void WriteTrace(string msg, params object[] args)
        {
            ServiceTrace.Tracer.WriteTrace(msg, args);
        }

        public void WriteTraceException(Exception ex, string msg, params object[] args)
        {
            ServiceTrace.Tracer.WriteTraceException(ex, msg, args);
        }

        /// <summary>
        /// A clone holds no state of its own, so a new instance reads the same settings as this
        /// one.
        /// </summary>
        public MeldeLix.Scripting.IScriptProcessingUnitHost CreateHostClone()
        {
            return new UltimateHost();
        }

        public void FinishTicketTime(MeldeLix.Scripting.IScriptInstance scriptInstance)
        {
        }

        public string GetComputerOperatingSystem(string computerId)
        {
            // The computerId argument is ignored; the operating system always comes from the
            // machine this host runs on.
            return MachineAccessOperatingSystem.GetOperatingSystem(this);
        }

        public string GetComputerPassword(string computerId)
        {
            string result;
            try
            {
                // Any failure while reading or converting the tunnel password is swallowed, so
                // callers get an empty string rather than an exception.
                result = Conversions.ToString(LTServiceSettings.RawSettings[GSettings.ServerTunnelPassword]);
            }
            catch (Exception ex)
            {
                // The Visual Basic error state is set and then cleared so the caught exception
                // leaves no Err value behind for later code.
                ProjectData.SetProjectError(ex);

                result = "";

                ProjectData.ClearProjectError();
            }
            return result;
        }

        public MeldeLix.Scripting.ScriptTimeRecorder GetScriptTimeRecorder(string scriptGuid)
        {
            return null;
        }

        /// <summary>
        /// No script is loaded here; callers always receive the default value.
        /// </summary>
        public MeldeLix.Scripting.PackedScript LoadScript(string scriptIdentifer)
        {
            var packedScript = default(MeldeLix.Scripting.PackedScript);

            return packedScript;
        }

        public void LogErrorMessage(string message)
        {
            LabTechClient.LogError(message, true, false);
        }

        public void RecordScriptTime(MeldeLix.Scripting.IScriptInstance scriptInstance)
        {
        }

        /// <summary>
        /// The identifiers are read from the service settings on every get, and setters discard the
        /// value, so scripts cannot change them.
        /// </summary>
        public int ClientId
        {
            get { return Conversions.ToInteger(LTServiceSettings.RawSettings[GSettings.ClientID]); }
            set { }
        }

        public int ComputerId
        {
            get { return Conversions.ToInteger(LTServiceSettings.RawSettings[GSettings.ID]); }
            set { }
        }

        public int LocationId
        {
            get { return Conversions.ToInteger(LTServiceSettings.RawSettings[GSettings.LocationID]); }
            set { }
        }

        public void DumpEventsToStringBuilder(ref StringBuilder sb)
        {
        }
    }
}
