Imports System.Configuration
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports EvvaLin.Interfaces
Imports MiriTix.Remote

Namespace SelmeTo
''' <summary>
''' The tray program's start and globals: the session it serves, its user, the proxy to the
''' service (RLTSVC) and its form (fMain).
''' </summary>
Public Module modMain
    Public ConsoleNumber As Integer
    Public DesktopConsole As Integer
    Public UserName As String
    Public RLTSVC As Object
    Public fMain As frmAbout

    ''' <summary>
    ''' The agent service this tray serves and the port its tray channel listens on; the tray
    ''' listens on TrayPort + 1 + ConsoleNumber. Read from SelmeTo.exe.config.
    ''' </summary>
    Public ServiceName As String
    Public TrayPort As Integer

    Friend ReadOnly TrayHost As New clsTrayhost()

    Public Sub Main()
        ServiceName = ConfigurationManager.AppSettings("ServiceName")
        TrayPort = CInt(ConfigurationManager.AppSettings("TrayPort"))
        ConsoleNumber = Process.GetCurrentProcess().SessionId
        DesktopConsole = ConsoleNumber
        UserName = Environment.UserName
        fMain = New frmAbout()
        ' clsTrayhost invokes the prompts on fMain, which needs its window handle for that.
        Dim handle As IntPtr = fMain.Handle
        ConnectToService()
        Dim icon As New NotifyIcon() With {.Icon = SystemIcons.Application, .Text = ServiceName, .Visible = True,
            .ContextMenu = New ContextMenu({New MenuItem("About", Sub() fMain.Show())})}
        AddHandler icon.DoubleClick, Sub() fMain.Show()
        Application.Run()
    End Sub

    ''' <summary>
    ''' Serves IRemoteTray at tcp://127.0.0.1:TrayPort+1+ConsoleNumber/ServiceNameSelmeTo.rem, where
    ''' the service calls it, connects RLTSVC to the service's IRemoteService and registers. Both
    ''' directions go through the secure sinks, keyed with the service's name.
    ''' </summary>
    Public Sub ConnectToService()
        Dim crypto As New MiriTix.Security.ClientCrypto() With {.Key = ServiceName}
        ChannelServices.RegisterChannel(New TcpChannel(New Hashtable From {{"name", "SelmeTo"}, {"port", TrayPort + 1 + ConsoleNumber}, {"bindTo", "127.0.0.1"}},
            New BinaryClientFormatterSinkProvider() With {.Next = New SecureClientSinkProvider(crypto)},
            New SecureServerSinkProvider(crypto) With {.Next = New BinaryServerFormatterSinkProvider()}), False)
        RemotingServices.Marshal(New clsRemoteTray(), ServiceName & "SelmeTo.rem")
        RLTSVC = Activator.GetObject(GetType(IRemoteService), String.Format("tcp://127.0.0.1:{0}/{1}.rem", TrayPort, ServiceName))
        RegisterWithService()
    End Sub

    ''' <summary>
    ''' Enters this session and user in the service's console list; the service answers True.
    ''' </summary>
    Public Sub RegisterWithService()
        LogEvent(String.Format("Registering console {0}, user {1} with {2}: {3}", ConsoleNumber, UserName, ServiceName,
                               TrayHost.CallServicePlugin(ConsoleNumber, modEnums.RemoteTrayToRemoteAgentCommands.RegisterTray, UserName)), False)
    End Sub
End Module
End Namespace
