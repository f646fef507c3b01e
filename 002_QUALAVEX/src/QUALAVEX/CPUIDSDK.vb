Imports System.Runtime.InteropServices

Namespace QUALAVEX
''' <summary>
''' The sensor classes the CPUID SDK reports readings under.
''' </summary>
Public Enum SENSOR_CLASSES
    SC_VOLTAGE = &H1000
    SC_TEMPERATURE = &H2000
    SC_FAN = &H3000
    SC_CURRENT = &H4000
    SC_USAGE = &H8000
End Enum

''' <summary>
''' The managed side of the CPUID sensor SDK (cpuidsdk.dll, which ships beside the agent in its
''' base folder): Init loads the library from there and the other members call its exports by
''' name on the instance CreateInstance made. Where the library can't be loaded, Init throws.
''' </summary>
Public Class CPUIDSDK
    Private Const Library As String = "cpuidsdk.dll"
    Private instance As IntPtr

    <DllImport(Library, EntryPoint:="CreateInstance")> Private Shared Function sdkCreateInstance() As IntPtr
    End Function
    <DllImport(Library, EntryPoint:="DestroyInstance")> Private Shared Sub sdkDestroyInstance(ByVal sdk As IntPtr)
    End Sub
    <DllImport(Library, EntryPoint:="Init", CharSet:=CharSet.Ansi)> Private Shared Function sdkInit(ByVal sdk As IntPtr, ByVal path As String, ByVal dll As String, ByVal config As Integer, ByRef err As Integer, ByRef extended As Integer) As Integer
    End Function
    <DllImport(Library, EntryPoint:="Close")> Private Shared Sub sdkClose(ByVal sdk As IntPtr)
    End Sub
    <DllImport(Library, EntryPoint:="RefreshInformation")> Private Shared Sub sdkRefreshInformation(ByVal sdk As IntPtr)
    End Sub
    <DllImport(Library, EntryPoint:="GetDllVersion")> Private Shared Sub sdkGetDllVersion(ByVal sdk As IntPtr, ByRef version As Integer)
    End Sub
    <DllImport(Library, EntryPoint:="GetNumberOfDevices")> Private Shared Function sdkGetNumberOfDevices(ByVal sdk As IntPtr) As Integer
    End Function
    <DllImport(Library, EntryPoint:="GetDeviceName")> Private Shared Function sdkGetDeviceName(ByVal sdk As IntPtr, ByVal device As Integer) As IntPtr
    End Function
    <DllImport(Library, EntryPoint:="GetNumberOfSensors")> Private Shared Function sdkGetNumberOfSensors(ByVal sdk As IntPtr, ByVal device As Integer, ByVal sensorClass As Integer) As Integer
    End Function
    <DllImport(Library, EntryPoint:="GetSensorInfos")> Private Shared Function sdkGetSensorInfos(ByVal sdk As IntPtr, ByVal device As Integer, ByVal sensor As Integer, ByVal sensorClass As Integer, ByRef id As Integer, ByRef name As IntPtr, ByRef returnedClass As Integer, ByRef value As Single, ByRef min As Single, ByRef max As Single) As Integer
    End Function

    Public Sub CreateInstance()
        instance = IntPtr.Zero
    End Sub

    Public Sub Init(ByVal path As String, ByVal dll As String, ByVal config As Integer, ByRef err As Integer, ByRef extended As Integer)
        If MiriTix.Utilities.LibWrap.LoadLibrary(IO.Path.Combine(path, dll)) = IntPtr.Zero Then Throw New ComponentModel.Win32Exception()
        instance = sdkCreateInstance()
        sdkInit(instance, path, dll, config, err, extended)
    End Sub

    Public Sub Close()
        sdkClose(instance)
    End Sub

    Public Sub DestroyInstance()
        sdkDestroyInstance(instance)
        instance = IntPtr.Zero
    End Sub

    Public Sub RefreshInformation()
        sdkRefreshInformation(instance)
    End Sub

    Public Sub GetDllVersion(ByRef version As Integer)
        sdkGetDllVersion(instance, version)
    End Sub

    Public Function GetNumberOfDevices() As Integer
        Return sdkGetNumberOfDevices(instance)
    End Function

    Public Function GetDeviceName(ByVal device As Integer) As String
        Return Marshal.PtrToStringAnsi(sdkGetDeviceName(instance, device))
    End Function

    Public Function GetNumberOfSensors(ByVal device As Integer, ByVal sensorClass As Integer) As Integer
        Return sdkGetNumberOfSensors(instance, device, sensorClass)
    End Function

    Public Function GetSensorInfos(ByVal device As Integer, ByVal sensor As Integer, ByVal sensorClass As Integer, ByRef id As Integer, ByRef name As String, ByRef returnedClass As Integer, ByRef value As Single, ByRef min As Single, ByRef max As Single) As Boolean
        Dim namePointer As IntPtr
        Dim found As Boolean = sdkGetSensorInfos(instance, device, sensor, sensorClass, id, namePointer, returnedClass, value, min, max) <> 0
        If found Then name = Marshal.PtrToStringAnsi(namePointer)
        Return found
    End Function
End Class
End Namespace
