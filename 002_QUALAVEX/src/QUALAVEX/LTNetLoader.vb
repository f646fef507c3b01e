' Loads an external .NET assembly from a file's bytes and wraps its network-scanning types behind
' plain classes that are reached only through reflection. The LTNetLoader constructor reads and
' loads the assembly, then runs every wrapper's shared Initialize method, which caches a
' System.Type and PropertyInfo or FieldInfo objects in shared fields; only after that does it
' create the LTNetNetwork wrapper. The wrapper constructors read their values through those cached
' members, so Initialize must already have run before any wrapper is built. LTNetNetwork
' subscribes its own public handler methods to the foreign network object's events and re-raises
' them as typed events carrying snapshot wrappers such as LTNetDeviceEventArgs and
' LTNetIPEventArgs. Device wrappers build nested wrappers for MAC, IP, switch, host and SNMP data
' when the foreign object provides them.
Namespace QUALAVEX
''' <summary>
''' Holds the loaded assembly and a single network wrapper; in the code shown, the shared Initialize
''' methods of the wrapper classes are called only from this constructor.
''' </summary>
Public Class LTNetLoader

    ''' <summary>
    ''' Because the assembly is loaded from a byte array and not by path, the file stream can be
    ''' closed as soon as the bytes are read.
    ''' </summary>
    Private _loadedAssembly As System.Reflection.Assembly

    ''' <summary>
    ''' Reads the whole file, loads it as an assembly, fills each wrapper's reflection cache, and
    ''' then creates the network wrapper; any failure while reading or loading is logged and
    ''' rethrown.
    ''' </summary>
    Sub New(ByVal libraryLocation As String)
        Try
            ' FileShare.Read lets other processes keep reading the library while this stream is
            ' open, but blocks writers until the stream is closed.
            Using fsSourceStream As IO.FileStream = New IO.FileStream(libraryLocation,
                                                                  IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                ' Create a data to hold the bytes read from the stream.
                Dim data() As [Byte] = New [Byte](CType(fsSourceStream.Length - 1, Integer)) {}

                ' Asks for the whole file length in one call, starting at offset 0 of the buffer.
                fsSourceStream.Read(data, 0, CType(fsSourceStream.Length, Integer))
                fsSourceStream.Close()

                ' Assembly.Load throws BadImageFormatException when the bytes are not a valid
                ' assembly; the Catch below logs that exception and rethrows it.
                _loadedAssembly = System.Reflection.Assembly.Load(data)
            End Using

        Catch ex As Exception
            ' The library path and the exception message go to the access log before the exception
            ' leaves the constructor, so a failed load still leaves a trace.
            LTNetActivationThread.WriteLTNetAccessLog(String.Format("Unable to load ltnet from {0} : {1}", libraryLocation, ex.Message))
            ' The inner exception's message is logged on its own indented line, because the outer
            ' message alone may not show the underlying cause.
            If ex.InnerException IsNot Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("   Inner Exception: {0}", ex.InnerException.Message))
            End If
            ' A bare Throw rethrows the same exception and keeps its stack trace; the constructor
            ' then ends here, so none of the Initialize calls below run and no network wrapper is
            ' created.
            Throw
        End Try

        ' Each call below caches the foreign type and its members in shared fields. These calls
        ' must finish before any wrapper is constructed, because the wrapper constructors
        ' dereference those fields. Running them all before the network object is created also
        ' means that no event handler can build a wrapper while the caches are still empty.
        LTNetNetworkEventArgs.InitializeNetworkEventArgs(_loadedAssembly)
        LTNetSNMPAuth.Initialize(_loadedAssembly)
        LTNetDevice.InitializeDevice(_loadedAssembly)
        LTNetIPEventArgs.Initialize(_loadedAssembly)
        LTNetDeviceEventArgs.Initialize(_loadedAssembly)
        LTNetHost.InitializeHost(_loadedAssembly)
        LTNetSNMPHost.Initialize(_loadedAssembly)
        LTNetSwitch.Initialize(_loadedAssembly)
        LTNetMac.Initialize(_loadedAssembly)
        LTNetIP.Initialize(_loadedAssembly)
        LTNetSwitchMap.Initialize(_loadedAssembly)
        LTNetSwitchPort.Initialize(_loadedAssembly)
        LTNetSNMPHost.Initialize(_loadedAssembly)

        ' Assembly.GetType returns Nothing for an unknown name, and Activator.CreateInstance
        ' inside LTNetNetwork would then throw ArgumentNullException.
        _network = New LTNetNetwork(_loadedAssembly.GetType("LTNet.Network"))

    End Sub

    Private _network As LTNetNetwork

    ''' <summary>
    ''' Set once by the constructor and never replaced, so every caller sees the same network
    ''' wrapper.
    ''' </summary>
    Public ReadOnly Property Network() As LTNetNetwork
        Get
            Return _network
        End Get
    End Property

    ''' <summary>
    ''' Wraps one instance of the foreign network type. Every operation calls a foreign member by
    ''' its name through reflection, and foreign events are turned into typed .NET events whose
    ''' arguments are wrapper snapshots.
    ''' </summary>
    Public Class LTNetNetwork
        ''' <summary>
        ''' The foreign network instance; all reflective calls, field reads and event subscriptions
        ''' in this class target this object.
        ''' </summary>
        Private _networkObject As Object
        Private _networkType As System.Type
        ''' <summary>
        ''' Looked up with Public and NonPublic instance flags, so it still matches if the foreign
        ''' Configuration property is not public.
        ''' </summary>
        Private _configurationPropertyInfo As System.Reflection.PropertyInfo
        ''' <summary>
        ''' FirstDevice is read as a field, not a property, and it is read again on every call to
        ''' GetFirstDevice.
        ''' </summary>
        Private _firstDeviceFieldInfo As System.Reflection.FieldInfo

        ''' <summary>
        ''' Raised for every foreign event that is routed to GenericNetworkEventHandler, provided
        ''' its argument has exactly the foreign NetworkEventArgs type.
        ''' </summary>
        Public Event NetworkEvent(e As LTNetNetworkEventArgs)
        ''' <summary>
        ''' Raised only by ConnectivityEventHandler, and only for arguments of the exact
        ''' NetworkEventArgs type.
        ''' </summary>
        Public Event ConnectivityEvent(e As LTNetNetworkEventArgs)
        Public Event NewDeviceDetected(e As LTNetDeviceEventArgs)
        Public Event NewIPDetected(e As LTNetIPEventArgs)

        ''' <summary>
        ''' Creates the foreign object through its parameterless constructor, caches the
        ''' configuration and first-device members, and then subscribes the handlers. If the foreign
        ''' type has no public parameterless constructor, CreateInstance throws.
        ''' </summary>
        Public Sub New(t As System.Type)
            _networkType = t
            _networkObject = Activator.CreateInstance(_networkType)

            _configurationPropertyInfo = _networkType.GetProperty("Configuration", Reflection.BindingFlags.Instance Or
                                                     Reflection.BindingFlags.Public Or
                                                     Reflection.BindingFlags.NonPublic)

            _firstDeviceFieldInfo = _networkType.GetField("FirstDevice", (Reflection.BindingFlags.Instance Or
                                                                            Reflection.BindingFlags.Public Or
                                                                           Reflection.BindingFlags.NonPublic))

            ' these are events we want to know about
            AddEventHandler("GenericNetworkEventHandler", "InformationalEvent")
            ' Several foreign events share GenericNetworkEventHandler, so subscribers cannot tell
            ' which event fired except through the EventName carried in the wrapped arguments.
            AddEventHandler("GenericNetworkEventHandler", "DebugEvent")
            AddEventHandler("GenericNetworkEventHandler", "ErrorEvent")
            AddEventHandler("GenericNetworkEventHandler", "ScanStarted")
            AddEventHandler("GenericNetworkEventHandler", "ScanFinished")
            AddEventHandler("GenericNetworkEventHandler", "UpdateStarted")
            AddEventHandler("GenericNetworkEventHandler", "UpdateFinished")
            ' ConnectivityEvent is also attached to ConnectivityEventHandler further down, so a
            ' single firing raises both NetworkEvent and ConnectivityEvent on this wrapper.
            AddEventHandler("GenericNetworkEventHandler", "ConnectivityEvent")
            ' The two handlers registered here take two Object parameters, unlike the
            ' single-parameter generic handler, so their signatures must be compatible with the
            ' foreign event's delegate type.
            AddEventHandler("NewDeviceHandler", "NewDeviceDetected")
            AddEventHandler("NewIPHandler", "NewIPDetected")

            ' If the foreign type has no event with one of these names, GetEvent returns Nothing
            ' and AddEventHandler throws a NullReferenceException, which aborts construction.
            AddEventHandler("GenericNetworkEventHandler", "ScanProgressChanged")
            AddEventHandler("GenericNetworkEventHandler", "ScanProgress")

            AddEventHandler("ConnectivityEventHandler", "ConnectivityEvent")

        End Sub

        ''' <summary>
        ''' Binds a public method of this wrapper to a foreign event: it finds the method by name,
        ''' creates a delegate of the event's own handler type that targets Me, and attaches it to
        ''' the foreign instance.
        ''' </summary>
        Private Sub AddEventHandler(localMethodName As String, ltnetEventName As String)

            ' GetMethod with only a name searches public methods, so the handler methods must stay
            ' Public. Renaming one of them also requires changing the string passed in the
            ' constructor.
            Dim method As Reflection.MethodInfo = Me.GetType().GetMethod(localMethodName)
            Dim ltnetEventInfo As Reflection.EventInfo = _networkType.GetEvent(ltnetEventName)

            ' CreateDelegate throws an ArgumentException when the local method's parameters cannot
            ' bind to the foreign delegate's signature; using Object parameters lets the foreign
            ' argument types bind without referencing them at compile time.
            Dim handler As System.Delegate = System.Delegate.CreateDelegate(ltnetEventInfo.EventHandlerType, Me, method)
            ltnetEventInfo.AddEventHandler(_networkObject, handler)
        End Sub

        ''' <summary>
        ''' Fetches the configuration object again on each call, so each setter changes whatever
        ''' object the foreign property currently returns.
        ''' </summary>
        Private Function GetNetworkConfigObject() As Object
            Return _configurationPropertyInfo.GetValue(_networkObject, Nothing)
        End Function

        ''' <summary>
        ''' Returns Nothing when the foreign FirstDevice field is empty; otherwise it returns a new
        ''' LTNetDevice snapshot each time, so later changes in the foreign object are not reflected
        ''' in a device returned earlier.
        ''' </summary>
        Public Function GetFirstDevice() As LTNetDevice
            Dim foundDevice As Object = _firstDeviceFieldInfo.GetValue(_networkObject)
            If foundDevice Is Nothing Then
                Return Nothing
            Else
                Return New LTNetDevice(foundDevice)
            End If
        End Function


        ''' <summary>
        ''' Uses an exact type comparison, so an argument of any other type, including a subclass,
        ''' is dropped without raising an event or writing a log entry.
        ''' </summary>
        Public Sub GenericNetworkEventHandler(networkArgs As Object)
            If networkArgs.GetType() Is LTNetNetworkEventArgs.NetworkEventArgsType Then
                Dim args As New LTNetNetworkEventArgs(networkArgs)
                RaiseEvent NetworkEvent(args)
            End If
        End Sub

        Public Sub ConnectivityEventHandler(networkArgs As Object)
            If networkArgs.GetType() Is LTNetNetworkEventArgs.NetworkEventArgsType Then
                Dim args As New LTNetNetworkEventArgs(networkArgs)
                RaiseEvent ConnectivityEvent(args)
            End If
        End Sub

        ''' <summary>
        ''' The subnet argument is accepted only to match the foreign delegate's signature and is
        ''' not used.
        ''' </summary>
        Public Sub NewDeviceHandler(subnet As Object, deviceEvent As Object)
            LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Got New Device Detected event - type: {0}", deviceEvent.GetType()))

            If deviceEvent.GetType() Is LTNetDeviceEventArgs.DeviceEventArgsType Then
                Dim newArgs As LTNetDeviceEventArgs = New LTNetDeviceEventArgs(deviceEvent)
                ' When the wrapped event has no device, the If expression yields Nothing, and
                ' String.Format renders that as an empty device name.
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Raising event for device {0}", If(newArgs.Device Is Nothing, Nothing, newArgs.Device.DeviceName)))
                RaiseEvent NewDeviceDetected(newArgs)
            End If
        End Sub

        ''' <summary>
        ''' Unlike the generic handlers, this handler writes a log entry for arguments of an
        ''' unexpected type instead of dropping them silently.
        ''' </summary>
        Public Sub NewIPHandler(subnet As Object, detectedIpAddressEventArgs As Object)

            If detectedIpAddressEventArgs.GetType() Is LTNetIPEventArgs.IPEventArgsType Then
                Dim newArgs As LTNetIPEventArgs = New LTNetIPEventArgs(detectedIpAddressEventArgs)
                RaiseEvent NewIPDetected(newArgs)
            Else
                LTNetActivationThread.WriteLTNetAccessLog("IPHander got unexpected type: " & detectedIpAddressEventArgs.GetType.ToString)

            End If

        End Sub


        ''' <summary>
        ''' FastScan is set as a field found with Public and NonPublic instance flags. If no such
        ''' field exists, GetField returns Nothing and the SetValue call throws a
        ''' NullReferenceException.
        ''' </summary>
        Public Sub SetFastScan(fastScanActive As Boolean)
            Dim ltnetConfiguration As Object = GetNetworkConfigObject()
            ' LTNet does not expose FastScan yet
            Dim fastScanField = ltnetConfiguration.GetType().GetField("FastScan", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or
                                                                                             Reflection.BindingFlags.NonPublic)
            fastScanField.SetValue(ltnetConfiguration, fastScanActive)
        End Sub

        ''' <summary>
        ''' Looks up the property on the runtime type of the configuration object on every call, so
        ''' nothing is cached here.
        ''' </summary>
        Public Sub SetInteractiveState(interactiveState As Boolean)
            Dim ltnetConfiguration As Object = GetNetworkConfigObject()

            Dim InteractiveProperty As Reflection.PropertyInfo
            InteractiveProperty = ltnetConfiguration.GetType().GetProperty("Interactive", Reflection.BindingFlags.Instance Or
                                                                                             Reflection.BindingFlags.Public Or
                                                                                             Reflection.BindingFlags.NonPublic)
            InteractiveProperty.SetValue(ltnetConfiguration, interactiveState, Nothing)
        End Sub

        ''' <summary>
        ''' The Integer is boxed and passed to PropertyInfo.SetValue, which throws ArgumentException
        ''' if the foreign property's type cannot accept it.
        ''' </summary>
        Public Sub SetMaxThreads(maxThreads As Integer)
            Dim ltnetConfiguration As Object = GetNetworkConfigObject()

            Dim InteractiveProperty As Reflection.PropertyInfo
            InteractiveProperty = ltnetConfiguration.GetType().GetProperty("MaxThreads", Reflection.BindingFlags.Instance Or
                                                                                             Reflection.BindingFlags.Public Or
                                                                                             Reflection.BindingFlags.NonPublic)
            InteractiveProperty.SetValue(ltnetConfiguration, maxThreads, Nothing)
        End Sub

        ''' <summary>
        ''' Follows the same lookup and assignment pattern as SetInteractiveState, but for the
        ''' EnableArp property.
        ''' </summary>
        Public Sub SetEnableArp(enable As Boolean)
            Dim ltnetConfiguration As Object = GetNetworkConfigObject()

            Dim InteractiveProperty As Reflection.PropertyInfo
            InteractiveProperty = ltnetConfiguration.GetType().GetProperty("EnableArp", Reflection.BindingFlags.Instance Or
                                                                                             Reflection.BindingFlags.Public Or
                                                                                             Reflection.BindingFlags.NonPublic)
            InteractiveProperty.SetValue(ltnetConfiguration, enable, Nothing)
        End Sub


        ''' <summary>
        ''' GetMethod matches by name alone and throws AmbiguousMatchException if the foreign type
        ''' overloads the method. An exception thrown inside the foreign method reaches the caller
        ''' wrapped in a TargetInvocationException. The pass-through methods below follow the same
        ''' rules.
        ''' </summary>
        Public Sub LoadSubnets(s As String)
            _networkType.GetMethod("LoadSubnets").Invoke(_networkObject, New Object() {s})
        End Sub
        Public Sub AddExclusionIp(s As String)
            _networkType.GetMethod("AddExclusionIp").Invoke(_networkObject, New Object() {s})
        End Sub
        Public Sub ScanNetwork()
            ' Passing Nothing as the argument array invokes a method that takes no parameters.
            _networkType.GetMethod("ScanNetwork").Invoke(_networkObject, Nothing)
        End Sub

        Public Sub Ping(fastPing As Boolean)
            _networkType.GetMethod("Ping").Invoke(_networkObject, New Object() {fastPing})
        End Sub

        Public Sub MapNetwork(exportFilelocation As String)
            _networkType.GetMethod("MapNetwork").Invoke(_networkObject, New Object() {exportFilelocation})
        End Sub

        ''' <summary>
        ''' Converts the enumerable returned by the foreign method into a dictionary keyed by each
        ''' switch map's MacAddress. Dictionary.Add throws ArgumentException when two maps share a
        ''' MAC address, and ArgumentNullException when a MacAddress is Nothing.
        ''' </summary>
        Public Function GetNetworkSwitchMap() As Dictionary(Of String, LTNetSwitchMap)
            Dim switchMapList As Object = _networkType.GetMethod("GetNetworkSwitchMap").Invoke(_networkObject, Nothing)
            Dim retlist As New Dictionary(Of String, LTNetSwitchMap)

            Dim foundSwitchMap As LTNetSwitchMap

            ' TryCast yields Nothing when the result is not IEnumerable, and the For Each loop
            ' then throws a NullReferenceException.
            Dim coll = TryCast(switchMapList, System.Collections.IEnumerable)
            For Each switchMap As Object In coll
                foundSwitchMap = New LTNetSwitchMap(switchMap)
                ' The key is the MAC string exactly as the foreign object gives it. LTNetMac, in
                ' contrast, rewrites colons as hyphens, so "00:11:22:33:44:55" here stays as
                ' written but becomes "00-11-22-33-44-55" in an LTNetMac.
                retlist.Add(foundSwitchMap.MacAddress, foundSwitchMap)
            Next

            Return retlist
        End Function

        Public Sub AddSensitiveIP(s As String)
            _networkType.GetMethod("AddSensitiveIP").Invoke(_networkObject, New Object() {s})
        End Sub

        Public Sub AddDebugIP(s As String)
            _networkType.GetMethod("AddDebugIP").Invoke(_networkObject, New Object() {s})
        End Sub


        Public Sub ClearSNMPAuthorizations()
            _networkType.GetMethod("ClearSNMPAuthorizations").Invoke(_networkObject, Nothing)
        End Sub

        ''' <summary>
        ''' The six values are passed by position, so their order must match the foreign method's
        ''' parameter order exactly.
        ''' </summary>
        Public Sub AddSNMPAuthentication(version As Integer,
                                         password As String,
                                         username As String,
                                         authmethod As Integer,
                                         encryptMethod As Integer,
                                         encryptionPassword As String)
            _networkType.GetMethod("AddSNMPAuthentication").Invoke(_networkObject, New Object() {version, password, username, authmethod, encryptMethod, encryptionPassword})
        End Sub
        Public Function TestDeviceOnlineStatus(macAddress As String) As Integer
            ' Invoke returns a boxed Object, and VB converts it to Integer on return; a result
            ' that cannot be converted throws InvalidCastException.
            Return _networkType.GetMethod("TestDeviceOnlineStatus").Invoke(_networkObject, New Object() {macAddress})
        End Function

    End Class

    ''' <summary>
    ''' Snapshot of a foreign device. Name, description and MAC data are always read, and a Switch,
    ''' SNMPHost or Host wrapper is filled in when the device's runtime type matches exactly.
    ''' </summary>
    Public Class LTNetDevice
        Public Property DeviceName As String
        Public Property DeviceDescription As String
        Public Property [Switch] As LTNetSwitch
        Public Property SNMPHost As LTNetSNMPHost
        Public Property Host As LTNetHost
        Public Property Mac As LTNetMac

        Public ReadOnly Property IPAddress As String
            Get
                If Mac IsNot Nothing AndAlso Mac.IPs IsNot Nothing AndAlso Mac.IPs.Count > 0 Then
                    Return Mac.IPs.Item(0).IPAddress
                ElseIf SNMPHost IsNot Nothing AndAlso SNMPHost.SNMPIP IsNot Nothing Then
                    Return SNMPHost.SNMPIP.IPAddress
                Else
                    Return "0.0.0.0"

                End If
            End Get
        End Property

        Private _originalObject As Object

        ''' <summary>
        ''' Order matters in this constructor: Mac, Switch, SNMPHost and Host are all assigned
        ''' before the empty-name fallback, because that fallback reads IPAddress, which depends on
        ''' Mac and SNMPHost.
        ''' </summary>
        Public Sub New(o As Object)
            _originalObject = o

            ' Relies on InitializeDevice having run; otherwise the shared PropertyInfo is Nothing
            ' and this line throws.
            DeviceName = _propertyInfoDeviceName.GetValue(o, Nothing)
            DeviceDescription = _propertyInfoDeviceDescription.GetValue(o, Nothing)
            Dim macObject As Object = _propertyInfoMac.GetValue(o, Nothing)
            If macObject IsNot Nothing Then
                Me.Mac = New LTNetMac(macObject)
            End If

            Dim thisType As System.Type = o.GetType()
            LTNetActivationThread.WriteLTNetAccessLog(String.Format("  LTNetDevice type: {0}", thisType.ToString()))


            ' Each comparison uses Is on Type objects, which matches only the exact foreign type,
            ' so a subclass of LTNet.Switch would leave Switch as Nothing.
            If thisType Is LTNetSwitch.HostType Then
                Me.Switch = New LTNetSwitch(o)
            End If

            If thisType Is LTNetSNMPHost.HostType Then
                Me.SNMPHost = New LTNetSNMPHost(o)
            End If

            If thisType Is LTNetHost.HostType Then
                Me.Host = New LTNetHost(o)
            End If

            If String.IsNullOrEmpty(DeviceName) Then
                DeviceName = Me.IPAddress
            End If
        End Sub

        ''' <summary>
        ''' A switch's credentials take precedence. If Switch is set but has no auth, the method
        ''' returns Nothing and does not fall back to SNMPHost.
        ''' </summary>
        Public Function GetSnmpAuth() As LTNetSNMPAuth
            If Me.Switch IsNot Nothing Then
                Return Me.Switch.SnmpAuth
            ElseIf Me.SNMPHost IsNot Nothing Then
                Return Me.SNMPHost.SnmpAuth
            Else
                Return Nothing
            End If

        End Function

        Public Shared Property DeviceType As System.Type

        Private Shared _propertyInfoDeviceName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoDeviceDescription As System.Reflection.PropertyInfo
        Private Shared _propertyInfoMac As System.Reflection.PropertyInfo
        ''' <summary>
        ''' GetProperty with only a name matches public properties only. A missing name leaves the
        ''' field Nothing, and the failure shows up later, when a device is constructed.
        ''' </summary>
        Public Shared Sub InitializeDevice(a As System.Reflection.Assembly)
            DeviceType = a.GetType("LTNet.Device")
            _propertyInfoDeviceName = DeviceType.GetProperty("DeviceName")
            _propertyInfoDeviceDescription = DeviceType.GetProperty("DeviceDescription")
            ' Property lookup is case-sensitive by default, so this must match the foreign member
            ' "MAC" exactly.
            _propertyInfoMac = DeviceType.GetProperty("MAC")

        End Sub

    End Class

    ''' <summary>
    ''' Snapshot of a foreign IP event; LTNetNetwork builds it only after checking the exact type
    ''' against IPEventArgsType.
    ''' </summary>
    Public Class LTNetIPEventArgs
        Public Property DebugValue As String
        Public Property EventName As String
        Public Property Method As String
        Public Property Eventime As Date
        Public Property IP As LTNetIP

        ''' <summary>
        ''' Leaves all properties at their defaults and reads nothing through reflection.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Shared Property IPEventArgsType As System.Type

        Private Shared _propertyInfoDebugValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoEventName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoMethod As System.Reflection.PropertyInfo
        Private Shared _propertyInfoEventTime As System.Reflection.PropertyInfo
        Private Shared _propertyInfoIP As System.Reflection.PropertyInfo
        ''' <summary>
        ''' Must run before any IP event is wrapped, since the reflection-based constructor
        ''' dereferences every cached PropertyInfo.
        ''' </summary>
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            IPEventArgsType = a.GetType("LTNet.IPEventArgs")
            _propertyInfoDebugValue = IPEventArgsType.GetProperty("DebugValue")
            _propertyInfoEventName = IPEventArgsType.GetProperty("EventName")
            _propertyInfoMethod = IPEventArgsType.GetProperty("Method")
            _propertyInfoEventTime = IPEventArgsType.GetProperty("EventTime")
            _propertyInfoIP = IPEventArgsType.GetProperty("IP")
        End Sub


        ''' <summary>
        ''' Values come back as Object and VB converts them implicitly, so a foreign EventTime that
        ''' cannot convert to Date throws InvalidCastException here.
        ''' </summary>
        Public Sub New(o As Object)
            DebugValue = _propertyInfoDebugValue.GetValue(o, Nothing)
            EventName = _propertyInfoEventName.GetValue(o, Nothing)
            Method = _propertyInfoMethod.GetValue(o, Nothing)
            Eventime = _propertyInfoEventTime.GetValue(o, Nothing)
            ' The nested IP is wrapped only when it is present, so IP stays Nothing for an event
            ' without an address.
            Dim ipObject As Object = _propertyInfoIP.GetValue(o, Nothing)
            If ipObject IsNot Nothing Then
                Me.IP = New LTNetIP(ipObject)
            End If

        End Sub


    End Class
    ''' <summary>
    ''' Snapshot of a foreign device event; it builds a nested LTNetDevice, which in turn requires
    ''' the device, MAC, IP, switch, host and SNMP caches to be initialized.
    ''' </summary>
    Public Class LTNetDeviceEventArgs
        Public Property DebugValue As String
        Public Property EventName As String
        Public Property OldValue As Object
        Public Property NewValue As Object
        Public Property Eventime As Date
        Public Property Device As LTNetDevice

        Public Sub New()

        End Sub

        Public Shared Property DeviceEventArgsType As System.Type

        Private Shared _propertyInfoDebugValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoEventName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoOldValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoNewValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoEventTime As System.Reflection.PropertyInfo
        Private Shared _propertyInfoDevice As System.Reflection.PropertyInfo
        ''' <summary>
        ''' Caches the foreign DeviceEventArgs type and its six public properties; each lookup by
        ''' name returns Nothing if the member is absent.
        ''' </summary>
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            DeviceEventArgsType = a.GetType("LTNet.DeviceEventArgs")
            _propertyInfoDebugValue = DeviceEventArgsType.GetProperty("DebugValue")
            _propertyInfoEventName = DeviceEventArgsType.GetProperty("EventName")
            _propertyInfoOldValue = DeviceEventArgsType.GetProperty("OldValue")
            _propertyInfoNewValue = DeviceEventArgsType.GetProperty("NewValue")
            _propertyInfoEventTime = DeviceEventArgsType.GetProperty("EventTime")
            _propertyInfoDevice = DeviceEventArgsType.GetProperty("Device")
        End Sub

        ''' <summary>
        ''' OldValue and NewValue are kept as raw foreign objects and not wrapped, so callers
        ''' receive foreign types for them.
        ''' </summary>
        Public Sub New(o As Object)
            DebugValue = _propertyInfoDebugValue.GetValue(o, Nothing)
            EventName = _propertyInfoEventName.GetValue(o, Nothing)
            OldValue = _propertyInfoOldValue.GetValue(o, Nothing)
            NewValue = _propertyInfoNewValue.GetValue(o, Nothing)
            Eventime = _propertyInfoEventTime.GetValue(o, Nothing)
            ' A Nothing device leaves Device unset, and NewDeviceHandler checks for that case
            ' before logging the name.
            Dim deviceObject As Object = _propertyInfoDevice.GetValue(o, Nothing)
            If deviceObject IsNot Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Creating new LTNetDevice"))

                Me.Device = New LTNetDevice(deviceObject)
            End If
        End Sub

    End Class
    ''' <summary>
    ''' Minimal snapshot of a foreign Host; name and description are kept as Object, without
    ''' conversion.
    ''' </summary>
    Public Class LTNetHost
        Public Property DeviceName As Object
        Public Property DeviceDescription As Object
        Private _originalObject As Object

        Public Sub New(o As Object)
            _originalObject = o

            DeviceName = _propertyInfoDeviceName.GetValue(o, Nothing)
            DeviceDescription = _propertyInfoDeviceDescription.GetValue(o, Nothing)
        End Sub

        ''' <summary>
        ''' LTNetDevice compares a device's runtime type against this value to decide whether to
        ''' create a Host wrapper.
        ''' </summary>
        Public Shared Property HostType As System.Type

        Private Shared _propertyInfoDeviceName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoDeviceDescription As System.Reflection.PropertyInfo
        Public Shared Sub InitializeHost(a As System.Reflection.Assembly)
            HostType = a.GetType("LTNet.Host")
            _propertyInfoDeviceName = HostType.GetProperty("DeviceName")
            _propertyInfoDeviceDescription = HostType.GetProperty("DeviceDescription")
        End Sub
    End Class
    ''' <summary>
    ''' Snapshot of a generic foreign network event, built by both GenericNetworkEventHandler and
    ''' ConnectivityEventHandler.
    ''' </summary>
    Public Class LTNetNetworkEventArgs
        Public Property DebugValue As String
        Public Property EventName As String
        Public Property OldValue As Object
        Public Property NewValue As Object
        Public Property Eventime As Date

        Public Sub New()

        End Sub

        Public Shared Property NetworkEventArgsType As System.Type

        Private Shared _propertyInfoDebugValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoEventName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoOldValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoNewValue As System.Reflection.PropertyInfo
        Private Shared _propertyInfoEventTime As System.Reflection.PropertyInfo
        Public Shared Sub InitializeNetworkEventArgs(a As System.Reflection.Assembly)
            NetworkEventArgsType = a.GetType("LTNet.NetworkEventArgs")
            ' _NetworkEventArgsType is the backing field of the auto-property and holds the type
            ' that was just assigned.
            _propertyInfoDebugValue = _NetworkEventArgsType.GetProperty("DebugValue")
            _propertyInfoEventName = _NetworkEventArgsType.GetProperty("EventName")
            _propertyInfoOldValue = _NetworkEventArgsType.GetProperty("OldValue")
            _propertyInfoNewValue = _NetworkEventArgsType.GetProperty("NewValue")
            _propertyInfoEventTime = _NetworkEventArgsType.GetProperty("EventTime")
        End Sub

        ''' <summary>
        ''' Copies all five values once; later changes to the foreign arguments object are not seen.
        ''' </summary>
        Public Sub New(o As Object)
            DebugValue = _propertyInfoDebugValue.GetValue(o, Nothing)
            EventName = _propertyInfoEventName.GetValue(o, Nothing)
            OldValue = _propertyInfoOldValue.GetValue(o, Nothing)
            NewValue = _propertyInfoNewValue.GetValue(o, Nothing)
            Eventime = _propertyInfoEventTime.GetValue(o, Nothing)
        End Sub

    End Class
    ''' <summary>
    ''' Snapshot of a foreign MAC entry together with all of its IPs.
    ''' </summary>
    Public Class LTNetMac
        Private _originalObject As Object

        Public Property MacAddress As String
        ''' <summary>
        ''' Starts out as an empty list, so IPs is never Nothing, even when the constructor adds
        ''' nothing to it.
        ''' </summary>
        Public Property IPs As New List(Of LTNetIP)

        Public Sub New(o As Object)
            _originalObject = o

            ' Normalizes the separator, so "00:1A:2B:3C:4D:5E" becomes "00-1A-2B-3C-4D-5E". A
            ' Nothing MAC value throws NullReferenceException on ToString.
            MacAddress = _propertyInfoMacAddress.GetValue(o, Nothing).ToString().Replace(":", "-")
            ' CType throws InvalidCastException if IPs is not enumerable; if it is Nothing, the
            ' For Each loop throws NullReferenceException.
            Dim coll = CType(_propertyInfoIPs.GetValue(o, Nothing), System.Collections.IEnumerable)
            For Each ipObject As Object In coll
                IPs.Add(New LTNetIP(ipObject))
            Next

        End Sub

        Public Shared Property MacType As System.Type

        Private Shared _propertyInfoMacAddress As System.Reflection.PropertyInfo
        Private Shared _propertyInfoIPs As System.Reflection.PropertyInfo
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            MacType = a.GetType("LTNet.Mac")
            _propertyInfoMacAddress = MacType.GetProperty("MacAddress")
            _propertyInfoIPs = MacType.GetProperty("IPs")
        End Sub

    End Class

    ''' <summary>
    ''' Snapshot holding one IP address string read from a foreign IP object.
    ''' </summary>
    Public Class LTNetIP
        Private _originalObject As Object
        Public Property IPAddress As String

        Public Sub New(o As Object)
            _originalObject = o

            ' Assigned through implicit conversion from Object; a Nothing value gives a Nothing
            ' string, not an empty one.
            IPAddress = _propertyInfoAPAddress.GetValue(o, Nothing)
        End Sub

        Public Shared Property IPType As System.Type

        Private Shared _propertyInfoAPAddress As System.Reflection.PropertyInfo
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            IPType = a.GetType("LTNet.IP")
            _propertyInfoAPAddress = IPType.GetProperty("IPAddress")
        End Sub

    End Class
    ''' <summary>
    ''' SNMP credentials copied from foreign fields into public fields. LTNetSwitch and
    ''' LTNetSNMPHost create it when their foreign objects carry auth data.
    ''' </summary>
    Public Class LTNetSNMPAuth
        Public SNMPVersion As Integer
        Public Password As String
        Public Username As String
        Public AuthMethod As Integer
        Public EncryptionMethod As Integer
        Public EncryptionPassword As String

        Private _originalObject As Object
        Public Sub New(o As Object)
            _originalObject = o

            ' FieldInfo.GetValue takes only the instance, and each Object result is converted
            ' implicitly to the declared field type.
            SNMPVersion = _propertyInfoSNMPVersion.GetValue(o)
            Password = _propertyInfoPassword.GetValue(o)
            Username = _propertyInfoUsername.GetValue(o)
            AuthMethod = _propertyInfoAuthMethod.GetValue(o)
            EncryptionMethod = _propertyInfoEncryptionMethod.GetValue(o)
            EncryptionPassword = _propertyInfoEncryptionPassword.GetValue(o)
        End Sub

        Public Shared Property HostType As System.Type

        Private Shared _propertyInfoSNMPVersion As System.Reflection.FieldInfo
        Private Shared _propertyInfoPassword As System.Reflection.FieldInfo
        Private Shared _propertyInfoUsername As System.Reflection.FieldInfo
        Private Shared _propertyInfoAuthMethod As System.Reflection.FieldInfo
        Private Shared _propertyInfoEncryptionMethod As System.Reflection.FieldInfo
        Private Shared _propertyInfoEncryptionPassword As System.Reflection.FieldInfo

        ''' <summary>
        ''' Fields are matched with Public and NonPublic instance flags. A missing field is only
        ''' logged here, and constructing an LTNetSNMPAuth later throws a NullReferenceException on
        ''' that field.
        ''' </summary>
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            HostType = a.GetType("LTNet.SNMPAuth")
            _propertyInfoSNMPVersion = HostType.GetField("SNMPVersion", (Reflection.BindingFlags.Instance Or
                                                                        Reflection.BindingFlags.Public Or
                                                                        Reflection.BindingFlags.NonPublic))
            _propertyInfoPassword = HostType.GetField("Password", (Reflection.BindingFlags.Instance Or
                                                                        Reflection.BindingFlags.Public Or
                                                                        Reflection.BindingFlags.NonPublic))
            _propertyInfoUsername = HostType.GetField("Username", (Reflection.BindingFlags.Instance Or
                                                                        Reflection.BindingFlags.Public Or
                                                                        Reflection.BindingFlags.NonPublic))
            _propertyInfoAuthMethod = HostType.GetField("AuthMethod", (Reflection.BindingFlags.Instance Or
                                                                        Reflection.BindingFlags.Public Or
                                                                        Reflection.BindingFlags.NonPublic))
            _propertyInfoEncryptionMethod = HostType.GetField("EncryptionMethod", (Reflection.BindingFlags.Instance Or
                                                                        Reflection.BindingFlags.Public Or
                                                                        Reflection.BindingFlags.NonPublic))
            _propertyInfoEncryptionPassword = HostType.GetField("EncryptionPassword", (Reflection.BindingFlags.Instance Or
                                                                        Reflection.BindingFlags.Public Or
                                                                        Reflection.BindingFlags.NonPublic))


            ' Each check below logs which member lookup returned Nothing, without stopping
            ' initialization.
            If _propertyInfoSNMPVersion Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Unable to get SNMP Auth value _propertyInfoSNMPVersion"))
            End If
            If _propertyInfoPassword Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Unable to get SNMP Auth value _propertyInfoPassword"))
            End If
            If _propertyInfoUsername Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Unable to get SNMP Auth value _propertyInfoUsername"))
            End If
            If _propertyInfoAuthMethod Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Unable to get SNMP Auth value _propertyInfoAuthMethod"))
            End If
            If _propertyInfoEncryptionMethod Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Unable to get SNMP Auth value _propertyInfoEncryptionMethod"))
            End If
            If _propertyInfoEncryptionPassword Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("  Unable to get SNMP Auth value _propertyInfoEncryptionPassword"))
            End If



        End Sub
    End Class

    ''' <summary>
    ''' Snapshot of a foreign SNMP host; its IP and credentials are wrapped only when present.
    ''' </summary>
    Public Class LTNetSNMPHost
        Public Property DeviceName As Object
        Public Property DeviceDescription As Object
        Public Property SNMPIP As LTNetIP
        Public Property SnmpAuth As LTNetSNMPAuth

        Private _originalObject As Object

        Public Sub New(o As Object)
            _originalObject = o

            DeviceName = _propertyInfoDeviceName.GetValue(o, Nothing)
            DeviceDescription = _propertyInfoDeviceDescription.GetValue(o, Nothing)
            Dim ipObject = _propertyInfoSNMPIP.GetValue(o, Nothing)
            ' SNMPIP is the fallback that LTNetDevice.IPAddress uses when the MAC has no IPs.
            If ipObject IsNot Nothing Then Me.SNMPIP = New LTNetIP(ipObject)
            Dim snmpAuthObject As Object = _propertyInfoSNMPAuth.GetValue(o, Nothing)
            If snmpAuthObject IsNot Nothing Then Me.SnmpAuth = New LTNetSNMPAuth(snmpAuthObject)
        End Sub

        Public Shared Property HostType As System.Type

        Private Shared _propertyInfoDeviceName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoDeviceDescription As System.Reflection.PropertyInfo
        Private Shared _propertyInfoSNMPIP As System.Reflection.PropertyInfo
        Private Shared _propertyInfoSNMPAuth As System.Reflection.PropertyInfo
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            ' The type name uses "SnmpHost" casing, which must match the foreign assembly exactly.
            HostType = a.GetType("LTNet.SnmpHost")
            _propertyInfoDeviceName = HostType.GetProperty("DeviceName")
            _propertyInfoDeviceDescription = HostType.GetProperty("DeviceDescription")
            _propertyInfoSNMPIP = HostType.GetProperty("SNMPIP")
            _propertyInfoSNMPAuth = HostType.GetProperty("SNMPAuth")

        End Sub

    End Class

    ''' <summary>
    ''' Snapshot of a foreign switch; it logs each step of reading its SNMP credentials.
    ''' </summary>
    Public Class LTNetSwitch
        Public Property DeviceName As Object
        Public Property DeviceDescription As Object
        Public Property SnmpAuth As LTNetSNMPAuth

        Private _originalObject As Object

        Public Sub New(o As Object)
            _originalObject = o

            DeviceName = _propertyInfoDeviceName.GetValue(o, Nothing)
            DeviceDescription = _propertyInfoDeviceDescription.GetValue(o, Nothing)

            LTNetActivationThread.WriteLTNetAccessLog(String.Format("Getting SNMP Auth for switch {0}", Me.DeviceName))
            Dim snmpAuthObject As Object = _propertyInfoSNMPAuth.GetValue(o, Nothing)
            ' Returns early and leaves SnmpAuth as Nothing, which GetSnmpAuth on the owning device
            ' then passes through.
            If snmpAuthObject Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog(String.Format("No SNMP Auth for switch {0}", Me.DeviceName))
                Return
            End If

            LTNetActivationThread.WriteLTNetAccessLog(String.Format("Parsing SNMP Auth for switch {0}", Me.DeviceName))

            Me.SnmpAuth = New LTNetSNMPAuth(snmpAuthObject)
        End Sub

        Public Shared Property HostType As System.Type

        Private Shared _propertyInfoDeviceName As System.Reflection.PropertyInfo
        Private Shared _propertyInfoDeviceDescription As System.Reflection.PropertyInfo
        Private Shared _propertyInfoSNMPAuth As System.Reflection.PropertyInfo
        ''' <summary>
        ''' Only a missing SNMPAuth property is logged; a missing name or description property fails
        ''' later, in the constructor.
        ''' </summary>
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            HostType = a.GetType("LTNet.Switch")
            _propertyInfoDeviceName = HostType.GetProperty("DeviceName")
            _propertyInfoDeviceDescription = HostType.GetProperty("DeviceDescription")
            _propertyInfoSNMPAuth = HostType.GetProperty("SNMPAuth")

            If _propertyInfoSNMPAuth Is Nothing Then
                LTNetActivationThread.WriteLTNetAccessLog("Unable to get LTNet.Switch.SNMPAuth property")
            End If

        End Sub
    End Class

    ''' <summary>
    ''' Snapshot of one foreign switch map entry: a MAC address and the port list read from that
    ''' entry.
    ''' </summary>
    Public Class LTNetSwitchMap
        Public Shared Property SwitchPortType As System.Type

        Private Shared _propertyInfoMacAddress As System.Reflection.PropertyInfo
        Private Shared _propertyInfoPortInformation As System.Reflection.PropertyInfo
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            SwitchPortType = a.GetType("LTNet.SwitchMap")
            _propertyInfoMacAddress = SwitchPortType.GetProperty("MacAddress")
            _propertyInfoPortInformation = SwitchPortType.GetProperty("PortInformation")
        End Sub


        Public Property MacAddress As String
        ''' <summary>
        ''' Starts out as an empty list, and the constructor appends a wrapper for each foreign
        ''' port.
        ''' </summary>
        Public Property PortInformation As New List(Of LTNetSwitchPort)

        Public Sub New(o As Object)
            ' Stored exactly as the foreign object gives it, without the colon-to-hyphen rewrite
            ' that LTNetMac applies.
            MacAddress = _propertyInfoMacAddress.GetValue(o, Nothing)

            ' CType requires an enumerable; a Nothing port collection makes the For Each loop
            ' throw.
            Dim coll = CType(_propertyInfoPortInformation.GetValue(o, Nothing), System.Collections.IEnumerable)
            For Each port As Object In coll
                PortInformation.Add(New LTNetSwitchPort(port))
            Next

        End Sub

    End Class

    ''' <summary>
    ''' Snapshot of one switch port: its number, the attached device's MAC and a numeric status.
    ''' </summary>
    Public Class LTNetSwitchPort
        Private _originalObject As Object

        Public Property PortNumber As Integer
        Public Property DeviceMac As String
        Public Property Status As Integer


        Public Shared Property SwitchPortType As System.Type

        Private Shared _propertyInfoPortNumber As System.Reflection.PropertyInfo
        Private Shared _propertyInfoDeviceMac As System.Reflection.PropertyInfo
        Private Shared _propertyInfoStatus As System.Reflection.PropertyInfo
        Public Shared Sub Initialize(a As System.Reflection.Assembly)
            SwitchPortType = a.GetType("LTNet.SwitchPort")
            _propertyInfoPortNumber = SwitchPortType.GetProperty("PortNumber")
            _propertyInfoDeviceMac = SwitchPortType.GetProperty("DeviceMac")
            _propertyInfoStatus = SwitchPortType.GetProperty("Status")
        End Sub


        ''' <summary>
        ''' Port number and status are converted implicitly to Integer, which throws
        ''' InvalidCastException for foreign values that cannot convert.
        ''' </summary>
        Public Sub New(o As Object)
            _originalObject = o

            PortNumber = _propertyInfoPortNumber.GetValue(o, Nothing)
            DeviceMac = _propertyInfoDeviceMac.GetValue(o, Nothing)
            Status = _propertyInfoStatus.GetValue(o, Nothing)
        End Sub

    End Class


End Class
End Namespace
