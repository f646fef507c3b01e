' Declares native Windows entry points as members of one class, together with the callback
' delegates that some of them take. The areas covered are printing, tokens and privileges,
' services, the registry, sound, network enumeration, GDI drawing, windows and hooks, the console,
' processes, memory copies, IP helper, Winsock and WinSNMP. No logic runs here: callers must
' invoke these declarations in the order each native API requires. That usually means open, use,
' then close for handles, and a sizing call followed by a filling call for buffers. Several entry
' points are declared more than once with different parameter types or VB names, and VB overload
' resolution picks the variant from the argument types. String marshaling follows each
' declaration: plain Declare uses ANSI, Declare Unicode uses UTF-16, and Declare Auto follows the
' platform.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices

Namespace Utilities
''' <summary>
''' Declare statements inside a class are implicitly Shared, so callers use LibWrap.Name without an
''' instance. VB also sets SetLastError on every Declare, so Marshal.GetLastWin32Error reports the
''' failure of the most recent such call.
''' </summary>
Public Class LibWrap
    ''' <summary>
    ''' Hands the number to assisted telephony as an ANSI string. A return of 0 means the request
    ''' was accepted.
    ''' </summary>
    Public Declare Function tapiRequestMakeCall Lib "tapi32.dll" (ByVal stNumber As String, ByVal stDummy1 As String, ByVal stDummy2 As String, ByVal stDummy3 As String) As Integer

    ''' <summary>
    ''' Fills phPrinter with a handle that SetPrinter and GetPrinter need and that ClosePrinter must
    ''' release. The access requested in pDefault must cover any later SetPrinter command.
    ''' </summary>
    Public Declare Function OpenPrinter Lib "winspool.drv" Alias "OpenPrinterA" (ByVal pPrinterName As String, ByRef phPrinter As Integer, ByRef pDefault As PRINTER_DEFAULTS) As Integer
    Public Declare Function ClosePrinter Lib "winspool.drv" (ByVal hPrinter As Integer) As Integer
    ''' <summary>
    ''' With Level 0 the Command value alone pauses, resumes or purges the printer, so pPrinter is
    ''' passed as 0 for those commands.
    ''' </summary>
    Public Declare Function SetPrinter Lib "winspool.drv" Alias "SetPrinterA" (ByVal hPrinter As Integer, ByVal Level As Integer, ByRef pPrinter As Integer, ByVal Command As Printer_Control_Commands) As Integer
    ''' <summary>
    ''' Follows the two-call pattern: a call with cdBuf 0 fails and reports the required byte count
    ''' in ByRefpcbNeeded, and a second call with a buffer of that size fills pcReturned entries.
    ''' </summary>
    Public Declare Function EnumPrinters Lib "winspool.drv" Alias "EnumPrintersA" (ByVal flags As Integer, ByVal name As String, ByVal Level As Integer, ByRef pPrinterEnum As Integer, ByVal cdBuf As Integer, ByRef ByRefpcbNeeded As Integer, ByRef pcReturned As Integer) As Integer
    Public Declare Function SetDefaultPrinter Lib "winspool.drv" Alias "SetDefaultPrinterA" (ByVal pszPrinter As String) As Integer
    ''' <summary>
    ''' dwLen is the StringBuilder capacity in characters on input. If the buffer is too small the
    ''' call returns False and sets dwLen to the size needed, so a 20-character printer name needs
    ''' dwLen 21 for the terminator.
    ''' </summary>
    Public Declare Function GetDefaultPrinter Lib "winspool.drv" Alias "GetDefaultPrinterA" (pszBuffer As System.Text.StringBuilder, ByRef dwLen As Integer) As Boolean
    ''' <summary>
    ''' Binds the wide entry point with a raw IntPtr buffer, so strings inside the returned
    ''' structure are UTF-16. Call once with cbBuf 0 to read pcbNeeded, allocate that many bytes,
    ''' call again, read the structure with Marshal.PtrToStructure, then free the buffer.
    ''' </summary>
    Public Declare Function GetPrinter Lib "winspool.drv" Alias "GetPrinterW" (hPrinter As Integer, Level As Integer, pPrinter As IntPtr, cbBuf As Integer, ByRef pcbNeeded As Integer) As Integer
    ''' <summary>
    ''' The three overloads differ only in the TokenInformation type. TokenInformationLength must
    ''' equal the byte size of whatever is passed. The Integer overload takes a raw address, and
    ''' passing 0 with length 0 makes the call fail while reporting the needed size in ReturnLength.
    ''' </summary>
    Public Declare Function GetTokenInformation Lib "advapi32.dll" (TokenHandle As IntPtr, TokenInformationClass As TOKEN_INFORMATION_CLASS, ByRef TokenInformation As TOKEN_USER, TokenInformationLength As Integer, ByRef ReturnLength As Integer) As Integer
    Public Declare Function GetTokenInformation Lib "advapi32.dll" (TokenHandle As IntPtr, TokenInformationClass As TOKEN_INFORMATION_CLASS, ByRef TokenInformation As TOKEN_USER2, TokenInformationLength As Integer, ByRef ReturnLength As Integer) As Integer
    Public Declare Function GetTokenInformation Lib "advapi32.dll" ( _
        ByVal TokenHandle As IntPtr, _
        ByVal TokenInformationClass As TOKEN_INFORMATION_CLASS, _
        ByVal TokenInformation As Integer, _
        ByVal TokenInformationLength As Integer, _
        ByRef ReturnLength As Integer _
    ) As Integer
    ''' <summary>
    ''' pSid usually comes from a TOKEN_USER read via GetTokenInformation. cbName and cbDomainName
    ''' carry the StringBuilder capacities in characters and come back as the lengths used or
    ''' needed. peUse receives the SID type. Nothing for lpSystemName looks the SID up locally.
    ''' </summary>
    Public Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" ( _
        ByVal lpSystemName As String, _
        ByVal pSid As IntPtr, _
        ByVal Account As System.Text.StringBuilder, _
        ByRef cbName As Integer, _
        ByVal DomainName As System.Text.StringBuilder, _
        ByRef cbDomainName As Integer, _
        ByRef peUse As Int32 _
    ) As Integer
    ''' <summary>
    ''' nSize holds the buffer capacity in characters and returns the count written including the
    ''' terminator.
    ''' </summary>
    Public Declare Function GetUserName Lib "advapi32.dll" Alias "GetUserNameA" ( _
        ByVal lpBuffer As String, _
        ByRef nSize As Integer _
    ) As Integer
    ''' <summary>
    ''' The two overloads accept the process handle as Integer or IntPtr. DesiredAccess must include
    ''' every right the later calls need, such as query plus adjust-privileges before
    ''' AdjustTokenPrivileges.
    ''' </summary>
    Public Declare Function OpenProcessToken Lib "advapi32.dll" ( _
        ByVal ProcessHandle As Integer, _
        ByVal DesiredAccess As Integer, _
        ByRef TokenHandle As IntPtr _
    ) As Integer
    Public Declare Function OpenProcessToken Lib "advapi32.dll" ( _
        ByVal ProcessHandle As IntPtr, _
        ByVal DesiredAccess As Integer, _
        ByRef TokenHandle As IntPtr _
    ) As Integer
    ''' <summary>
    ''' Translates a privilege name such as SeShutdownPrivilege into the LUID that goes into
    ''' TOKEN_PRIVILEGES. The order is OpenProcessToken, this call, AdjustTokenPrivileges, then
    ''' CloseHandle on the token.
    ''' </summary>
    Public Declare Function LookupPrivilegeValue Lib "advapi32.dll" Alias "LookupPrivilegeValueA" (ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As LUID) As Integer
    ''' <summary>
    ''' A nonzero return does not prove that every privilege was enabled. The API reports
    ''' not-all-assigned through the last error, so callers check Marshal.GetLastWin32Error after
    ''' success. BufferLength gives the byte size of PreviousState.
    ''' </summary>
    Public Declare Function AdjustTokenPrivileges Lib "advapi32.dll" ( _
        ByVal TokenHandle As IntPtr, _
        ByVal DisableAllPrivileges As Integer, _
        ByRef NewState As TOKEN_PRIVILEGES, _
        ByVal BufferLength As Integer, _
        ByRef PreviousState As TOKEN_PRIVILEGES, _
        ByRef ReturnLength As Integer _
    ) As Integer
    ''' <summary>
    ''' The value travels by reference as a 4-byte Integer, so TokenInformationLength is 4 for
    ''' classes that carry a single DWORD.
    ''' </summary>
    Public Declare Function SetTokenInformation Lib "advapi32.dll" (ByVal TokenHandle As IntPtr, ByVal TokenInformationClass As Integer, ByRef TokenInformation As Integer, ByVal TokenInformationLength As Integer) As Integer
    ''' <summary>
    ''' Auto charset finds this exact W name, so strings are UTF-16. lpStartupInfo must have its
    ''' size field set before the call. On success PROCESS_INFORMATION holds process and thread
    ''' handles that the caller owns and must close with CloseHandle.
    ''' </summary>
    Public Declare Auto Function CreateProcessAsUserW Lib "advapi32.dll" ( _
        ByVal TokenHandle As IntPtr, _
        ByVal lpApplicationName As String, _
        ByVal lpCommandLine As String, _
        ByVal lpProcessAttributes As Integer, _
        ByVal lpThreadAttributes As Integer, _
        ByVal bInheritHandles As Boolean, _
        ByVal dwCreationFlags As Integer, _
        ByVal lpEnvironment As String, _
        ByVal lpCurrentDirectory As String, _
        ByRef lpStartupInfo As STARTUPINFOW, _
        ByRef lpProcessInformation As PROCESS_INFORMATION _
    ) As Integer

    ''' <summary>
    ''' The caller allocates pAclInformation with AclInformationLength bytes that match the
    ''' structure for the chosen information class.
    ''' </summary>
    Public Declare Auto Function GetAclInformation Lib "advapi32.dll" ( _
        ByVal pAcl As IntPtr, _
        ByVal pAclInformation As IntPtr, _
        ByVal AclInformationLength As Integer, _
        ByVal dwAclInformationClass As Integer _
        ) As Integer

    ''' <summary>
    ''' Takes the handle returned by OpenSCManager despite the parameter name. A nonzero lock must
    ''' be passed back to UnlockServiceDatabase, and zero means the lock was not obtained.
    ''' </summary>
    Public Declare Auto Function LockServiceDatabase Lib "advapi32.dll" ( _
        ByVal hService As IntPtr _
        ) As IntPtr

    Public Declare Auto Function UnlockServiceDatabase Lib "advapi32.dll" ( _
        ByVal hService As IntPtr _
        ) As Integer

    ''' <summary>
    ''' Needs the service control manager handle from OpenSCManager and returns zero on failure.
    ''' lpAccess must include the change-config right before ChangeServiceConfig or
    ''' ChangeServiceConfig2 will succeed. Close the service handle before the manager handle.
    ''' </summary>
    Public Declare Auto Function OpenService Lib "advapi32.dll" ( _
        ByVal hService As IntPtr, _
        ByVal lpServiceName As String, _
        ByVal lpAccess As Integer _
        ) As IntPtr

    ''' <summary>
    ''' Declared as a Sub, so the success flag of the native call is discarded.
    ''' </summary>
    Public Declare Auto Sub CloseServiceHandle Lib "advapi32.dll" ( _
        ByVal SCHANDLE As IntPtr)

    ''' <summary>
    ''' Nothing for both strings opens the active database on the local machine. The result feeds
    ''' OpenService and LockServiceDatabase and is released with CloseServiceHandle.
    ''' </summary>
    Public Declare Auto Function OpenSCManager Lib "advapi32.dll" ( _
        ByVal strMachineName As String, _
        ByVal strServiceControllerDB As String, _
        ByVal intServiceController As Integer _
        ) As IntPtr

    ''' <summary>
    ''' To leave a numeric setting unchanged, pass the API's no-change value. To leave a string
    ''' unchanged, pass Nothing. Use IntPtr.Zero for lpdwTagId when no load-order tag is wanted.
    ''' </summary>
    Public Declare Auto Function ChangeServiceConfig Lib "advapi32.dll" ( _
            ByVal hService As IntPtr, _
            ByVal nServiceType As Integer, _
            ByVal nStartType As Integer, _
            ByVal nErrorControl As Integer, _
            ByVal lpBinaryPathName As String, _
            ByVal lpLoadOrderGroup As String, _
            ByVal lpdwTagId As IntPtr, _
            ByVal lpDependencies As String, _
            ByVal lpServiceStartName As String, _
            ByVal lpPassword As String, _
            ByVal lpDisplayName As String) As Integer

    ''' <summary>
    ''' This overload and the next are chosen by the structure type. dwInfoLevel must name the level
    ''' matching that structure, or the native side reads it as the wrong layout.
    ''' </summary>
    Public Declare Auto Function ChangeServiceConfig2 Lib "advapi32.dll" Alias "ChangeServiceConfig2A" ( _
        ByVal hService As IntPtr, _
        ByVal dwInfoLevel As InfoLevel, _
        <MarshalAs(UnmanagedType.Struct)> ByRef lpInfo As SERVICE_DESCRIPTION _
        ) As Integer

    Public Declare Auto Function ChangeServiceConfig2 Lib "advapi32.dll" Alias "ChangeServiceConfig2A" ( _
        ByVal hService As IntPtr, _
        ByVal dwInfoLevel As InfoLevel, _
        <MarshalAs(UnmanagedType.Struct)> ByRef lpInfo As SERVICE_FAILURE_ACTIONS _
        ) As Integer

    ''' <summary>
    ''' Both reflection calls take a key handle opened with RegOpenKeyEx, not a path.
    ''' </summary>
    Public Declare Auto Function RegDisableReflectionKey Lib "advapi32.dll" ( _
        ByVal hBase As Integer _
        ) As Integer

    Public Declare Auto Function RegEnableReflectionKey Lib "advapi32.dll" ( _
        ByVal hBase As Integer _
        ) As Integer
    ''' <summary>
    ''' Returns a Win32 error code, where 0 means success, rather than a Boolean. phkResult must
    ''' later go to RegCloseKey.
    ''' </summary>
    Public Declare Auto Function RegOpenKeyEx Lib "advapi32.dll" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Public Declare Auto Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    ''' <summary>
    ''' Enumerate by calling with dwIndex 0, 1, 2 and so on until the return code reports no more
    ''' items. lpcbName must be reset to the buffer capacity before each call because the call
    ''' overwrites it with the length of the name found.
    ''' </summary>
    Public Declare Auto Function RegEnumKeyEx Lib "advapi32" (ByVal hKey As Integer, ByVal dwIndex As Integer, ByVal lpName As String, ByRef lpcbName As Integer, ByVal lpReserved As Integer, ByVal lpClass As String, ByRef lpcbClass As Integer, ByRef lpftLastWriteTime As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    ''' <summary>
    ''' Passing 0 for lpType skips returning the value type. lpcbData is the lpData capacity in
    ''' bytes on input and the bytes written on output. A DWORD value therefore needs a 4-byte array
    ''' and lpcbData 4.
    ''' </summary>
    Public Declare Auto Function RegQueryValueEx Lib "advapi32" (ByVal hKey As Integer, ByVal lpName As String, ByVal lpReserved As Integer, ByVal lpType As Integer, ByVal lpData() As Byte, ByRef lpcbData As Integer) As Integer
    ''' <summary>
    ''' dwFlags decide whether the string is a file name or an alias and whether playback blocks.
    ''' </summary>
    Public Declare Auto Function PlaySound Lib "winmm.dll" Alias "PlaySound" (ByVal ByVallpszSoundName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' Returns 0 on success or an MCI error code. Replies land in lpstrReturnString, whose capacity
    ''' in characters is uReturnLength.
    ''' </summary>
    Public Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer

    ''' <summary>
    ''' The volume packs the left channel in the low word and the right in the high word, each from
    ''' 0 to &amp;HFFFF. Both channels at half are &amp;H7FFF7FFF, and both at full are
    ''' &amp;HFFFFFFFF, which reads as -1 in an Integer.
    ''' </summary>
    Public Declare Function waveOutGetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByRef lpdwVolume As Integer) As Integer
    Public Declare Function waveOutSetVolume Lib "winmm.dll" (ByVal uDeviceID As Integer, ByVal dwVolume As Integer) As Integer
    ''' <summary>
    ''' Unicode variant: lpError receives the provider's own code, and both buffers are sized in
    ''' characters.
    ''' </summary>
    Public Declare Unicode Function WNetGetLastError Lib "mpr.dll" Alias "WNetGetLastErrorW" (ByRef lpError As Integer, ByVal lpErrorBuf As String, ByVal nErrorBufSize As Integer, ByVal lpNameBuf As String, ByVal nNameBufSize As Integer) As Integer
    ''' <summary>
    ''' Opens an enumeration handle for WNetEnumResource. Pass a NETRESOURCE describing a container
    ''' to list beneath it. WNetCloseEnum must release the handle.
    ''' </summary>
    Public Declare Function WNetOpenEnum Lib "mpr.dll" Alias "WNetOpenEnumW" (ByVal dwScope As Integer, ByVal dwType As Integer, ByVal dwUsage As Integer, ByRef lpNetResource As NETRESOURCE, ByRef lphEnum As Integer) As Integer
    ''' <summary>
    ''' lpBuffer is a raw address given as an Integer and lpBufferSize its byte size. lpcCount is
    ''' the number of entries requested on input and the number returned on output. Repeat the call
    ''' until it reports no more items.
    ''' </summary>
    Public Declare Function WNetEnumResource Lib "mpr.dll" Alias "WNetEnumResourceW" (ByVal hEnum As Integer, ByRef lpcCount As Integer, ByVal lpBuffer As Integer, ByRef lpBufferSize As Integer) As Integer
    Public Declare Function WNetCloseEnum Lib "mpr.dll" (ByVal hEnum As Integer) As Integer
    ''' <summary>
    ''' A screen capture runs GetDesktopWindow, GetWindowDC, CreateCompatibleDC,
    ''' CreateCompatibleBitmap, SelectObject, then BitBlt from the window DC into the memory DC. The
    ''' old object is then reselected, and the bitmap, memory DC and window DC are released with
    ''' DeleteObject, DeleteDC and ReleaseDC.
    ''' </summary>
    Public Declare Function BitBlt Lib "gdi32.dll" (ByVal hObject As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
    Public Declare Function CreateCompatibleBitmap Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Public Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hDC As IntPtr) As IntPtr
    Public Declare Function DeleteDC Lib "gdi32.dll" (ByVal hDC As IntPtr) As Boolean
    Public Declare Function DeleteObject Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean
    ''' <summary>
    ''' Returns the object previously selected. Reselecting it before DeleteObject matters because a
    ''' bitmap or font still selected into a DC is not deleted.
    ''' </summary>
    Public Declare Function SelectObject Lib "gdi32.dll" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr

    ''' <summary>
    ''' crColor is a COLORREF laid out as &amp;H00BBGGRR, so &amp;H0000FF is pure red. The brush
    ''' returned feeds FillRect and must be deleted when done.
    ''' </summary>
    Public Declare Function CreateSolidBrush Lib "gdi32" (ByVal crColor As Integer) As Integer
    Public Declare Function SetTextColor Lib "gdi32" (ByVal hdc As IntPtr, ByVal crColor As Integer) As Integer

    ''' <summary>
    ''' A negative H asks for that character height in pixels. For 12 points at 96 dots per inch,
    ''' MulDiv(12, 96, 72) gives 16, so H is -16. The Integer font handle pairs with the Integer
    ''' overload of SelectObject.
    ''' </summary>
    Public Declare Function CreateFont Lib "gdi32" Alias "CreateFontA" (ByVal H As Integer, ByVal W As Integer, ByVal E As Integer, ByVal O As Integer, ByVal p4 As Integer, ByVal I As Integer, ByVal u As Integer, ByVal S As Integer, ByVal C As Integer, ByVal OP As Integer, ByVal CP As Integer, ByVal Q As Integer, ByVal PAF As Integer, ByVal f As String) As Integer
    Public Declare Function SelectObject Lib "gdi32" (ByVal hdc As IntPtr, ByVal hObject As Integer) As Integer

    ''' <summary>
    ''' nIndex selects the capability, for example the logical pixels per inch used in the
    ''' CreateFont height calculation.
    ''' </summary>
    Public Declare Function GetDeviceCaps Lib "gdi32" (ByVal hdc As IntPtr, ByVal nIndex As Integer) As Integer
    Public Declare Function DeleteEnhMetafile Lib "gdi32" Alias "DeleteEnhMetaFile" (ByVal hEMF As IntPtr) As Boolean
    ''' <summary>
    ''' Returns a COLORREF in the same &amp;H00BBGGRR layout, so red is the low byte: a result of
    ''' &amp;H00FF00 is pure green.
    ''' </summary>
    Public Declare Function GetPixel Lib "gdi32" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer) As Integer
    ''' <summary>
    ''' Second BitBlt overload with an Integer source DC. VB picks it when the source argument is an
    ''' Integer rather than an IntPtr.
    ''' </summary>
    Public Declare Function BitBlt Lib "gdi32" (ByVal hDestDC As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As Integer, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Integer

    ''' <summary>
    ''' Auto charset resolves MessageBox to the wide entry point on current Windows. Typ combines
    ''' button and icon flags, and the return value identifies the button pressed.
    ''' </summary>
    Public Declare Auto Function MBox Lib "User32.dll" Alias "MessageBox" (ByVal hWnd As Integer, ByVal txt As String, ByVal caption As String, ByVal Typ As Integer) As Integer
    ''' <summary>
    ''' Shutdown and restart flags fail unless the shutdown privilege was first enabled through
    ''' LookupPrivilegeValue and AdjustTokenPrivileges.
    ''' </summary>
    Public Declare Function ExitWindowsEx Lib "user32.dll" (ByVal uFlags As Integer, ByVal dwReserved As Integer) As Integer
    Public Declare Function GetDesktopWindow Lib "user32.dll" () As IntPtr
    Public Declare Function GetWindowDC Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr
    ''' <summary>
    ''' The parameter named hWnd receives the caret position in client coordinates of the window
    ''' that owns the caret.
    ''' </summary>
    Public Declare Function GetCaretPos Lib "user32.dll" (ByRef hWnd As tagPoint) As IntPtr
    Public Declare Function ReleaseDC Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As IntPtr
    ''' <summary>
    ''' RECT comes back in screen coordinates, so Left 100 and Right 740 give a width of 640.
    ''' Another overload below takes an Integer window handle.
    ''' </summary>
    Public Declare Function GetWindowRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef rect As RECT) As IntPtr
    ''' <summary>
    ''' The sequence is OpenWindowStation, SetProcessWindowStation, then CloseWindowStation on
    ''' stations no longer assigned to the process.
    ''' </summary>
    Public Declare Function SetProcessWindowStation Lib "user32.dll" (ByVal hWinSta As IntPtr) As Boolean
    Public Declare Function OpenWindowStation Lib "user32.dll" Alias "OpenWindowStationA" (ByVal lpszWinSta As String, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As IntPtr
    Public Declare Function CloseWindowStation Lib "user32.dll" (ByVal hWinSta As IntPtr) As Integer
    ''' <summary>
    ''' LASTINPUTINFO must have its size field set first. dwTime is a tick count, so GetTickCount
    ''' 100000 minus dwTime 95000 means 5000 ms of idle time. The UInt32 subtraction wraps after
    ''' about 49.7 days, and VB's overflow check throws on the wrapped case.
    ''' </summary>
    Public Declare Function GetLastInputInfo Lib "user32.dll" (ByRef plii As LASTINPUTINFO) As Boolean
    ''' <summary>
    ''' A negative result means the high bit is set and the key is down now. The low bit reports a
    ''' press since the previous call.
    ''' </summary>
    Public Declare Function GetAsyncKeyState Lib "user32.dll" (ByVal vKey As Integer) As Short
    ''' <summary>
    ''' The low-order bit of the result gives toggle state, as for Caps Lock. The sign bit gives up
    ''' or down at the time of the last message read.
    ''' </summary>
    Public Declare Function GetKeyState Lib "user32.dll" (ByVal vKey As Integer) As Integer
    ''' <summary>
    ''' ScrollInfoStruct needs its size field and fMask set before GetScrollInfo or SetScrollInfo,
    ''' because only the masked fields are read or written.
    ''' </summary>
    Public Declare Function GetScrollInfo Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal n As Integer, ByRef lpScrollInfo As ScrollInfoStruct) As Integer
    Public Declare Function SetScrollInfo Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal n As Integer, ByRef lpScrollInfo As ScrollInfoStruct, ByVal bRefresh As Boolean) As Integer
    Public Declare Function GetScrollPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nBar As Integer) As Integer
    Public Declare Function SetScrollPos Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal nBar As Integer, ByVal nPos As Integer, ByVal bRedraw As Boolean) As Integer
    Public Declare Function SetCursorPos Lib "user32.dll" (ByVal X As Integer, ByVal Y As Integer) As Boolean

    ''' <summary>
    ''' Without the absolute flag, dx and dy are relative moves. With it, they are normalized from 0
    ''' to 65535 across the primary screen, so x 960 on a 1920-pixel-wide screen becomes about
    ''' 32767.
    ''' </summary>
    Public Declare Sub Mouse_Event Lib "user32.dll" Alias "mouse_event" (ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    Public Declare Function FlashWindow Lib "user32.dll" (ByVal hWnd As Integer, ByVal bInvert As Integer) As Integer
    ''' <summary>
    ''' FlashWInfo must carry its own byte size plus the window handle, flags and count before the
    ''' call.
    ''' </summary>
    Public Declare Function FlashWindowEx Lib "user32.dll" (ByRef pfwi As FlashWInfo) As Integer
    Public Declare Function GetWindowLong Lib "user32.dll" Alias "GetWindowLongA" (ByVal hwnd As Integer, ByVal nIndex As Integer) As Integer
    ''' <summary>
    ''' Nothing for either string matches any class or title. A return of 0 means no top-level
    ''' window matched.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As Integer
    Public Declare Function IsZoomed Lib "user32.dll" (ByVal hwnd As Integer) As Integer
    ' Es lohnt sich, die Suche nach Konstanten im Internet zu versuchen!
    Public Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Integer) As Integer
    ''' <summary>
    ''' Blocks at most uTimeout milliseconds. lpdwResult is an address passed as an Integer value,
    ''' so 0 discards the reply.
    ''' </summary>
    Public Declare Function SendMessageTimeout Lib "user32" Alias "SendMessageTimeoutA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As Integer, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByVal lpdwResult As Integer) As Integer
    ''' <summary>
    ''' Same entry point, but lParam is marshaled as a pointer to an ANSI string for messages whose
    ''' lParam is text.
    ''' </summary>
    Public Declare Function SendMessageTimeoutS Lib "user32" Alias "SendMessageTimeoutA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String, ByVal fuFlags As Integer, ByVal uTimeout As Integer, ByVal lpdwResult As Integer) As Integer
    ''' <summary>
    ''' Queues the message and returns at once, so nothing about its handling is reported back.
    ''' </summary>
    Public Declare Function PostMessage Lib "user32" Alias "PostMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' cch counts the terminator. A title "Calc" has length 4 from GetWindowTextLength, so the
    ''' buffer and cch need 5.
    ''' </summary>
    Public Declare Function GetWindowText Lib "user32" Alias "GetWindowTextA" (ByVal hwnd As Integer, ByVal lpString As String, ByVal cch As Integer) As Integer
    Public Declare Function GetWindowTextLength Lib "user32" Alias "GetWindowTextLengthA" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetClassName Lib "user32" Alias "GetClassNameA" (ByVal hwnd As Integer, ByVal lpClassName As String, ByVal nMaxCount As Integer) As Integer
    ''' <summary>
    ''' The callback returns nonzero to continue and zero to stop, and lParam is passed through
    ''' unchanged. The delegate instance must stay referenced until the call returns, or the garbage
    ''' collector may reclaim it.
    ''' </summary>
    Public Declare Function EnumWindows Lib "user32" (ByVal lpEnumFunc As EnumWindowFunction, ByVal lParam As Integer) As Integer
    Public Declare Function EnumChildWindows Lib "user32" (ByVal hwndParent As Integer, ByVal lpEnumFunc As EnumWindowFunction, ByVal lParam As Integer) As Integer
    Public Declare Function ShowWindow Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Public Declare Function ShowWindowAsync Lib "user32" (ByVal hwnd As Integer, ByVal nCmdShow As Integer) As Integer
    Public Declare Function BringWindowToTop Lib "user32" (ByVal hwnd As Integer) As Integer
    ''' <summary>
    ''' lpkids points to the first of cKids window handles to arrange, and lpRect bounds the area.
    ''' </summary>
    Public Declare Function CascadeWindows Lib "user32" (ByVal hwndParent As Integer, ByVal wHow As Integer, ByRef lpRect As RECT, ByVal cKids As Integer, ByRef lpkids As Integer) As Short
    Public Declare Function GetWindowRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    ''' <summary>
    ''' Forwards a message to the window procedure address saved when a window was subclassed.
    ''' </summary>
    Public Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As Integer, ByVal hwnd As Integer, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    ''' <summary>
    ''' nCount -1 means the string is null-terminated. wFormat flags can make the call return a
    ''' measured rectangle in lpRect instead of drawing.
    ''' </summary>
    Public Declare Function DrawText Lib "user32" Alias "DrawTextA" (ByVal hdc As IntPtr, ByVal lpStr As String, ByVal nCount As Integer, ByRef lpRect As RECT, ByVal wFormat As Integer) As Integer
    Public Declare Function FillRect Lib "user32" (ByVal hdc As IntPtr, ByRef lpRect As RECT, ByVal hBrush As Integer) As Integer
    Public Declare Function GetParent Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function SetParent Lib "user32" (ByVal hwndChild As IntPtr, ByVal hwndParent As IntPtr) As Integer
    Public Declare Function GetActiveWindow Lib "user32" () As Integer
    Public Declare Function GetTopWindow Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function GetClientRect Lib "user32" (ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    Public Declare Function GetSystemMetrics Lib "user32" (ByVal nIndex As Integer) As Integer
    Public Declare Function ReleaseDC Lib "user32" (ByVal hwnd As Integer, ByVal hdc As Integer) As Integer
    Public Declare Function WindowFromPoint Lib "user32" (ByVal xPoint As Integer, ByVal yPoint As Integer) As Integer
    Public Declare Function GetWindowDC Lib "user32" (ByVal hwnd As Integer) As Integer
    Public Declare Function UnhookWindowsHookEx Lib "user32" (ByVal hHook As Integer) As Integer
    ''' <summary>
    ''' The delegate must stay referenced until UnhookWindowsHookEx, because native code keeps
    ''' calling it. The returned handle is what CallNextHookEx and UnhookWindowsHookEx expect.
    ''' </summary>
    Public Declare Function SetWindowsHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As HookDelegate, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer
    ''' <summary>
    ''' Same native function bound to a delegate whose lParam is marshaled as MOUSEHOOKSTRUCT.
    ''' </summary>
    Public Declare Function SetWindowsMouseHookEx Lib "user32" Alias "SetWindowsHookExA" (ByVal idHook As Integer, ByVal lpfn As MouseHookDelegate, ByVal hmod As Integer, ByVal dwThreadId As Integer) As Integer
    ''' <summary>
    ''' Hook procedures pass events on through this call. When Code is negative they must call it
    ''' without processing.
    ''' </summary>
    Public Declare Function CallNextHookEx Lib "user32" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Declare Function CallNextMouseHookEx Lib "user32" Alias "CallNextHookEx" (ByVal hHook As Integer, ByVal nCode As Integer, ByVal wParam As Integer, ByVal lParam As MOUSEHOOKSTRUCT) As Integer
    ''' <summary>
    ''' The sequence is OpenDesktop, SwitchDesktop to make it visible, then CloseDesktop on the
    ''' returned handle.
    ''' </summary>
    Public Declare Function OpenDesktop Lib "user32" Alias "OpenDesktopA" (ByVal lpszDesktop As String, ByVal dwFlags As Integer, ByVal fInherit As Boolean, ByVal dwDesiredAccess As Integer) As Integer
    Public Declare Function CloseDesktop Lib "user32" (ByVal hDesktop As Integer) As Integer
    Public Declare Function SwitchDesktop Lib "user32" (ByVal hDesktop As Integer) As Integer
    ''' <summary>
    ''' lpcchSize is the StringBuilder capacity in characters. On a too-small buffer the call
    ''' returns False and writes the size needed, which SetLastError lets callers confirm.
    ''' </summary>
    <DllImport("userenv.dll", EntryPoint:="GetUserProfileDirectoryW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Shared Function GetUserProfileDirectory(ByVal hToken As IntPtr, ByVal lpProfileDir As System.Text.StringBuilder, ByRef lpcchSize As Integer) As Boolean
    End Function
    ''' <summary>
    ''' Unicode buffers, each sized in characters by the argument that follows it. Returns an
    ''' HRESULT, where 0 means success.
    ''' </summary>
    Public Declare Unicode Function GetCurrentThemeName Lib "uxtheme.dll" (ByVal pszThemeFileName As String, ByVal dwMaxNameChars As Integer, ByVal pszColorBuff As String, ByVal cchMaxColorChars As Integer, ByVal pszSizeBuff As String, ByVal cchMaxSizeChars As Integer) As Integer
    ''' <summary>
    ''' The return distinguishes unknown, standard and daylight time, which tells whether the
    ''' standard or daylight bias applies.
    ''' </summary>
    Public Declare Function GetTimeZoneInformation Lib "kernel32" (ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer
    ''' <summary>
    ''' MEMORYSTATUSEX must have its length field set to its own size before the call, or the call
    ''' fails.
    ''' </summary>
    Public Declare Function GlobalMemoryStatusEx Lib "kernel32" (ByRef lpBuffer As MEMORYSTATUSEX) As Boolean
    ''' <summary>
    ''' A 64-bit tick count that does not wrap, unlike the UInt32 GetTickCount, which wraps after
    ''' 2^32 ms, about 49.7 days.
    ''' </summary>
    Public Declare Function GetTickCount64 Lib "kernel32" () As ULong
    ''' <summary>
    ''' Call once with BufferSize 0 to get the required size, then with an array of that size. The
    ''' byte array is pinned during the call, so the native writes land in it.
    ''' </summary>
    Public Declare Function GetSystemFirmwareTable Lib "Kernel32.dll" (ByVal dwFirmwareTableProviderSignature As Integer, ByVal dwFirmwareTableID As Integer, ByVal pFirmwareTableBuffer() As Byte, ByVal BufferSize As Integer) As Integer
    Public Declare Function EnumSystemFirmwareTables Lib "Kernel32.dll" (ByVal dwFirmwareTableProviderSignature As Integer, ByVal pFirmwareTableBuffer() As Byte, ByVal BufferSize As Integer) As Integer
    Public Declare Function GetProductInfo Lib "kernel32" (ByVal dwOSMajorVersion As Integer, ByVal dwOSMinorVersion As Integer, ByVal dwSpMajorVersion As Integer, ByVal dwSpMinorVersion As Integer, ByRef pdwReturnedProductType As Integer) As Integer
    ''' <summary>
    ''' AllocConsole gives a GUI process a console, GetStdHandle reads its handles, and FreeConsole
    ''' detaches it.
    ''' </summary>
    Public Declare Function GetStdHandle Lib "kernel32" (ByVal nStdHandle As Integer) As IntPtr
    Public Declare Function FreeConsole Lib "kernel32" () As Boolean
    Public Declare Function SetConsoleTitle Lib "kernel32" Alias "SetConsoleTitleA" (ByVal Title As String) As Integer
    Public Declare Function AllocConsole Lib "kernel32" () As Boolean
    Public Declare Function GetTickCount Lib "kernel32" () As UInt32
    ''' <summary>
    ''' The CreateProcess result reports success as nonzero. PROCESS_INFORMATION then holds process
    ''' and thread handles for the caller to close.
    ''' </summary>
    Public Declare Function CreateProcess Lib "kernel32" Alias "CreateProcessA" _
    (ByVal lpApplicationName As String, ByVal lpCommandLine As String, ByRef lpProcessAttributes As SECURITY_ATTRIBUTES, ByRef lpThreadAttributes As SECURITY_ATTRIBUTES, ByVal bInheritHandles As Integer, ByVal dwCreationFlags As Integer, ByVal lpEnvironment As IntPtr, ByVal lpCurrentDriectory As String, ByRef lpStartupInfo As STARTUPINFOW, ByRef lpProcessInformation As PROCESS_INFORMATION) As Integer
    ''' <summary>
    ''' Ends the process with the given exit code. The handle needs terminate access from
    ''' OpenProcess.
    ''' </summary>
    Public Declare Function TerminateProcess Lib "kernel32" (ByVal hHandle As Integer, ByVal exitcode As Integer) As Integer
    ''' <summary>
    ''' With the system-message flag, dwMessageId is a Win32 error code such as
    ''' Marshal.GetLastWin32Error returns. nSize must match the StringBuilder capacity.
    ''' </summary>
    Public Declare Function FormatMessage Lib "Kernel32.dll" Alias "FormatMessageA" (ByVal dwFlags As Integer, ByVal lpSource As IntPtr, ByVal dwMessageId As Integer, ByVal dwLanguageId As Integer, ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer, ByVal Arguments As Integer) As Integer
    Public Declare Auto Function FormatMessageW Lib "Kernel32.dll" ( _
        ByVal dwFlags As Integer, _
        ByVal lpSource As IntPtr, _
        ByVal dwMessageId As Integer, _
        ByVal dwLanguageId As Integer, _
        ByVal lpBuffer As System.Text.StringBuilder, _
        ByVal nSize As Integer, _
        ByVal Arguments() As String) As Integer

    ''' <summary>
    ''' The module handle feeds GetProcAddress, whose lpProcName stays ANSI because export names are
    ''' ANSI. FreeLibrary releases one load count per LoadLibrary or LoadLibraryEx. For
    ''' LoadLibraryEx, the native function's load flags are taken from the argument named nSize.
    ''' </summary>
    Public Declare Function LoadLibrary Lib "Kernel32.dll" Alias "LoadLibraryA" (ByVal lpLibFileName As String) As IntPtr
    Public Declare Auto Function LoadLibraryEx Lib "Kernel32.dll" Alias "LoadLibraryExW" ( _
        ByVal lpLibFileName As String, _
        ByVal hfile As IntPtr, _
        ByVal nSize As Integer) As IntPtr
    Public Declare Function FreeLibrary Lib "Kernel32.dll" (ByVal hLibModule As IntPtr) As Integer
    Public Declare Function GetProcAddress Lib "Kernel32.dll" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    ''' <summary>
    ''' These nine aliases all bind RtlMoveMemory with a destination or source typed for one
    ''' structure. size is in bytes and must not exceed the marshaled size of either side. The
    ''' Byte() and ByRef Byte forms read from a managed buffer, while the IntPtr forms read from
    ''' native memory reached through a pointer.
    ''' </summary>
    Public Declare Auto Sub CopyMemoryFixedInfo Lib "Kernel32.dll" Alias "RtlMoveMemory" (<Out()> ByVal dest As FixedInfo, ByVal source As Byte(), ByVal size As Integer)
    Public Declare Auto Sub CopyMemoryIPAddrString Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As IPAddrString, ByVal source As IntPtr, ByVal size As Integer)
    Public Declare Auto Sub CopyMemoryIPAdapterInfo Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As IPAdapterInfo, ByVal source As Byte(), ByVal size As Integer)
    Public Declare Auto Sub CopyMemoryIPAdapterInfoP Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As IPAdapterInfo, ByVal source As IntPtr, ByVal size As Integer)
    Public Declare Auto Sub CopyMemoryPtr Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As TOKEN_USER, ByRef source As IntPtr, ByVal size As Integer)
    ''' <summary>
    ''' Copies a managed SC_ACTION array to native memory at dest. size is the element count times
    ''' the marshaled size of SC_ACTION.
    ''' </summary>
    Public Declare Auto Sub CopyMemorySC Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByVal dest As IntPtr, source As SC_ACTION(), ByVal size As Integer)
    ''' <summary>
    ''' Passing an array element ByRef hands over its address, so CopyMemoryInt(v, buf(8), 4) reads
    ''' four bytes starting at offset 8. Bytes 01 00 00 00 yield 1 because the layout is
    ''' little-endian.
    ''' </summary>
    Public Declare Auto Sub CopyMemoryInt Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As Integer, ByRef source As Byte, ByVal size As Integer)
    Public Declare Auto Sub CopyMemoryString Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef anyDest As String, ByRef anySrc As IntPtr, ByVal lngLen As Integer)
    Public Declare Auto Sub CopyMemoryIPAdapterIndexMap Lib "Kernel32.dll" Alias "RtlMoveMemory" (ByRef dest As IPAdapterIndexMap, ByRef source As Byte, ByVal size As Integer)
    Public Declare Sub Sleep Lib "Kernel32.dll" (ByVal dwMilliseconds As Integer)
    ''' <summary>
    ''' Wow64Process receives nonzero when the process runs as 32-bit code on 64-bit Windows.
    ''' </summary>
    Public Declare Function IsWow64Process Lib "Kernel32" (ByVal hProcess As IntPtr, ByRef Wow64Process As Integer) As Integer
    ''' <summary>
    ''' Disabling file system redirection applies to the calling thread. The oldvalue it fills must
    ''' be passed to the revert call on the same thread.
    ''' </summary>
    Public Declare Function Wow64DisableWow64FsRedirection Lib "Kernel32.dll" (ByRef oldvalue As Integer) As Integer
    Public Declare Function Wow64RevertWow64FsRedirection Lib "Kernel32.dll" (ByVal oldvalue As Integer) As Integer
    Public Declare Function GetModuleHandle Lib "Kernel32.dll" Alias "GetModuleHandleA" (ByVal lpModuleName As String) As Integer
    ''' <summary>
    ''' OSVERSIONINFOEX must have its size field set to its own size before the call.
    ''' </summary>
    Public Declare Function GetVersionEx Lib "Kernel32.dll" Alias "GetVersionExA" (ByRef VersionInfo As OSVERSIONINFOEX) As Integer
    ''' <summary>
    ''' dwMilliseconds -1 waits without limit. The result says whether the object was signaled or
    ''' the wait timed out.
    ''' </summary>
    Public Declare Auto Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, ByVal dwMilliseconds As Integer) As Integer
    ''' <summary>
    ''' The process handle needs query and read-memory access from OpenProcess. hModule 0 names the
    ''' main executable, and nSize is the buffer capacity in characters.
    ''' </summary>
    Public Declare Function GetModuleFileNameEx Lib "psapi.dll" Alias "GetModuleFileNameExA" (ByVal hHandle As Integer, ByVal hModule As Integer, ByVal lpFileName As String, ByVal nSize As Integer) As Integer
    Public Declare Auto Function OpenProcess Lib "Kernel32.dll" (ByVal dwDesiredAccess As Integer, ByVal bInheritHandle As Boolean, ByVal dwProcessId As Integer) As Integer
    ''' <summary>
    ''' The three outputs are byte counts. Free-to-caller can be smaller than total free when quotas
    ''' apply.
    ''' </summary>
    Public Declare Function GetDiskFreeSpaceEx Lib "kernel32" Alias "GetDiskFreeSpaceExA" (ByVal lpDirectoryName As String, ByRef lpFreeBytesAvailableToCaller As Long, ByRef lpTotalNumberOfBytes As Long, ByRef lpTotalNumberOfFreeBytes As Long) As Integer
    Public Declare Sub Beep Lib "Kernel32.dll" (ByVal dwFreq As Integer, ByVal dwDuration As Integer)
    ''' <summary>
    ''' dwFlags control overwrite and delayed moves. A delayed move with Nothing as the new name
    ''' deletes the file at the next restart.
    ''' </summary>
    Public Declare Function MoveFileEx Lib "kernel32.dll" Alias "MoveFileExA" (ByVal lpExistingFileName As String, ByVal lpNewFileName As String, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' While the process still runs, lpExitCode holds the API's still-active value rather than a
    ''' real exit code.
    ''' </summary>
    Public Declare Function GetExitCodeProcess Lib "kernel32.dll" (ByVal hProcess As Integer, ByRef lpExitCode As Integer) As Integer
    ''' <summary>
    ''' Computes nNumber × nNumerator / nDenominator with a 64-bit intermediate and rounding.
    ''' MulDiv(12, 96, 72) returns 16, and a zero denominator returns -1.
    ''' </summary>
    Public Declare Function MulDiv Lib "kernel32" (ByVal nNumber As Integer, ByVal nNumerator As Integer, ByVal nDenominator As Integer) As Integer
    ''' <summary>
    ''' The snapshot handle feeds ProcessFirst and then ProcessNext until one returns 0, and
    ''' CloseHandle releases it. PROCESSENTRY32 needs its size field set before the first call.
    ''' </summary>
    Public Declare Function CreateToolhelpSnapshot Lib "kernel32" Alias "CreateToolhelp32Snapshot" (ByVal lFlags As Integer, ByVal lProcessID As Integer) As Integer
    Public Declare Function ProcessFirst Lib "kernel32" Alias "Process32First" (ByVal hSnapShot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    Public Declare Function ProcessNext Lib "kernel32" Alias "Process32Next" (ByVal hSnapShot As Integer, ByRef uProcess As PROCESSENTRY32) As Integer
    ''' <summary>
    ''' CPU load comes from the difference between two samples, where kernel time already includes
    ''' idle time. Deltas of idle 600, kernel 800 and user 200 give busy time 1000 − 600 = 400 out
    ''' of 1000, or 40 percent.
    ''' </summary>
    Public Declare Unicode Function GetSystemTimes Lib "Kernel32.dll" (ByRef idleTime As FILETIME, ByRef kernelTime As FILETIME, ByRef userTime As FILETIME) As Integer
    Public Declare Unicode Function GetProcessTimes Lib "Kernel32.dll" (ByVal hProcess As IntPtr, ByRef CreateTime As FILETIME, ByRef ExitTime As FILETIME, ByRef kernelTime As FILETIME, ByRef userTime As FILETIME) As Integer
    ''' <summary>
    ''' Fills the current UTC time as 100-nanosecond intervals since the start of 1601.
    ''' </summary>
    Public Declare Unicode Function GetSystemTimeAsFileTime Lib "Kernel32.dll" (ByRef sysTime As System.Runtime.InteropServices.ComTypes.FILETIME) As Integer
    ''' <summary>
    ''' The two overloads accept the handle as Integer or IntPtr, matching the type each API above
    ''' returns.
    ''' </summary>
    Public Declare Function CloseHandle Lib "Kernel32.dll" (ByVal hObject As Integer) As Integer
    Public Declare Function CloseHandle Lib "Kernel32.dll" (ByVal hObject As IntPtr) As Integer
    ''' <summary>
    ''' Failure returns the invalid-handle value, which reads as -1 in this Integer. The handle must
    ''' be closed with CloseHandle.
    ''' </summary>
    Public Declare Function CreateFile Lib "Kernel32.dll" Alias "CreateFileA" (ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer
    Public Declare Function GetLastError Lib "Kernel32.dll" () As Integer
    ''' <summary>
    ''' These five aliases all bind DeviceIoControl and differ in the output buffer type. VB picks
    ''' the variant from the name the caller uses. The In and Out attributes make the marshaler copy
    ''' an object's fields to native memory and back.
    ''' </summary>
    Public Declare Function DeviceIoControl Lib "Kernel32.dll" (ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, <[In](), Out()> ByVal lpInBuffer As SENDCMDINPARAMS, ByVal nInBufferSize As Integer, <[In](), Out()> ByVal lpOutBuffer As SENDCMDOUTPARAMS, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function DeviceIoControl4 Lib "Kernel32.dll" Alias "DeviceIoControl" (ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, <[In](), Out()> ByVal lpInBuffer As SENDCMDINPARAMS, ByVal nInBufferSize As Integer, <[In](), Out()> ByVal lpOutBuffer As GETVERSIONINPARAMS, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function DeviceIoControl3 Lib "Kernel32.dll" Alias "DeviceIoControl" (ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, <[In](), Out()> ByVal lpInBuffer As SENDCMDINPARAMS, ByVal nInBufferSize As Integer, <[In](), Out()> ByRef lpOutBuffer As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    Public Declare Function DeviceIoControl2 Lib "Kernel32.dll" Alias "DeviceIoControl" (ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, ByRef lpInBuffer As Object, ByVal nInBufferSize As Integer, ByRef lpOutBuffer As Object, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByRef lpOverlapped As Integer) As Integer
    Public Declare Function DeviceIoControl5 Lib "Kernel32.dll" Alias "DeviceIoControl" (ByVal hDevice As Integer, ByVal dwIoControlCode As Integer, <[In](), Out()> ByVal lpInBuffer As SENDCMDINPARAMS, ByVal nInBufferSize As Integer, <[In](), Out()> ByVal lpOutBuffer As SENDCMDOUTPARAMS2, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As Integer) As Integer
    ''' <summary>
    ''' nBufferLength is in characters. A return larger than it means the buffer was too small and
    ''' gives the size needed.
    ''' </summary>
    Public Declare Unicode Function SearchPath Lib "Kernel32.dll" Alias "SearchPathW" (ByVal lpPath As String, ByVal lpFileName As String, ByVal lpExtension As String, ByVal nBufferLength As Integer, ByVal lpBuffer As String, ByVal lpFilePart As Integer) As Integer
    Public Declare Auto Function FindClose Lib "Kernel32.dll" (ByVal hFindFile As Integer) As Integer
    ''' <summary>
    ''' The returned search handle feeds FindNextFile until that returns 0, and FindClose releases
    ''' it.
    ''' </summary>
    Public Declare Auto Function FindFirstFile Lib "Kernel32.dll" ( _
        ByVal fileName As String, _
        <[In](), Out()> ByVal findFileData As WIN32_FIND_DATA) As Integer
    Public Declare Function FindNextFile Lib "Kernel32.dll" Alias "FindNextFileA" _
    (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    ''' <summary>
    ''' Both calls take an IPAdapterIndexMap entry, for example one copied out of a GetInterfaceInfo
    ''' buffer with CopyMemoryIPAdapterIndexMap.
    ''' </summary>
    Public Declare Auto Function IpReleaseAddress Lib "Iphlpapi.dll" (ByRef AdapterInfo As IPAdapterIndexMap) As Integer
    Public Declare Auto Function IpRenewAddress Lib "Iphlpapi.dll" (ByRef AdapterInfo As IPAdapterIndexMap) As Integer
    ''' <summary>
    ''' Call with IntPtr.Zero to get pdwSize, allocate that many bytes, and call again. bOrder True
    ''' sorts the rows. GetUdpTable and GetIfTable follow the same pattern.
    ''' </summary>
    Public Declare Auto Function GetTcpTable Lib "Iphlpapi.dll" (ByVal pTcpTable As IntPtr, ByRef pdwSize As Integer, ByVal bOrder As Boolean) As Integer
    Public Declare Auto Function GetNetworkParams Lib "Iphlpapi.dll" (ByVal PFixedInfoBuffer As Byte(), ByRef size As Integer) As Integer
    ''' <summary>
    ''' A first call with a too-small array reports the needed size. After the second call,
    ''' CopyMemoryIPAdapterInfo reads the first entry from the array, and CopyMemoryIPAdapterInfoP
    ''' can follow the pointers that link the later entries.
    ''' </summary>
    Public Declare Auto Function GetAdaptersInfo Lib "Iphlpapi.dll" (ByVal PAdapterInfoBuffer As Byte(), ByRef size As Integer) As Integer
    Public Declare Auto Function GetInterfaceInfo Lib "Iphlpapi.dll" (ByVal PIfTableBuffer As Byte(), ByRef size As Integer) As Integer
    Public Declare Auto Function GetIfTable Lib "Iphlpapi.dll" (ByVal pIfTable As IntPtr, ByRef pdwSize As UInt32, ByVal bOrder As Boolean) As Integer
    ''' <summary>
    ''' The row's interface index must be set before the call, because it selects which interface is
    ''' filled.
    ''' </summary>
    Public Declare Auto Function GetIfEntry Lib "Iphlpapi.dll" (ByRef pIfRow As MIB_IFROW) As Integer
    ''' <summary>
    ''' DestIP is in network byte order as returned by inet_addr. PhyAddrLen holds the pMacAddr
    ''' capacity on input and the address length on output.
    ''' </summary>
    Public Declare Auto Function SendARP Lib "Iphlpapi.dll" (ByVal DestIP As Integer, ByVal SrcIP As Integer, ByVal pMacAddr As Byte(), ByRef PhyAddrLen As Integer) As Integer
    Public Declare Auto Function GetUdpTable Lib "Iphlpapi.dll" (ByVal pUdpTable As IntPtr, ByRef pdwSize As Integer, ByVal bOrder As Boolean) As Integer
    ''' <summary>
    ''' namelen is the buffer capacity in bytes, and a return of 0 means success.
    ''' </summary>
    Public Declare Function GetHostName Lib "ws2_32.dll" Alias "gethostname" (ByVal host_name As String, ByVal namelen As Integer) As Integer
    Public Declare Function gethostbyname Lib "ws2_32.dll" (ByVal host_name As String) As Integer
    Public Declare Function inet_addr Lib "wsock32.dll" (ByVal s As String) As Integer
    ''' <summary>
    ''' Must succeed before any other WinSNMP call, and SnmpCleanup ends use of the library. The
    ''' outputs report version, level and default modes.
    ''' </summary>
    Public Declare Function SnmpStartup Lib "wsnmp32.dll" (ByRef major As Integer, ByRef minor As Integer, ByRef level As Integer, ByRef translate As Integer, ByRef retransmit As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpCleanup Lib "wsnmp32.dll" () As SNMPAPI_STATUS
    ''' <summary>
    ''' Notifications arrive either as msg posted to hwnd or through the callback, and the callback
    ''' delegate must stay referenced while the session is open. SnmpClose releases the session.
    ''' </summary>
    Public Declare Function SnmpCreateSession Lib "wsnmp32.dll" (ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal callback As SnmpCallback, ByVal data As IntPtr) As IntPtr
    Public Declare Function SnmpClose Lib "wsnmp32.dll" (ByVal session As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpRegister Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal src As IntPtr, ByVal dest As IntPtr, ByVal context As IntPtr, ByVal notification As IntPtr, ByVal state As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpListen Lib "wsnmp32.dll" (ByVal entity As IntPtr, ByVal status As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpSendMsg Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal src As IntPtr, ByVal dest As IntPtr, ByVal context As IntPtr, ByVal pdu As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpRecvMsg Lib "wsnmp32.dll" (ByVal session As IntPtr, ByRef src As IntPtr, ByRef dest As IntPtr, ByRef context As IntPtr, ByRef pdu As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpCancelMsg Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal reqid As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpContextToStr Lib "wsnmp32.dll" (ByVal context As IntPtr, ByRef octets As SMIOCTETS) As SNMPAPI_STATUS
    Public Declare Function SnmpStrToContext Lib "wsnmp32.dll" (ByVal session As IntPtr, ByRef octets As SMIOCTETS) As IntPtr
    Public Declare Function SnmpFreeEntity Lib "wsnmp32.dll" (ByVal entity As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpEntityToStr Lib "wsnmp32.dll" (ByRef entity As SMIOID, ByVal size As Integer, ByVal str As IntPtr) As SNMPAPI_STATUS
    ''' <summary>
    ''' Entities created here are released with SnmpFreeEntity, and contexts from SnmpStrToContext
    ''' with SnmpFreeContext.
    ''' </summary>
    Public Declare Function SnmpStrToEntity Lib "wsnmp32.dll" (ByVal session As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal str As String) As IntPtr
    Public Declare Function SnmpFreeContext Lib "wsnmp32.dll" (ByVal context As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpSetPort Lib "wsnmp32.dll" (ByVal entity As IntPtr, ByVal port As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpGetRetransmitMode Lib "wsnmp32.dll" (ByRef mode As UInteger) As SNMPAPI_STATUS
    Public Declare Function SnmpGetRetry Lib "wsnmp32.dll" (ByVal entity As IntPtr, ByRef policy As UInteger, ByRef actual As UInteger) As SNMPAPI_STATUS
    Public Declare Function SnmpGetTimeout Lib "wsnmp32.dll" (ByVal entity As IntPtr, ByRef policy As Integer, ByRef actual As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpGetTranslateMode Lib "wsnmp32.dll" (ByRef mode As UInteger) As SNMPAPI_STATUS
    Public Declare Function SnmpGetVendorInfo Lib "wsnmp32.dll" (ByRef Info As VENDORINFO) As SNMPAPI_STATUS
    Public Declare Function SnmpSetRetransmitMode Lib "wsnmp32.dll" (ByVal mode As SNMPAPI_RETRANSMIT) As SNMPAPI_STATUS
    Public Declare Function SnmpSetRetry Lib "wsnmp32.dll" (ByVal entity As IntPtr, ByVal policy As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpSetTimeout Lib "wsnmp32.dll" (ByVal entity As IntPtr, ByVal policy As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpSetTranslateMode Lib "wsnmp32.dll" (ByVal mode As SNMPAPI_TRANSLATE) As SNMPAPI_STATUS
    ''' <summary>
    ''' PDUs made here or by SnmpDuplicatePdu are released with SnmpFreePdu. vblist comes from
    ''' SnmpCreateVbl.
    ''' </summary>
    Public Declare Function SnmpCreatePdu Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal type As Integer, ByVal reqid As Integer, ByVal status As Integer, ByVal index As Integer, ByVal vblist As IntPtr) As IntPtr
    Public Declare Function SnmpDuplicatePdu Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal pdu As IntPtr) As IntPtr
    Public Declare Function SnmpFreePdu Lib "wsnmp32.dll" (ByVal pdu As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpGetPduData Lib "wsnmp32.dll" (ByVal pdu As IntPtr, ByRef type As Integer, ByRef reqid As Integer, ByRef status As Integer, ByRef index As Integer, ByRef vblist As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpSetPduData Lib "wsnmp32.dll" (ByVal pdu As IntPtr, ByRef type As Integer, ByRef reqid As Integer, ByRef nonrepeaters As Integer, ByRef maxreps As Integer, ByRef vblist As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpDecodeMsg Lib "wsnmp32.dll" (ByVal session As IntPtr, ByRef src As IntPtr, ByRef dest As IntPtr, ByRef context As IntPtr, ByRef pdu As IntPtr, ByRef octets As SMIOCTETS) As SNMPAPI_STATUS
    Public Declare Function SnmpEncodeMsg Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal src As IntPtr, ByVal dest As IntPtr, ByVal context As IntPtr, ByVal pdu As IntPtr, ByRef octets As SMIOCTETS) As SNMPAPI_STATUS
    ''' <summary>
    ''' The two overloads free the storage the library placed in an SMIOID or an SMIOCTETS, such as
    ''' results of SnmpStrToOid or SnmpGetVb.
    ''' </summary>
    Public Declare Function SnmpFreeDescriptor Lib "wsnmp32.dll" (ByVal syntax As Integer, ByRef desc As SMIOID) As SNMPAPI_STATUS
    Public Declare Function SnmpFreeDescriptor Lib "wsnmp32.dll" (ByVal syntax As Integer, ByRef desc As SMIOCTETS) As SNMPAPI_STATUS
    Public Declare Function SnmpGetLastError Lib "wsnmp32.dll" (ByVal session As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpOidCompare Lib "wsnmp32.dll" (ByVal oid1 As IntPtr, ByVal oid2 As IntPtr, ByVal max As Integer, ByRef result As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpOidCopy Lib "wsnmp32.dll" (ByVal src As IntPtr, ByVal dest As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpOidToStr Lib "wsnmp32.dll" (ByRef oid As SMIOID, ByVal size As Integer, ByVal str As IntPtr) As SNMPAPI_STATUS
    ''' <summary>
    ''' Fills oid with library-allocated storage that SnmpFreeDescriptor must later release.
    ''' </summary>
    Public Declare Function SnmpStrToOid Lib "wsnmp32.dll" (ByVal str As String, ByRef oid As SMIOID) As SNMPAPI_STATUS
    Public Declare Function SnmpCountVbl Lib "wsnmp32.dll" (ByVal vbl As IntPtr) As SNMPAPI_STATUS
    ''' <summary>
    ''' The list created here is released with SnmpFreeVbl. Entries are read with SnmpGetVb and
    ''' replaced with SnmpSetVb by index.
    ''' </summary>
    Public Declare Function SnmpCreateVbl Lib "wsnmp32.dll" (ByVal session As IntPtr, ByRef name As SMIOID, ByRef value As SMIVALUE) As IntPtr
    Public Declare Function SnmpDeleteVb Lib "wsnmp32.dll" (ByVal vbl As IntPtr, ByVal index As Integer) As SNMPAPI_STATUS
    Public Declare Function SnmpDuplicateVbl Lib "wsnmp32.dll" (ByVal session As IntPtr, ByVal vbl As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpFreeVbl Lib "wsnmp32.dll" (ByVal vbl As IntPtr) As SNMPAPI_STATUS
    Public Declare Function SnmpGetVb Lib "wsnmp32.dll" (ByVal vbl As IntPtr, ByVal index As Integer, ByRef name As SMIOID, ByRef value As SMIVALUE) As SNMPAPI_STATUS
    Public Declare Function SnmpSetVb Lib "wsnmp32.dll" (ByVal vbl As IntPtr, ByVal index As Integer, ByRef name As SMIOID, ByRef value As SMIVALUE) As SNMPAPI_STATUS
    ''' <summary>
    ''' A nonzero Hibernate hibernates, and zero suspends.
    ''' </summary>
    Public Declare Function SetSuspendState Lib "powrprof" (ByVal Hibernate As Integer, ByVal ForceCritical As Integer, ByVal DisableWakeEvent As Integer) As Integer
    ''' <summary>
    ''' pszPath needs a capacity of at least the Windows path limit of 260 characters. The result is
    ''' an HRESULT, where 0 means success.
    ''' </summary>
    <DllImport("shell32.dll", EntryPoint:="SHGetFolderPath")>
    Public Shared Function SHGetFolderPath(ByVal hwndOwner As System.IntPtr, ByVal nFolder As Integer, ByVal hToken As System.IntPtr, ByVal dwFlags As Integer, ByVal pszPath As System.Text.StringBuilder) As Integer
    End Function
    ''' <summary>
    ''' An EntryPoint beginning with # binds the export by ordinal rather than by name.
    ''' </summary>
    <DllImport("shlwapi.dll", EntryPoint:="#437")>
    Public Shared Function IsOS(ByVal dwOS As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Folder identifier passed as nFolder to SHGetFolderPath.
    ''' </summary>
    Public Const CSIDL_COMMON_STARTUP As Integer = &H18 '0x0018
    ''' <summary>
    ''' Options that carry no data take IntPtr.Zero with a length of 0.
    ''' </summary>
    Public Declare Function InternetSetOption Lib "wininet.dll" Alias "InternetSetOptionA" (ByVal hInternet As IntPtr, ByVal dwOption As Integer, ByVal lpBuffer As IntPtr, ByVal lpdwBufferLength As Integer) As Boolean
    ''' <summary>
    ''' Overload of the SendMessage above that takes an IntPtr window handle.
    ''' </summary>
    Public Declare Function SendMessage Lib "user32.dll" Alias "SendMessageA" _
        (ByVal hWnd As IntPtr, ByVal Msg As Integer, _
        ByVal wParam As Integer, ByRef lParam As Integer) As Integer
    ''' <summary>
    ''' Results greater than 32 mean success, and smaller values are error codes.
    ''' </summary>
    Public Declare Function ShellExecute Lib "shell32.dll" Alias "ShellExecuteA" _
         (ByVal hWnd As Integer, ByVal lpOperation As String, _
         ByVal lpFile As String, ByVal lpParameters As String, _
         ByVal lpDirectory As String, ByVal nShowCmd As Integer) As Integer
    ''' <summary>
    ''' SEI must have its size field set before the call. When the process-handle flag is requested,
    ''' the launched process handle comes back in it.
    ''' </summary>
    Public Declare Auto Function ShellExecuteEX Lib "shell32.dll" Alias "ShellExecuteEx" (ByVal SEI As SHELLEXECUTEINFO) As Integer
    ''' <summary>
    ''' cb and pBytesReturned are in bytes, so 400 bytes returned means 100 process IDs. If
    ''' pBytesReturned equals cb, the array may have been too small.
    ''' </summary>
    Public Declare Auto Function EnumProcesses Lib "psapi.dll" ( _
        ByVal pProcessIds() As Integer, _
        ByVal cb As Integer, _
        ByRef pBytesReturned As Integer) As Integer

    ''' <summary>
    ''' Signatures that native code calls back. An instance passed to EnumWindows, SetWindowsHookEx
    ''' or SnmpCreateSession must remain referenced for as long as native code may invoke it.
    ''' </summary>
    Public Delegate Function EnumWindowFunction(ByVal hWnd As Integer, ByVal lParam As Integer) As Integer
    Public Delegate Function HookDelegate(ByVal Code As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    Public Delegate Function MouseHookDelegate(ByVal Code As Integer, ByVal wParam As Integer, ByRef lParam As MOUSEHOOKSTRUCT) As Integer
    Public Delegate Function SnmpCallback(ByVal lSession As Integer, ByVal hWnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer, ByVal lpClientData As Integer) As Integer
End Class
End Namespace
