' Loads and reads hardware sensors through a CPUIDSDK wrapper: InitSensors decides whether this
' machine may load the sensor DLL and starts the SDK, UpdateSensorData refreshes it, GetSensors
' writes every reported reading into a status collection, GetSensorValue returns one reading or an
' aggregate, and CloseSensors tears the SDK down. CloseSensors, UpdateSensorData, GetSensors and
' GetSensorValue take SensorLock around the shared SDKInstance and SensorsEnabled flag.
' InitSensors takes no lock itself; sensorReset calls it while holding the lock. Opt-in and
' opt-out come from marker files under BasePath and from template properties. A file watcher and a
' stored registry value trigger a reset when opt-in is withdrawn.
Imports Microsoft.Win32
Imports System.Threading
Imports System.Management

Imports QUALAVEX.modLabReg
Imports QUALAVEX.modEnums

Namespace QUALAVEX
Module modSensor
    ''' <summary>
    ''' Only usable while SensorsEnabled is True; it is created in InitSensors and destroyed in
    ''' CloseSensors.
    ''' </summary>
    Private SDKInstance As CPUIDSDK
    ''' <summary>
    ''' Cleared at the start of InitSensors and set True only when the SDK Init call returns error
    ''' code 0.
    ''' </summary>
    Private SensorsEnabled As Boolean
    ''' <summary>
    ''' Monitor locks are reentrant, so sensorReset can hold this lock and still call CloseSensors,
    ''' which locks it again on the same thread.
    ''' </summary>
    Private ReadOnly SensorLock As New Object

    ''' <summary>
    ''' Runs its checks in order and returns at the first one that rules sensors out, leaving
    ''' SensorsEnabled False on every skip or failure.
    ''' </summary>
    Sub InitSensors()
        Settings.traceSvc.WriteTrace("Entering modSensor - InitSensors")
        Try
            Const DllFile As String = "cpuidsdk.dll"
            SensorsEnabled = False

            ' The DLL must sit directly in BasePath; the same directory and file name are passed
            ' to SDK Init below.
            If Not IO.File.Exists(IO.Path.Combine(BasePath, DllFile)) Then
                Settings.traceSvc.WriteTrace("Skipping sensor init in modSensor - InitSensors: CPUIDSDK.DLL file is missing")
                Exit Sub
            End If

            If VirtualMachine Then
                Settings.traceSvc.WriteTrace("Skipping sensor init in modSensor - InitSensors: Virtual machine detected")
                LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, "Sensor Init Skipped as its a VM")
                Exit Sub
            End If

            ' NoSensors is also the marker this method writes before loading the driver, so a
            ' marker left by an interrupted init stops every later attempt until it is removed.
            If IO.File.Exists(ExpandEnvironment(Settings.BasePath & "\NoSensors")) OrElse ManagedDictionaryTemplateProperties.SafeCheckKey("lt_nosensors") Then
                Settings.traceSvc.WriteTrace("Skipping sensor init in modSensor - InitSensors: NoSensors template property/file is present")
                LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, "Sensor Init Skipped as nosensor file exists")
                Exit Sub
            End If

            ' Systems that fail the WinXP compatibility check never get sensors, and this exit is
            ' not logged.
            If Not CompatOS(Compatiblity.WinXP) Then Exit Sub
            ' When CompatOS reports Windows2012 compatibility, sensors need an explicit opt-in
            ' through the Sensors file or the lt_sensors template property.
            If CompatOS(Compatiblity.Windows2012) AndAlso Not IO.File.Exists(ExpandEnvironment(Settings.BasePath & "\Sensors")) AndAlso Not ManagedDictionaryTemplateProperties.SafeCheckKey("lt_sensors") Then
                Settings.traceSvc.WriteTrace("Skipping sensor init in modSensor - InitSensors: Windows 8/Server 2012 machine does not have Sensors template property/file present")
                LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, "Sensor Init Skipped as its a Win8\2012")
                Exit Sub
            End If

            ' The marker exists only while the SDK loads and is removed at finally_exsit; if the
            ' process dies in between, the marker stays and both this method and GetSensors refuse
            ' to run.
            Using fs As IO.FileStream = IO.File.Create(ExpandEnvironment(Settings.BasePath & "\NoSensors"))
                fs.WriteByte(Asc("Y"))
                fs.Close()
            End Using

            Try
                Using baseBoard As New ManagementClass("Win32_BaseBoard"), HardwareIds As Management.ManagementObjectCollection = baseBoard.GetInstances

                ' Only the first baseboard decides, because both branches leave the loop. Init
                ' continues if its Product name contains none of the three spellings, or if
                ' sensors are opted in; otherwise init stops.
                For Each item As System.Management.ManagementObject In HardwareIds
                    If (Not item("Product").ToString().ToUpperInvariant.Contains("POWEREDGE") AndAlso Not item("Product").ToString().ToUpperInvariant.Contains("POWER EDGE") AndAlso Not item("Product").ToString().ToUpperInvariant.Contains("POWER_EDGE")) OrElse IO.File.Exists(ExpandEnvironment(Settings.BasePath & "\Sensors")) OrElse ManagedDictionaryTemplateProperties.SafeCheckKey("lt_sensors") Then Exit For
                    LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, "Sensor Init Skipped as its a PowerEdge")
                    Exit Sub
                Next
                End Using
            Catch ex As Exception
                ' A failed WMI query, or a missing Product value that throws, only produces a
                ' warning, and init carries on.
                LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Warning, String.Format("Error doing sensor init check for PowerEdge: {0}", ex.Message))
            End Try

            SDKInstance = New CPUIDSDK()
            SDKInstance.CreateInstance()
            Dim err As Integer = 0
            Dim ErrEx As Integer = 0
            Dim ErrString As String

            ' err and ErrEx come back by reference and are decoded by the Select below; ErrEx only
            ' refines err values 1 and 2.
            SDKInstance.Init(ExpandEnvironment(Settings.BasePath), DllFile, Integer.MaxValue, err, ErrEx)

            ' Any nonzero err leaves SensorsEnabled False and falls through to the shared error
            ' log; unknown codes are reported by number.
            Select Case err
                Case 1
                    Select Case ErrEx
                        Case 1
                            ErrString = "You are running a trial version of the DLL SDK. In order to make it work, please run CPU-Z at the same time."
                        Case 2
                            ErrString = "Evaluation version has expired."
                        Case Else
                            ErrString = String.Format("Eval version error {0}", ErrEx)
                    End Select
                Case 2
                    ErrString = String.Format("Driver error {0}", ErrEx)
                Case 4
                    ErrString = "Virtual machine detected."
                Case 8
                    ErrString = "SDK mutex locked."
                Case 0
                    Dim SensorVersion As Integer
                    SDKInstance.GetDllVersion(SensorVersion)
                    Settings.traceSvc.WriteTrace("Sensor init successful in modSensor - InitSensors: Sensor driver version: {0}", SensorVersion)
                    LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, String.Format("Sensor Version: {0}", SensorVersion))
                    LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, "Sensors enabled: True")
                    SensorsEnabled = True
                    ' Jumps past the error logging straight to the marker cleanup, so a successful
                    ' init logs no error.
                    GoTo finally_exsit
                Case Else
                    ErrString = String.Format("Error code {0}", err)
            End Select

            Settings.traceSvc.WriteTraceError("Sendor init error in modSensor - InitSensors: {0}", ErrString)

            LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensor Error: {0}", ErrString))
finally_exsit:
            ' Reached after success and after a logged SDK error alike. An exception caught by the
            ' outer Catch skips this line, so the marker survives and blocks the next InitSensors.
            If IO.File.Exists(ExpandEnvironment(Settings.BasePath & "\NoSensors")) Then IO.File.Delete(ExpandEnvironment(Settings.BasePath & "\NoSensors"))
        Catch ex As Exception
            Settings.traceSvc.WriteTraceException(ex, "General error in modSensor - InitSensors")
            LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensor Init Error: {0}", ex.Message))
        End Try
        Settings.traceSvc.WriteTrace("Exiting modSensor - InitSensors: SensorsEnabled is {0}", SensorsEnabled)
    End Sub

    ''' <summary>
    ''' Does nothing when sensors are disabled, so repeated calls are harmless. The flag is cleared
    ''' before the SDK is closed, so even a failing Close leaves the module disabled.
    ''' </summary>
    Sub CloseSensors()
        Try
            SyncLock SensorLock
            If SensorsEnabled Then
                SensorsEnabled = False
                SDKInstance.Close()
                SDKInstance.DestroyInstance()

                Try
                    ' Opens the services key writable and deletes every service subkey whose name
                    ' starts with the prefix; ToUpperInvariant makes that match ignore case. A
                    ' failure here is only logged.
                    Using regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\services\", True)
                        Dim CpuZServices As String() = regKey.GetSubKeyNames
                        For Each item As String In CpuZServices
                            If item.ToUpperInvariant.StartsWith("CPUZ") Then
                                regKey.DeleteSubKeyTree(item)
                            End If
                        Next
                    End Using
                Catch ex As Exception
                    LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensor Close unable to clean up registry SYSTEM\CurrentControlSet\services\cpuz136\"))
                End Try
            End If
            End SyncLock
        Catch ex As Exception
            LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensor Close Error: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the SDK's cached readings under the lock; it does nothing when sensors are
    ''' disabled.
    ''' </summary>
    Sub UpdateSensorData()
        Try
            SyncLock SensorLock
                If SensorsEnabled Then SDKInstance.RefreshInformation()
            End SyncLock
        Catch ex As Exception
            LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensors Update Error: {0}", ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Adds one group of six keys per reading (sid, smn, ssn, svl, svm, ssc) with numeric suffixes
    ''' 1, 2, 3. When sensors are disabled it adds only siddel=1; when the NoSensors opt-out is
    ''' present it adds nothing.
    ''' </summary>
    Sub GetSensors(ByRef Status As Specialized.NameValueCollection)
        Settings.traceSvc.WriteTrace("Entering modSensor - GetSensors")
        Try
            SyncLock SensorLock
            If Not SensorsEnabled Then
                Settings.traceSvc.WriteTrace("Sensor check skipped in modSensor - GetSensors: SensorsEnabled is false")
                Status.Add("siddel", "1")
            Else
                ' Exit Sub inside SyncLock still releases SensorLock.
                If IO.File.Exists(ExpandEnvironment(Settings.BasePath & "\NoSensors")) OrElse ManagedDictionaryTemplateProperties.SafeCheckKey("lt_nosensors") Then
                    Settings.traceSvc.WriteTrace("Sensor check skipped in modSensor - GetSensors: NoSensors template property/file is present")
                    Exit Sub
                End If

                Dim DeviceName As String = ""
                Dim SensorName As String = ""
                Dim modValue As Integer
                Dim NumDevices As Integer
                Dim SensorNumDev As Integer
                Dim SensorClass As Integer
                Dim SensorID As Integer
                Dim SensorValue As Single
                Dim SensorMax As Single
                Dim SensorMin As Single
                Dim SensorCountID As Integer

                ' One counter is shared by every device and sensor class, so key suffixes do not
                ' repeat within a single call.
                SensorCountID = 1
                NumDevices = SDKInstance.GetNumberOfDevices
                LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Information, String.Format("Number of Hardware Monitors: {0}", NumDevices))

                For SensorNumDev = 0 To NumDevices - 1
                    DeviceName = SDKInstance.GetDeviceName(SensorNumDev)

                    'Get Temperature Sensors
                    For SensorID = 0 To SDKInstance.GetNumberOfSensors(SensorNumDev, SENSOR_CLASSES.SC_TEMPERATURE) - 1
                        If SDKInstance.GetSensorInfos(SensorNumDev, SensorID, SENSOR_CLASSES.SC_TEMPERATURE, modValue, SensorName, SensorClass, SensorValue, SensorMin, SensorMax) Then
                            If SensorValue > 0.0 AndAlso SensorMax > 0.0 Then
                                ' The sid is the class digit, the device number plus one (VB
                                ' evaluates + before &), a literal 0, then the sensor index. For
                                ' example, device 0, temperature sensor 3 gives "1" & 1 & 0 & 3 =
                                ' "1103". Temperature readings are kept only when both value and
                                ' limit are above zero.
                                Status.Add("sid" & SensorCountID, "1" & SensorNumDev + 1 & 0 & SensorID)
                                Status.Add("smn" & SensorCountID, AgentCommunications.FormatString(DeviceName))
                                Status.Add("ssn" & SensorCountID, AgentCommunications.FormatString(SensorName))
                                Status.Add("svl" & SensorCountID, AgentCommunications.FormatString(SensorValue))
                                Status.Add("svm" & SensorCountID, AgentCommunications.FormatString(SensorMax))
                                Status.Add("ssc" & SensorCountID, AgentCommunications.FormatString(SENSOR_CLASSES.SC_TEMPERATURE))
                                SensorCountID += 1
                            End If
                        End If
                    Next

                    'Get RPM Sensors
                    For SensorID = 0 To SDKInstance.GetNumberOfSensors(SensorNumDev, SENSOR_CLASSES.SC_FAN) - 1
                        ' Fan readings are added without a value filter, and svm carries the SDK
                        ' minimum instead of the maximum.
                        If SDKInstance.GetSensorInfos(SensorNumDev, SensorID, SENSOR_CLASSES.SC_FAN, modValue, SensorName, SensorClass, SensorValue, SensorMin, SensorMax) Then
                            Status.Add("sid" & SensorCountID, "2" & SensorNumDev + 1 & 0 & SensorID)
                            Status.Add("smn" & SensorCountID, AgentCommunications.FormatString(DeviceName))
                            Status.Add("ssn" & SensorCountID, AgentCommunications.FormatString(SensorName))
                            Status.Add("svl" & SensorCountID, AgentCommunications.FormatString(SensorValue))
                            Status.Add("svm" & SensorCountID, AgentCommunications.FormatString(SensorMin))
                            Status.Add("ssc" & SensorCountID, AgentCommunications.FormatString(SENSOR_CLASSES.SC_FAN))
                            SensorCountID += 1
                        End If
                    Next

                    'Get Voltage Sensors
                    For SensorID = 0 To SDKInstance.GetNumberOfSensors(SensorNumDev, SENSOR_CLASSES.SC_VOLTAGE) - 1
                        ' Voltage follows the fan pattern: no value filter, and svm holds the
                        ' minimum.
                        If SDKInstance.GetSensorInfos(SensorNumDev, SensorID, SENSOR_CLASSES.SC_VOLTAGE, modValue, SensorName, SensorClass, SensorValue, SensorMin, SensorMax) Then
                            Status.Add("sid" & SensorCountID, "3" & SensorNumDev + 1 & 0 & SensorID)
                            Status.Add("smn" & SensorCountID, AgentCommunications.FormatString(DeviceName))
                            Status.Add("ssn" & SensorCountID, AgentCommunications.FormatString(SensorName))
                            Status.Add("svl" & SensorCountID, AgentCommunications.FormatString(SensorValue))
                            Status.Add("svm" & SensorCountID, AgentCommunications.FormatString(SensorMin))
                            Status.Add("ssc" & SensorCountID, AgentCommunications.FormatString(SENSOR_CLASSES.SC_VOLTAGE))
                            SensorCountID += 1
                        End If
                    Next

                    ' Get Current Sensors
                    For SensorID = 0 To SDKInstance.GetNumberOfSensors(SensorNumDev, SENSOR_CLASSES.SC_CURRENT) - 1
                        ' Current readings have no value filter and report the maximum in svm,
                        ' like temperature.
                        If SDKInstance.GetSensorInfos(SensorNumDev, SensorID, SENSOR_CLASSES.SC_CURRENT, modValue, SensorName, SensorClass, SensorValue, SensorMin, SensorMax) Then
                            Status.Add("sid" & SensorCountID, "4" & SensorNumDev + 1 & 0 & SensorID)
                            Status.Add("smn" & SensorCountID, AgentCommunications.FormatString(DeviceName))
                            Status.Add("ssn" & SensorCountID, AgentCommunications.FormatString(SensorName))
                            Status.Add("svl" & SensorCountID, AgentCommunications.FormatString(SensorValue))
                            Status.Add("svm" & SensorCountID, AgentCommunications.FormatString(SensorMax))
                            Status.Add("ssc" & SensorCountID, AgentCommunications.FormatString(SENSOR_CLASSES.SC_CURRENT))
                            SensorCountID += 1
                        End If
                    Next

                    'Get Usage Sensors
                    For SensorID = 0 To SDKInstance.GetNumberOfSensors(SensorNumDev, SENSOR_CLASSES.SC_USAGE) - 1
                        If SDKInstance.GetSensorInfos(SensorNumDev, SensorID, SENSOR_CLASSES.SC_USAGE, modValue, SensorName, SensorClass, SensorValue, SensorMin, SensorMax) Then
                            ' And here evaluates both comparisons; because they have no side
                            ' effects, the result matches the AndAlso used for temperature.
                            If (SensorValue > 0.0 And SensorMax > 0.0) Then
                                Status.Add("sid" & SensorCountID, "5" & SensorNumDev + 1 & 0 & SensorID)
                                Status.Add("smn" & SensorCountID, AgentCommunications.FormatString(DeviceName))
                                Status.Add("ssn" & SensorCountID, AgentCommunications.FormatString(SensorName))
                                Status.Add("svl" & SensorCountID, AgentCommunications.FormatString(SensorValue))
                                Status.Add("svm" & SensorCountID, AgentCommunications.FormatString(SensorMax))
                                Status.Add("ssc" & SensorCountID, AgentCommunications.FormatString(SENSOR_CLASSES.SC_USAGE))
                            End If
                            SensorCountID += 1
                        End If
                    Next
                Next
            End If
            End SyncLock
        Catch ex As Exception
            Settings.traceSvc.WriteTraceException(ex, "General error in modSensor - GetSensors")
            LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensors Get Error: {0}", ex.Message))
        End Try
        Settings.traceSvc.WriteTrace("Exiting modSensor - GetSensors")
    End Sub

    ''' <summary>
    ''' When sensorId is "0", returns the lowest fan or voltage reading, or the highest reading for
    ''' any other class, across all devices. Otherwise it reads one sensor identified by a sid from
    ''' GetSensors. It returns 0.0 when sensors are disabled, when the read fails or on any
    ''' exception; stringResult is set only when a reading is chosen.
    ''' </summary>
    Function GetSensorValue(sensorId As String, sensorClass As Integer, ByRef stringResult As String) As Single
        SyncLock SensorLock
        If SensorsEnabled = False Then Return 0.0

        Try
            Dim DeviceName As String = ""
            Dim SensorName As String = ""
            Dim ReturnedClass As Integer
            Dim SensorValue As Single
            Dim SensorMax As Single
            Dim SensorMin As Single
            Dim SensorDeviceID As Integer
            Dim SensorLimit As Single

            If sensorId = "0" Then
                Dim numDevices As Integer = SDKInstance.GetNumberOfDevices
                If sensorClass = SENSOR_CLASSES.SC_FAN OrElse sensorClass = SENSOR_CLASSES.SC_VOLTAGE Then
                    ' Fan and voltage start from 999999 so the first real reading replaces it; for
                    ' example, readings of 1200 and 900 give 900. Other classes start at 0, so
                    ' only positive readings count, and with none the result is 0 and stringResult
                    ' is left unchanged.
                    SensorMax = 999999.0
                End If

                For deviceId As Integer = 0 To numDevices - 1
                    DeviceName = SDKInstance.GetDeviceName(deviceId)

                    For sensorIdx As Integer = 0 To SDKInstance.GetNumberOfSensors(deviceId, sensorClass) - 1
                        ' The sensor's own limit goes into SensorLimit, so SensorMax keeps the
                        ' running best value, and the "max" in the text equals the chosen reading.
                        If SDKInstance.GetSensorInfos(deviceId, sensorIdx, sensorClass, Nothing, SensorName, ReturnedClass, SensorValue, SensorMin, SensorLimit) Then
                            If sensorClass = SENSOR_CLASSES.SC_FAN OrElse sensorClass = SENSOR_CLASSES.SC_VOLTAGE Then
                                'Return lowest sensor On all devices.
                                If SensorValue < SensorMax Then
                                    SensorMax = SensorValue
                                    stringResult = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} on {1} reads {2} with a max of {3} ", SensorName, DeviceName, SensorValue, SensorMax)
                                End If
                            Else
                                'others, return highest sensor on all devices.
                                If SensorValue > SensorMax Then
                                    SensorMax = SensorValue
                                    stringResult = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} on {1} reads {2} with a max of {3} ", SensorName, DeviceName, SensorValue, SensorMax)
                                End If
                            End If
                        End If
                    Next
                Next
                Return SensorMax
            Else
                ' The class digit at the front is ignored; the class comes from sensorClass. With
                ' a single-digit index, the literal 0 added by GetSensors makes the last two
                ' characters the index. For "1103", the last two characters "03" give index 3,
                ' Substring(1, 1) gives device 1, and the SDK is asked for device 0.
                Dim sensorIdx As Integer = Integer.Parse(sensorId.Substring(sensorId.Length - 2))
                SensorDeviceID = Integer.Parse(sensorId.Substring(1, sensorId.Length - 3))
                DeviceName = SDKInstance.GetDeviceName(SensorDeviceID - 1)
                ' A short or non-numeric id throws in the parsing above, which the Catch logs
                ' before the method returns 0.0.
                If SDKInstance.GetSensorInfos(SensorDeviceID - 1, sensorIdx, sensorClass, SensorDeviceID, SensorName, ReturnedClass, SensorValue, SensorMin, SensorMax) Then
                    stringResult = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0} on {1} reads {2} with a max of {3} ", SensorName, DeviceName, SensorValue, SensorMax)
                    Return SensorValue
                End If
            End If
        Catch ex As Exception
            LogError.LogAgentEvent(Settings.SYSTEM_LOG, LogError.Event_Type.Error, String.Format("Sensor Get Error: {0}", ex.Message))
        End Try

        ' Returning inside SyncLock releases the lock; this line covers a disabled result, a
        ' failed read and a caught exception.
        Return 0.0
        End SyncLock
    End Function

#Region "Registry Sensor Check"
    ''' <summary>
    ''' Runs once when no SensorsEnabled value is stored yet: it resets the SDK, then records the
    ''' current opt-in state.
    ''' </summary>
    Private Sub sensorRegistryStartup()
        Using evvaLinRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey, True)
            If evvaLinRegKey.GetValue("SensorsEnabled") Is Nothing Then
                sensorReset()
                Dim SensorEnabled = isSensorEnabled()
                evvaLinRegKey.SetValue("SensorsEnabled", SensorEnabled)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Only raises a stored False to True and never resets. It needs the value written by
    ''' sensorRegistryStartup, because ToString on a missing value would throw.
    ''' </summary>
    Private Sub sensorRegistrySync()
        Using evvaLinRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey, True)
            Dim SensorEnabled = isSensorEnabled()
            If Not Convert.ToBoolean(evvaLinRegKey.GetValue("SensorsEnabled").ToString()) AndAlso SensorEnabled Then
                evvaLinRegKey.SetValue("SensorsEnabled", SensorEnabled)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Resets the SDK only on a change from opted in to opted out; a change to opted in is only
    ''' recorded. Failures are logged and never reach the watcher thread.
    ''' </summary>
    Public Sub sensorEvaluateStateChange()
        Try
            Dim SensorEnabled = isSensorEnabled()
            Using evvaLinRegKey As RegistryKey = Registry.LocalMachine.OpenSubKey(EvvaLinSvcBaseRegKey, True)
                If Convert.ToBoolean(evvaLinRegKey.GetValue("SensorsEnabled").ToString()) AndAlso Not SensorEnabled Then
                    sensorReset()
                End If
                evvaLinRegKey.SetValue("SensorsEnabled", SensorEnabled)
            End Using
        Catch ex As Exception
            LogError.LogEvent("Error enountered while evaluating Enabled Sensors settings change: " & ex.Message, False, False)
        End Try
    End Sub

    ''' <summary>
    ''' All three sources are read on every call; both file names match the watcher's "sensors*"
    ''' filter.
    ''' </summary>
    Private Function isSensorEnabled() As Boolean
        Return IO.File.Exists(ExpandEnvironment(BasePath & "\sensors")) OrElse
            IO.File.Exists(ExpandEnvironment(BasePath & "\sensors.txt")) OrElse
            ManagedDictionaryTemplateProperties.SafeCheckKey("lt_sensors")
    End Function

    ''' <summary>
    ''' Holding the lock across both calls means no reader sees the SDK between Close and Init.
    ''' </summary>
    Private Sub sensorReset()
        SyncLock SensorLock
            CloseSensors()
            InitSensors()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only file or folder names are watched, so editing a marker file's contents raises no event.
    ''' Only Created, Deleted and Renamed are handled.
    ''' </summary>
    Public Sub LaunchSensorFileWatcher()
        Dim dirWatcher As New IO.FileSystemWatcher With {
            .Path = ExpandEnvironment(BasePath),
            .Filter = "sensors*",
            .NotifyFilter = IO.NotifyFilters.DirectoryName Or IO.NotifyFilters.FileName
        }
        ' Watcher events arrive on thread-pool threads; sensorReset takes SensorLock, so a reset
        ' waits for the sensor calls in progress. The event arguments are ignored, and every change
        ' re-reads all opt-in sources.
        AddHandler dirWatcher.Created, Sub() sensorEvaluateStateChange()
        AddHandler dirWatcher.Deleted, Sub() sensorEvaluateStateChange()
        AddHandler dirWatcher.Renamed, Sub() sensorEvaluateStateChange()
        ' Events are enabled before the startup and sync steps, so a file change made at launch is
        ' not missed.
        dirWatcher.EnableRaisingEvents = True
        ' Startup must run before sync, because sync reads the registry value that startup
        ' creates.
        sensorRegistryStartup()
        sensorRegistrySync()
    End Sub
#End Region
End Module
End Namespace
