Imports System.Net
Imports System.Text

Namespace QUALAVEX
''' <summary>
''' Runs a small HTTP server on its own thread and serves diagnostic pages and actions for the
''' probe, all gated by one login flag. HttpServerLoop binds a listener and issues one
''' BeginGetContext at a time. ContextHandlerCallback takes each request and passes it to
''' ProcessRequest, which picks a page builder by matching a name in the URL. The builder appends
''' HTML to a StringBuilder, and the callback sends that text back as UTF-8 bytes.
''' </summary>
Public Class clsSimpleWebServer
    Inherits clsThreadBase

    REM Instance Varaibles
    Private intListeningPort As Int32 = -1
    ''' <summary>
    ''' Port the server should move to. The listening port, which also starts at -1, is copied from
    ''' this value only at the end of an outer pass of HttpServerLoop. Any value below 1000,
    ''' including this -1 default, keeps the server idle instead of bound.
    ''' </summary>
    Private intPendingPort As Int32 = -1
    ''' <summary>
    ''' Listener for the current pass of HttpServerLoop. A new one is created each time the loop
    ''' binds a port. It is closed on a port change or an exception, and AttemptToStopThread closes
    ''' it and sets it to Nothing.
    ''' </summary>
    Private activeHttpListener As HttpListener = Nothing
    ''' <summary>
    ''' Handshake between the server thread and the callback thread. HttpServerLoop clears it before
    ''' each BeginGetContext and then polls it, and ContextHandlerCallback sets it as its very last
    ''' step. Because of this, at most one request is outstanding at a time.
    ''' </summary>
    Private boolResponseProcessed As Boolean
    ''' <summary>
    ''' Raised by one in ContextHandlerCallback for every request taken off the listener, including
    ''' requests whose processing later fails.
    ''' </summary>
    Private intResponseCounter As Int32 = 0
    ''' <summary>
    ''' One login state for the whole server, not tied to any client or connection. A matching
    ''' password on login.abc sets it. logout.abc or CheckLoggedInFlag after inactivity clears it.
    ''' While it is True, JogWatchdog does not reset the watchdog.
    ''' </summary>
    Private boolLoggedIn As Boolean = False
    ''' <summary>
    ''' Time of the most recent request, stamped at the start of ContextHandlerCallback.
    ''' CheckLoggedInFlag measures idle time from it.
    ''' </summary>
    Private dateLastActivity As DateTime = Now()
    ''' <summary>
    ''' Compared with a strict greater-than against whole elapsed seconds. A session idle for
    ''' exactly 300 seconds stays logged in, and one idle for 300.1 seconds is logged out at the
    ''' next check.
    ''' </summary>
    Private intAutoLogoutThreshold As Int32 = 300 REM Logout after 5 minutes
    ''' <summary>
    ''' Pre-fill value for the detection form. ShowDetectionForm saves the last address that passed
    ''' validation here, so ShowEvvalinDetectionForm shows it again on the next visit.
    ''' </summary>
    Private stringLastDetectionScanAddress As String = ""
    ''' <summary>
    ''' The community name paired with the address above. It starts as "public", so the first
    ''' detection form offers that name before any scan has run.
    ''' </summary>
    Private stringLastDetectionScanCommunityName As String = "public"

    REM Constructor
    REM --Standard if disconnected power should not affect web server
    Friend Sub New()
        ' Gives the base thread class the display name this server is known by.
        MyBase.New("Simple Http Listening Thread")

        REM Standard web server does not die with "autoremove"
        Me.boolAutoRemove = True

        REM --Start thread to handle port listening
        Me.threadRunningThread = New Threading.Thread(AddressOf HttpServerLoop)
        ' Below-normal priority, so the 100 ms polling loop yields to the probe's normal-priority
        ' work when the CPU is busy.
        Me.threadRunningThread.Priority = Threading.ThreadPriority.BelowNormal
        ' As a background thread it does not keep the process alive once the foreground threads
        ' have ended.
        Me.threadRunningThread.IsBackground = True
        ' The loop starts inside the constructor, before any caller can set PendingPort. It still
        ' works because HttpServerLoop sleeps in 5-second steps while the listening port is below
        ' 1000.
        Me.threadRunningThread.Start()
    End Sub

    REM --Default Constructor for type that allows web service to be disabled. If setting is false, create service normally
    REM --When disabled, still create object but do not start up. Thread will therefore be disposed by manager
    REM --edit05182011: i do not create the class object if service is disabled, so no point in having this constructor
    Friend Sub New(ByVal disableWebServer As Boolean)
        ' With disableWebServer True, the base class is told the service is disabled and no thread
        ' is created, so HttpServerLoop never runs for this instance. With False, the object
        ' behaves like the parameterless constructor.
        MyBase.New("Simple HTTP Listening Thread", disableWebServer)

        ' The disabled path only writes a trace line. No listener, thread or port state is set up.
        If disableWebServer Then
            Settings.traceSvc.WriteTrace("[Diag] Creating clsSimpleWebServer object")
        Else
            REM normal constructor operation
            REM Standard web server does not die with "autoremove"
            Me.boolAutoRemove = True

            REM --Start thread to handle port listening
            Me.threadRunningThread = New Threading.Thread(AddressOf HttpServerLoop)
            Me.threadRunningThread.Priority = Threading.ThreadPriority.BelowNormal
            Me.threadRunningThread.IsBackground = True
            Me.threadRunningThread.Start()
        End If

    End Sub


    ''' <summary>
    ''' The only public way to enable or move the server. Setting it does not rebind directly.
    ''' HttpServerLoop sees the change within about 100 ms while waiting for a request, or after its
    ''' current 5-second sleep when idle. Example: listening on 8080 and set to 8081. The wait loop
    ''' exits, the listener is closed, the listening port becomes 8081, and the next pass binds the
    ''' new port. A value below 1000 is accepted and leaves the server idle.
    ''' </summary>
    Public Property PendingPort() As Int32
        Get
            Return Me.intPendingPort
        End Get
        Set(ByVal value As Int32)
            Me.intPendingPort = value
            ' Every assignment is logged, including one that repeats the current value. Nothing
            ' else happens here; the rebind is left to the server thread.
            LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeEventTypeNormalActivity, "Setting HTTP Listener Pending Port to " & value.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Called every 100 ms from the wait loop and once per outer pass, so logout happens even with
    ''' no traffic. Example: with the default threshold, a last request at time T is logged out by
    ''' the first check after T plus 300 seconds. It only clears the flag. The next request then
    ''' gets the login page from ProcessRequest.
    ''' </summary>
    Private Sub CheckLoggedInFlag()
        If Me.boolLoggedIn Then
            Dim span As TimeSpan = DateTime.Now - Me.dateLastActivity
            If span.TotalSeconds > Me.intAutoLogoutThreshold Then
                LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeEventTypeNormalActivity, "Automaticially logging out web user")
                Me.boolLoggedIn = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every step of a pass is inside the Try. A failure to create, bind or start the listener is
    ''' logged, the listener is closed, and the pass is retried after 5 seconds. Because the
    ''' listening port already equals the pending port at that point, an unbindable port is retried
    ''' every 5 seconds until PendingPort changes. OnThreadExit is reached only when the loop
    ''' condition ends the loop.
    ''' </summary>
    Private Sub HttpServerLoop()
        REM Constantly listens on port for web traffic
        REM This service will monitor this thread

        REM Summarized version:
        REM --Check if http listener is valid type
        REM ----If not, set status to http not supported and sleep thread
        REM ----Repeat
        REM --Configure http listener on current prefix
        REM --Start http listener
        REM --Enter exceptiong handling
        REM --Wait for request
        REM --process request into context, create request response, and spin off thread to handle contextHandler callback
        REM ----When request is received, if the listening port is no longer the same as the pending port, exit loop
        REM --if exited on configuration change, set listening port to pending port and repeat (binding update)

        REM --NOTE: will break from loop on pending port change only if it has not already recieved a request

        Dim boolServerRunning As Boolean = True

        ' ThreadTask keeps this value for the life of the loop. Only strThreadSubTask changes to
        ' describe the current state: unsupported, idle on a low port, or waiting for a
        ' connection.
        Me.ThreadTask = "Server loop started"

        ' Checked once per outer pass. While the inner wait loops run it is not tested, so a stop
        ' request does not end the loop until the listener is left on a port change.
        ' AttemptToStopThread closes the listener and aborts the thread instead of relying on this
        ' flag.
        Do While Me.KeeepRunning
            Try

                REM check if http supported
                If Not System.Net.HttpListener.IsSupported Then
                    Me.strThreadSubTask = "HTTP Listener not supported"
                    ' The platform check is repeated every 5 seconds, so the loop keeps running
                    ' even where HttpListener is unavailable.
                    Threading.Thread.Sleep(5000)
                ElseIf Me.intListeningPort < 1000 Then
                    REM port not yet defined - sleep thread and test later
                    Me.strThreadSubTask = "HTTP Listener is not enabled - listening port:" & Me.intListeningPort.ToString
                    ' Below 1000 covers the initial -1 and any low value set through PendingPort.
                    ' After this sleep the pass falls through to the port copy further down, which
                    ' is how a newly set pending port is first adopted. Example: pending set to
                    ' 8080 while listening is -1. Within about 5 seconds listening becomes 8080,
                    ' and the next pass binds it.
                    Threading.Thread.Sleep(5000)
                Else
                    REM Http is supported
                    REM --Create new http listener on requested port
                    Me.activeHttpListener = New System.Net.HttpListener

                    ' Uses the loopback host only, so the pages are reachable only from the same
                    ' machine. HttpListener requires the trailing slash on a prefix.
                    Dim stringServerPrefix As String = "http://127.0.0.1:" & Me.intListeningPort.ToString & "/"
                    LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeEventTypeNormalActivity, "HTTP Listener listening on " & stringServerPrefix)

                    REM add sever prefix
                    Me.activeHttpListener.Prefixes.Add(stringServerPrefix)
                    ' Start throws when the port is already in use or the process may not register
                    ' the prefix. The Catch then logs the message, closes this listener and waits
                    ' 5 seconds before the next attempt.
                    Me.activeHttpListener.Start()
                    REM Restart boolean - boolean informing the calling loop to stop receiving calls
                    REM This is just a sanity test to exit loop in case of configuration change
                    boolServerRunning = True


                    ' Each pass of this loop serves at most one request. It repeats until the port
                    ' test below clears boolServerRunning.
                    Do While boolServerRunning
                        ' Must be cleared before BeginGetContext. If it were cleared afterwards, a
                        ' callback that finished first would have its True overwritten, and the
                        ' wait below would spin until a port change.
                        Me.boolResponseProcessed = False
                        ' The listener is passed as the async state, so the callback ends the
                        ' operation on this exact listener even after the field is replaced by a
                        ' later pass. The next BeginGetContext is issued only after the callback
                        ' sets the flag, so requests are handled strictly one after another.
                        Me.activeHttpListener.BeginGetContext(AddressOf ContextHandlerCallback, Me.activeHttpListener)

                        REM While "response awaiting processing" AND boolserver still running...
                        Do While Not Me.boolResponseProcessed And boolServerRunning
                            Me.strThreadSubTask = "Waiting for asynchronouse connection"
                            ' Polls every 100 ms instead of blocking on the request. This lets a
                            ' port change or the idle logout be noticed while no request arrives.
                            Threading.Thread.Sleep(100)

                            REM test if port is different
                            If Me.intPendingPort <> Me.intListeningPort Then
                                REM break out of loop
                                boolServerRunning = False
                            End If
                            ' Enforces the idle timeout while waiting, so a logged-in session ends
                            ' even if no further request ever comes.
                            Me.CheckLoggedInFlag()
                        Loop
                    Loop

                    REM the port changed: free the old one before listening on the new
                    Me.activeHttpListener.Close()
                End If

                REM Call logout function
                Me.CheckLoggedInFlag()

                REM set port to equal the pending port
                REM this is the final step before restarting after a port change
                If Me.intListeningPort <> Me.intPendingPort Then
                    ' The only place the listening port changes. It runs after the old listener
                    ' has been closed, so the next pass can bind the new port. If the pending
                    ' value is below 1000, the next pass sleeps instead, which takes the server
                    ' offline.
                    Me.intListeningPort = Me.intPendingPort
                End If

            Catch ex As Exception
                REM Return general error message
                LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeEventTypeError, "HTTP Listener Exception:" & ex.Message)
                REM free the listener before the loop makes a new one
                Me.activeHttpListener?.Close()

                REM sleep thread if continuing loop
                If KeeepRunning Then
                    ' Skipped once KeeepRunning is False, so a stopping thread leaves the loop
                    ' without a final 5-second delay.
                    Threading.Thread.Sleep(5000)
                End If
            End Try
        Loop

        REM if we reached here, the thread should be exiting
        REM no reason to attempt to close down listener
        REM assume "cleanup" handled elsewhere (ancestor class call)
        Me.OnThreadExit()
    End Sub

    ''' <summary>
    ''' Opens the html and body elements. Every full page that starts here must end with AddFooter,
    ''' which closes both.
    ''' </summary>
    Private Sub AddHeader(ByVal sb As Text.StringBuilder)
        sb.AppendLine("<html>")
        sb.AppendLine("<head>")
        sb.AppendLine("<title>EvvaLin Probe Interface</title>")
        sb.AppendLine("</head>")
        sb.AppendLine("<body>")
        sb.AppendLine("<H1 align=""center"">EVVALIN PROBE WEB INTERFACE</H1>")
    End Sub

    ''' <summary>
    ''' Returns an anchor. The link fills the href and the text fills the element, in the opposite
    ''' order to the parameters. Example: ("Log Out", "logout.abc") gives &lt;a
    ''' href="logout.abc"&gt;Log Out&lt;/a&gt;. Links are relative, so they resolve against the
    ''' current URL and come back to ProcessRequest.
    ''' </summary>
    Private Function ConstructTextAndLink(ByVal text As String, ByVal link As String) As String
        Return String.Format("<a href=""{0}"">{1}</a>", link, text)
    End Function

    ''' <summary>
    ''' Appends one two-cell row: the name in a header cell and the value right-aligned. Callers
    ''' also pass Integers and Booleans, which are converted to text on the way in.
    ''' </summary>
    Private Sub AddDataTableRow(ByVal sb As Text.StringBuilder, ByVal value_name As String, ByVal value_text As String)
        sb.AppendLine("<tr>")
        sb.Append("   <th>")
        sb.Append(value_name)
        sb.AppendLine("   </th>")
        sb.Append("   <td align=""right"">")
        sb.Append(value_text)
        sb.AppendLine("   </td>")
        sb.AppendLine("</tr>")
    End Sub

    ''' <summary>
    ''' With add_page_footer False, only body and html are closed. The login page uses this, so a
    ''' visitor who is not logged in sees no Main Page or Log Out links.
    ''' </summary>
    Private Sub AddFooter(ByVal sb As Text.StringBuilder, Optional ByVal add_page_footer As Boolean = True)
        If add_page_footer Then
            sb.AppendLine("<hr />")
            sb.AppendLine("<center>")
            sb.AppendLine(Me.ConstructTextAndLink("Main Page", "main.abc"))
            sb.Append("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
            sb.AppendLine(Me.ConstructTextAndLink("Log Out", "logout.abc"))
            sb.AppendLine("</center>")
        End If

        sb.AppendLine("</body>")
        sb.AppendLine("</html>")
    End Sub

    ''' <summary>
    ''' Returns an empty collection unless the request has a body whose content type, lower-cased,
    ''' equals application/x-www-form-urlencoded exactly. In that case the whole body is read with
    ''' the request's declared encoding and parsed like a query string. Looking up an absent field
    ''' in the result gives Nothing. Query-string values are not included; the device pages read
    ''' request.QueryString themselves.
    ''' </summary>
    Private Function GetFormValues(ByVal request As System.Net.HttpListenerRequest) As Collections.Specialized.NameValueCollection
        Dim value_collection As New Collections.Specialized.NameValueCollection

        If request.HasEntityBody Then
            Dim in_stream As IO.Stream = request.InputStream
            Dim contentEncoding As System.Text.Encoding = request.ContentEncoding
            Using sr As New IO.StreamReader(in_stream, contentEncoding)

                If request.ContentType.ToLower = "application/x-www-form-urlencoded" Then
                    value_collection = System.Web.HttpUtility.ParseQueryString(sr.ReadToEnd, contentEncoding)
                End If

                in_stream.Close()
                sr.Close()
            End Using
        End If

        Return value_collection
    End Function

    ''' <summary>
    ''' Clears sb first, so anything already appended is dropped. The form posts its password field
    ''' to login.abc, which ProcessRequest tests before any login check.
    ''' </summary>
    Private Sub BuildLoginPage(ByVal sb As Text.StringBuilder)
        sb.Remove(0, sb.Length)
        AddHeader(sb)

        sb.AppendLine("<form method=""post"" action=""login.abc""><br />")

        sb.AppendLine("<center>")
        sb.AppendLine("Password: <input type=""password"" name=""password"" />")
        sb.AppendLine("<br>")
        sb.AppendLine("<input type=""submit"" value=""Login"" />")
        sb.AppendLine("</center>")
        sb.AppendLine("</form>")

        AddFooter(sb, False)
    End Sub

    ''' <summary>
    ''' With includeHeaderFooter False, only the nested menu list is appended and sb is not cleared,
    ''' so the menu can be embedded in another page. With True, sb is cleared and a complete page is
    ''' built. Each link target must contain a name that ProcessRequest tests; otherwise the click
    ''' falls through to the default page.
    ''' </summary>
    Public Sub BuildMainMenuPage(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            sb.Remove(0, sb.Length)
            AddHeader(sb)
            sb.AppendLine("<p>Server Time: " & DateTime.Now() & "</p>")
            ' GetTotalMemory with True waits for a garbage collection before measuring, so every
            ' load of the main menu forces a collection.
            sb.AppendLine("<p>GC Total Memory: " & GC.GetTotalMemory(True).ToString & "</p>")
            sb.AppendLine("<p>Main Menu</p>")
        End If

        sb.AppendLine("<ul>")
        sb.AppendLine("<li>Process Reports</li>")
        sb.AppendLine("   <ul>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Threads", "showthreads.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Threads & Logs", "showthreadsandlogs.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show System Information", "systeminformation.abc") & "</li>")
        sb.AppendLine("   </ul>")

        sb.AppendLine("<li>Network Scanning</li>")
        sb.AppendLine("   <ul>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Discovered Devices", "discovereddevices.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Device Library", "devicelibrary.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Detection templates", "detectiontemplates.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Collection templates", "collectiontemplates.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show SSDP Found Devices", "showssdpfounddevices.abc") & "</li>")
        sb.AppendLine("   </ul>")


        sb.AppendLine("<li>Test Forms</li>")
        sb.AppendLine("   <ul>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Run Detection Algorithm", "performdetectionform.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Push EvvaLin to computer", "pushevvalinform.abc") & "</li>")
        sb.AppendLine("   </ul>")

        sb.AppendLine("<li>Debugging</li>")
        sb.AppendLine("   <ul>")
        ' The shared Boolean is joined into the text, so the item reads, for example, "Tracking is
        ' True". It shows the value at render time, before any toggle from this link.
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Toggle Transmision Tracking", "toggletransmissiontracking.abc") & ": Tracking is " & BranoViaSystem.transmissionTracking & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Tracked Transmissions", "showtransmissiontracking.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Request Server Synchronization", "resetsynctimers.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Reset Network Scan", "scanimmediately.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Send Heartbeat", "sendheartbeat.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Turn On FasTalk", "fasttalkon.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Turn Off FasTalk", "fasttalkoff.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Turn On Standard Verbose Logging", "verboseloggingon.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Turn Off Standard Verbose Logging", "verboseloggingoff.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Set Advanced Logging", "advancedloggingform.abc") & "</li>")
        sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Perform Trace Dump", "performtracedump.abc") & "</li>")
        sb.AppendLine("   </ul>")
        sb.AppendLine("</ul>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    ''' <summary>
    ''' Appends without clearing sb, unlike BuildMainMenuPage. Values come from the shared settings
    ''' and refProbeSystem. An exception while reading any of them stops the remaining rows, the
    ''' message is appended in a paragraph, and the footer is still added.
    ''' </summary>
    Public Sub ShowSystemInformation(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        Dim enumvalue As String
        Try

            sb.AppendLine("<table border=""1"">")
            AddDataTableRow(sb, "GSettings.Server", GlobalSettings(GSettings.Server).ToString)
            AddDataTableRow(sb, "GSettings.ID", GlobalSettings(GSettings.ID).ToString)
            AddDataTableRow(sb, "GSettings.NoDebug", GlobalSettings(GSettings.NoDebug).ToString)
            AddDataTableRow(sb, "GSettings.LocID", GlobalSettings(GSettings.LocID).ToString)
            sb.AppendLine("</table>")

            sb.AppendLine("<table border=""1"">")
            AddDataTableRow(sb, "Probe Id", intProbeIdentifier)
            AddDataTableRow(sb, "Subnets", strConfigurationSubNets)
            AddDataTableRow(sb, "Community Strings", strConfigurationCommunityStrings)
            AddDataTableRow(sb, "Community Set Strings", strConfigurationCommunitySetStrings)
            AddDataTableRow(sb, "Netflow Port", refProbeSystem.NetflowInPort)
            AddDataTableRow(sb, "Ping Timeout", refProbeSystem.PingTimeout)
            AddDataTableRow(sb, "Port Scan Timeout", refProbeSystem.PortScanTimeout)
            AddDataTableRow(sb, "Snmp Walk Limit", refProbeSystem.SnmpWalkLimit)
            AddDataTableRow(sb, "Snmp Timeout", refProbeSystem.SnmpTimeout)
            AddDataTableRow(sb, "Tftp Port", refProbeSystem.TftpListeningPort)
            AddDataTableRow(sb, "Tftp AllowUpload", refProbeSystem.TftpAllowUpload)
            AddDataTableRow(sb, "Collection On", refProbeSystem.CollectionOn)
            AddDataTableRow(sb, "IP Addresses in buffer", clsTFTPServer.IPAdd.Count.ToString)
            AddDataTableRow(sb, "Cache Queue Count", listCachedUploadData.Count.ToString)
            AddDataTableRow(sb, "SSDP UPD Port", refProbeSystem.SSDPPort.ToString)
            AddDataTableRow(sb, "Disabled Feature Flags", refProbeSystem.DisabledFeatures.ToString)

            REM We have to start and end for comparison - start vs. not start to implement
            If dateScanWindowStartTime <> DateTime.Parse("2000-01-01 12:00 AM") AndAlso _
                dateScanWindowStopTime <> DateTime.Parse("2000-01-01 12:00 AM") Then
                ' These rows appear only when both the start and the stop time differ from the
                ' fixed default timestamp parsed in the test above. If either is still at that
                ' default, the window is treated as unset and both rows are left out. Times are
                ' shown in 12-hour form, such as 02:30 PM.
                AddDataTableRow(sb, "Scan Window Start", dateScanWindowStartTime.ToString("hh:mm tt"))
                AddDataTableRow(sb, "Scan Window Stop", dateScanWindowStopTime.ToString("hh:mm tt"))
            End If


            sb.AppendLine("</table>")

            sb.AppendLine("<p>")
            If boolFastTalkActive Then
                ' The activation time is formatted with the current culture's default date and
                ' time pattern.
                sb.AppendLine("FasTalk is ACTIVE since " & dateFastTalkActivationTime.ToString)
            Else
                sb.AppendLine("FasTalk is not active")
            End If
            sb.AppendLine("</p>")

            sb.AppendLine("<p>")
            ' The setting is joined into the text as True or False.
            sb.AppendLine("Advanced Logging:" & refProbeSystem.DoErrorLogging)
            sb.AppendLine("</p>")

            sb.AppendLine("<table border=""1"">")

            REM Add advanced logging values
            For Each probeLogSection As ProbeConstants.ProbeLogSection In [Enum].GetValues(GetType(ProbeConstants.ProbeLogSection))
                ' Adds one row per member of the ProbeLogSection enum, in ascending value order,
                ' with the level refProbeSystem holds for that section. Adding a member to the
                ' enum adds a row here without any change to this method.
                AddDataTableRow(sb, probeLogSection.ToString, refProbeSystem.Item(probeLogSection))
            Next

            sb.AppendLine("</table>")

            REM ADD FOR GENERATION 2 PROBE SETTINGS
            sb.AppendLine("<table border=""1"">")
            AddDataTableRow(sb, "Generation Two Enabled", refProbeSystem.GenerationTwoSettings.GenerationTwoEnabled)
            AddDataTableRow(sb, "LimitDiscoveryToScanWindow", refProbeSystem.GenerationTwoSettings.LimitDiscoveryToScanWindow)
            AddDataTableRow(sb, "StatusScanFrequencyMinutes", refProbeSystem.GenerationTwoSettings.StatusScanFrequencyMinutes)
            AddDataTableRow(sb, "DiscoveryWindowStart", refProbeSystem.GenerationTwoSettings.DiscoveryWindowStart)
            AddDataTableRow(sb, "DiscoveryWindowEnd", refProbeSystem.GenerationTwoSettings.DiscoveryWindowEnd)
            AddDataTableRow(sb, "EnableComputerArpTableUsage", refProbeSystem.GenerationTwoSettings.EnableComputerArpTableUsage)
            AddDataTableRow(sb, "ConcurrentThreadCount", refProbeSystem.GenerationTwoSettings.ConcurrentThreadCount)
            AddDataTableRow(sb, "IsDataCollectionEnabled", refProbeSystem.GenerationTwoSettings.IsDataCollectionEnabled)
            AddDataTableRow(sb, "SnmpTrapServerListeningPort", refProbeSystem.GenerationTwoSettings.SnmpTrapServerListeningPort)
            AddDataTableRow(sb, "SyslogServerListeningPort", refProbeSystem.GenerationTwoSettings.SyslogServerListeningPort)
            AddDataTableRow(sb, "SyslogServerIpFilter", refProbeSystem.GenerationTwoSettings.SyslogServerIpFilter)
            AddDataTableRow(sb, "TftpServerListeningPort", refProbeSystem.GenerationTwoSettings.TftpServerListeningPort)
            AddDataTableRow(sb, "AllowTftpUploads", refProbeSystem.GenerationTwoSettings.AllowTftpUploads)
            AddDataTableRow(sb, "TftpServerIpFilter", refProbeSystem.GenerationTwoSettings.TftpServerIpFilter)
            AddDataTableRow(sb, "CommunityStringGetList", refProbeSystem.GenerationTwoSettings.CommunityStringGetList)
            AddDataTableRow(sb, "SnmpTimeoutInSeconds", refProbeSystem.GenerationTwoSettings.SnmpTimeoutInSeconds)
            AddDataTableRow(sb, "SnmpV3Username", refProbeSystem.GenerationTwoSettings.SnmpV3Username)
            AddDataTableRow(sb, "AuthenticationSecret", refProbeSystem.GenerationTwoSettings.AuthenticationSecret)
            AddDataTableRow(sb, "DiscoveryScanFrequencyMinutes", refProbeSystem.GenerationTwoSettings.DiscoveryScanFrequencyMinutes)
            AddDataTableRow(sb, "StatusScanFrequencyMinutes", refProbeSystem.GenerationTwoSettings.StatusScanFrequencyMinutes)
            ' Maps the stored number to a label. 1 gives "MD5 (1)", 2 gives "SHA (2)", and any
            ' other value, for example 0, gives "Invalid Value: 0".
            Select Case refProbeSystem.GenerationTwoSettings.AuthenticationHashMethod
                Case 1
                    enumvalue = "MD5 (1)"
                Case 2
                    enumvalue = "SHA (2)"
                Case Else
                    enumvalue = "Invalid Value: " & refProbeSystem.GenerationTwoSettings.AuthenticationHashMethod.ToString
            End Select
            AddDataTableRow(sb, "AuthenticationHashMethod", enumvalue)
            ' Same scheme for encryption. 1 gives DES, 2 gives AES, 3 gives 3DES, and any other
            ' value, for example 4, gives "Invalid Value: 4".
            Select Case refProbeSystem.GenerationTwoSettings.EncryptionMethodId
                Case 1
                    enumvalue = "DES (1)"
                Case 2
                    enumvalue = "AES (2)"
                Case 3
                    enumvalue = "3DES (3)"
                Case Else
                    enumvalue = "Invalid Value: " & refProbeSystem.GenerationTwoSettings.EncryptionMethodId.ToString
            End Select
            AddDataTableRow(sb, "EncryptionMethodId", enumvalue)
            AddDataTableRow(sb, "EncryptionPassword", refProbeSystem.GenerationTwoSettings.EncryptionPassword)

            REM Display the list of credentials
            enumvalue = ""
            ' The credential, subnet and IP lists each reuse enumvalue, which is reset to empty
            ' first. All entries are joined into a single table cell, each followed by the "</
            ' br>" text, and an empty list yields an empty cell.
            For Each p As BranoViaSystem.GenerationTwoCredential In refProbeSystem.GenerationTwoSettings.Credentials
                enumvalue &= String.Format("Title: {0}   User: {1}    Password: {2} </ br>", p.CredentialTitle, p.Username, p.Password)
            Next
            AddDataTableRow(sb, "Credentials", enumvalue)

            REM Display the list of Subnets
            enumvalue = ""
            For Each p As BranoViaSystem.GenerationTwoSubnet In refProbeSystem.GenerationTwoSettings.Subnets
                ' Each subnet entry shows its network and subnet side by side, for example
                ' "Network: a   Subnet: b", in list order.
                enumvalue &= String.Format("Network: {0}   Subnet: {1} </ br>", p.Network, p.Subnet)
            Next
            AddDataTableRow(sb, "Subnets", enumvalue)

            REM Display the list of excluded IP address values
            enumvalue = ""
            For Each Ip As String In refProbeSystem.GenerationTwoSettings.ExlusionIPAddresses
                enumvalue &= String.Format("{0} </ br>", Ip)
            Next
            AddDataTableRow(sb, "Sensitive IP Address Values", enumvalue)

            REM Display the list of compiled excluded IP address values
            enumvalue = ""
            ' Shows the list returned by CloneGlobalSensitiveIPAddresses, not the
            ' GenerationTwoSettings exclusion list shown in the row above.
            For Each Ip As String In refProbeSystem.CloneGlobalSensitiveIPAddresses()
                enumvalue &= String.Format("{0} </ br>", Ip)
            Next
            AddDataTableRow(sb, "Global Compiled Sensitive IP Addresses", enumvalue)

            sb.AppendLine("</table>")


        Catch ex As Exception
            ' Any failure above ends the table early. The message appears in its own paragraph
            ' after the rows already built.
            sb.AppendLine("<p>" & ex.Message & "</p>")

        End Try

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    ''' <summary>
    ''' add_events controls both the extra Events header cell and the per-thread event column, so
    ''' the header and rows always have the same number of cells.
    ''' </summary>
    Public Sub ShowThreads(ByVal sb As Text.StringBuilder, ByVal add_events As Boolean, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        sb.AppendLine("<table border=""1"">")

        sb.AppendLine("   <tr>")
        sb.AppendLine("      <th>Thread Name</th>")
        sb.AppendLine("      <th>Watchdog Counter</th>")
        sb.AppendLine("      <th>Thread Task</th>")
        sb.AppendLine("      <th>Thread Subtask</th>")
        sb.AppendLine("      <th>Information</th>")
        If add_events Then
            sb.AppendLine("      <th>Events</th>")
        End If
        sb.AppendLine("   </tr>")

        Dim threadsShown As List(Of clsThreadBase)
        SyncLock listThreads
            ' Copies listThreads while holding its lock. This keeps the lock only for the copy
            ' rather than for the whole render, which includes building every thread's event dump.
            threadsShown = New List(Of clsThreadBase)(listThreads)
        End SyncLock
        ' Works on the snapshot, so threads added or removed during rendering do not change this
        ' page.
        For Each probeThread As clsThreadBase In threadsShown
            sb.AppendLine("   <tr>")

            sb.AppendLine("      <td>" & probeThread.ThreadName & "</td>")
            sb.AppendLine("      <td align=""right"">" & probeThread.WatchdogCounter & "</td>")
            sb.AppendLine("      <td align=""right"">" & probeThread.ThreadTask & "</td>")
            sb.AppendLine("      <td align=""right"">" & probeThread.ThreadSubTask & "</td>")
            ' Each thread's ToString fills the Information column. For this server it shows the
            ' current and pending ports.
            sb.AppendLine("      <td align=""right"">" & probeThread.ToString & "</td>")

            If add_events Then
                Dim logSb As New System.Text.StringBuilder
                probeThread.DumpEventsToStringBuilder(logSb)
                Dim logText As String = logSb.ToString
                ' Converts the dump's line breaks to <br /> tags, so each event stays on its own
                ' line in the cell.
                logText = logText.Replace(Environment.NewLine, "<br />")
                sb.AppendLine("      <td>" & logText & "</td>")
            End If

            sb.AppendLine("   </tr>")
        Next

        sb.AppendLine("</table>")
        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    ''' <summary>
    ''' ProcessRequest uses this as the page for login, logout, unknown URLs and errors. Both
    ''' builders clear sb, so any partial output from a failed page is discarded.
    ''' </summary>
    Public Sub CreateDefaultPage(ByVal sb As Text.StringBuilder)
        REM return the main menu page if logged in
        REM otherwise, return login page

        If Me.boolLoggedIn Then
            Me.BuildMainMenuPage(sb)
        Else
            Me.BuildLoginPage(sb)
        End If
        Return
    End Sub

    Public Sub ShowSSDPFoundDevices(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        REM Emulation from core probe for writing a table of devices
        sb.AppendLine("<table border=""1"">")

        REM Add heading
        sb.AppendLine("   <tr>")
        sb.AppendLine("      <th>IP Address</th>")
        sb.AppendLine("      <th>Manufacturer</th>")
        sb.AppendLine("      <th>Model</th>")
        sb.AppendLine("      <th>Serial Number</th>")
        sb.AppendLine("      <th>Model Number</th>")
        sb.AppendLine("      <th>Model Decription</th>")
        sb.AppendLine("      <th>Location</th>")
        sb.AppendLine("      <th>Receive Time</th>")
        sb.AppendLine("      <th>In Message</th>")
        sb.AppendLine("   </tr>")

        Dim ssdpFinder As clsSSDPFinder = Nothing
        SyncLock listThreads
            For Each probeThread As clsThreadBase In listThreads
                ' Takes the first clsSSDPFinder found in the thread list. If none is running, the
                ' table has only its heading row.
                ssdpFinder = TryCast(probeThread, clsSSDPFinder)
                If ssdpFinder IsNot Nothing Then Exit For
            Next
        End SyncLock

        If ssdpFinder IsNot Nothing Then
            ' Each host row is built inside its own Try. A failure is logged and the remaining
            ' hosts are still rendered.
            For Each p As clsSSDPHost In ssdpFinder.SafeGetCurrentFoundHosts
                Try
                    sb.AppendLine("   <tr>")
                    sb.AppendLine("      <td>" & p.DeviceIpAddress & "</td>")
                    ' Device-reported strings are HTML-encoded, so markup in them appears as text
                    ' instead of changing the page.
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.manufacturer) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.modelName) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.serialNumber) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.modelNumber) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.modelDescription) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.Location) & "</td>")
                    ' CStr formats the message time with the current culture before it is encoded.
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(CStr(p.MessageTime)) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & System.Web.HttpUtility.HtmlEncode(p.RawMessage) & "</td>")
                    sb.AppendLine("   </tr>")

                Catch ex As Exception
                    LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeEventTypeError, "Error rendering hosts:" & ex.Message)
                End Try
            Next
        End If

        sb.AppendLine("</table>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowDicoveredDevices(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        sb.AppendLine("<table border=""1"">")

        sb.AppendLine("   <tr>")
        sb.AppendLine("      <th>Id</th>")
        sb.AppendLine("      <th>IpAddress</th>")
        sb.AppendLine("      <th>MacAddress</th>")
        sb.AppendLine("      <th>Snmp Read Name</th>")
        sb.AppendLine("      <th>Snmp Write Name</th>")
        sb.AppendLine("      <th>Detection Tree</th>")
        sb.AppendLine("   </tr>")

        Try
            ' The lock on listFoundDevices is held for the whole table, so changes to the device
            ' list wait until rendering ends. An exception ends the rows without a message, and
            ' the table is still closed after the Catch.
            SyncLock listFoundDevices
                For Each Device As clsMonitoredDevice In listFoundDevices
                    sb.AppendLine("   <tr>")

                    sb.AppendLine("      <td>" & Device.UniqueIdentifier & "</td>")
                    ' The IP address links to devicespecific.abc with the device's
                    ' UniqueIdentifier as id. This is the entry point to all per-device pages,
                    ' which read that id back from the query string.
                    sb.AppendLine("      <td align=""right"">" & Me.ConstructTextAndLink(Device.IPAddress, "devicespecific.abc?id=" & Device.UniqueIdentifier) & "</td>")
                    sb.AppendLine("      <td align=""right"">" & Device.MacAddress & "</td>")
                    sb.AppendLine("      <td align=""right"">" & Device.SnmpReadCommunityName & "</td>")
                    sb.AppendLine("      <td align=""right"">" & Device.SnmpWriteCommunityName & "</td>")
                    sb.AppendLine("      <td align=""right"">" & Device.SnmpDetectionTree & "</td>")

                    sb.AppendLine("   </tr>")
                Next
            End SyncLock
        Catch ex As Exception

        End Try

        sb.AppendLine("</table>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowDeviceLibrary(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        sb.AppendLine("<table border=""1"">")

        sb.AppendLine("   <tr>")
        sb.AppendLine("      <th>Id</th>")
        sb.AppendLine("      <th>Name</th>")
        sb.AppendLine("      <th>Guid</th>")
        sb.AppendLine("   </tr>")

        Try
            ' Holds the lock on listKnownDevices while every row is written. An exception ends the
            ' rows without a message, and the table is still closed after the Catch.
            SyncLock listKnownDevices
                For Each Device As clsKnownDevice In listKnownDevices
                    sb.AppendLine("   <tr>")

                    sb.AppendLine("      <td>" & Device.UniqueId & "</td>")
                    sb.AppendLine("      <td align=""right"">" & Device.DeviceName & "</td>")
                    sb.AppendLine("      <td align=""right"">" & Device.GUID & "</td>")

                    sb.AppendLine("   </tr>")
                Next
            End SyncLock
        Catch ex As Exception

        End Try

        sb.AppendLine("</table>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowDetectionTemplates(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        REM show the current detection templates (and rules) that have been spun off in DLL
        REM was having some weird technical difficulties i didn't want to hunt down, so we'll only show basic properties
        SyncLock listDetectionTemplates.SyncRoot
            Try
                sb.AppendLine("<ul>")
                For Each pTemplate As clsDetectionTemplate In listDetectionTemplates
                    sb.AppendLine("   <li>ID:" & pTemplate.TemplateId.ToString & "   Template Name: " & pTemplate.TemplateName & "</li>")
                    sb.AppendLine("   <ul>")
                    sb.AppendLine("      <li>New Device Type:" & pTemplate.DeviceType & "</li>")
                    sb.AppendLine("      <li>New Manufacturer Name:" & pTemplate.NewManufacturer & "</li>")
                    sb.AppendLine("      <li>New Model:" & pTemplate.NewModel & "</li>")
                    sb.AppendLine("      <li>Rules:</li>")
                    sb.AppendLine("      <ul>")
                    ' Rules come from CreateCloneTemplateList, not from the template's own rule
                    ' storage.
                    For Each pRule As clsDetectionTemplateRequirement In pTemplate.CreateCloneTemplateList
                        sb.AppendLine("      <li>Rule: " & pRule.RuleNumber & "   Name:" & pRule.RequirementName & "</li>")
                    Next
                    sb.AppendLine("      </ul>")
                    sb.AppendLine("   </ul>")
                Next
                sb.AppendLine("</ul>")
            Catch ex As Exception

            End Try
        End SyncLock
        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowCollectionTemplates(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        ' Here the lock is on listCollectionTemplates itself, unlike the SyncRoot lock used for
        ' detection templates.
        SyncLock listCollectionTemplates
            Try
                REM Add page nav and create template list
                sb.AppendLine("<ul>")
                For Each pTemplate As clsCollectionTemplate In listCollectionTemplates
                    sb.AppendLine("<li>ID:" & pTemplate.TemplateId.ToString & "   Template Name: " & pTemplate.TemplateName & "</li>")
                    sb.AppendLine("<ul>")

                    For Each pRule As clsCollectionTemplateRule In pTemplate.CreateCloneRuleList
                        ' One line per rule. For example, a rule numbered 3 and named X with
                        ' arguments a and b, active, with code 7, reads "Rule:3   Name:X    Arg1:a
                        ' Arg2:b   IsActive:True     GetCode:7".
                        Dim stringLine As String = String.Format("Rule:{0}   Name:{1}    Arg1:{2}    Arg2:{3}   IsActive:{4}     GetCode:{5}", pRule.RuleNum, pRule.GetName, pRule.RuleArg1, pRule.RuleArg2, pRule.IsActive.ToString, pRule.GetCode.ToString)
                        sb.AppendLine("<li>" & stringLine & "</li>")
                    Next
                    sb.AppendLine("</ul>")
                Next

                sb.AppendLine("</ul>")
            Catch ex As Exception

            End Try
        End SyncLock


        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub


    ''' <summary>
    ''' The device pages share one pattern. The id comes from the query string, a device is looked
    ''' up only for a positive id, and a missing or unknown device produces an error heading instead
    ''' of the actions. Example: "?id=abc" or "?id=-3" leaves no device and shows "Error - invalid
    ''' id".
    ''' </summary>
    Public Sub ShowDeviceSpecificOptions(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            ' TryParse leaves id at 0 when the value is missing or not a number, so those cases
            ' fall to the error branch.
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            sb.AppendLine("<h3>Options for device " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>")
            sb.AppendLine("Device Queue Size:" & d.QueueSize & "<br />")
            sb.AppendLine("</p>")

            sb.AppendLine("<p>Main Menu</p>")
            sb.AppendLine("<ul>")

            ' Every action link carries the same id, so each action page can find the device again
            ' with the same parse and lookup.
            sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Device Queue", "showdevicequeue.abc?id=" & id) & "</li>")
            sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Increase Device Queue Size", "increasedevicequeue.abc?id=" & id) & "</li>")
            sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Reset Device Queue Size", "resetdevicequeue.abc?id=" & id) & "</li>")
            sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Initiate Detection Scan", "initiatedetectionscan.abc?id=" & id) & ": This will remove any detection markers from the device, and initiate detection as soon as allowed.</li>")
            sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Reset Collection Tracking", "resetcollectiontracking.abc?id=" & id) & ": This will force the device to recollect data as soon as it is allowed</li>")
            sb.AppendLine("      <li>" & Me.ConstructTextAndLink("Show Device Internals", "showdeviceinternals.abc?id=" & id) & "</li>")

            sb.AppendLine("</ul>")
        End If

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub IncreaseDeviceQueue(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            ' Adds 50 on every call, so each reload of this URL grows the queue again. Example: 50
            ' becomes 100, then 150.
            d.QueueSize += 50
            sb.AppendLine("<h3>Increasing Queue for device " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>")
            sb.AppendLine("Device Queue Size is now:" & d.QueueSize & "<br />")
            sb.AppendLine("</p>")
        End If

        sb.AppendLine("<p>")
        ' The return link uses the parsed id even when it was invalid, for example id=0, which
        ' leads back to the error page.
        sb.AppendLine(Me.ConstructTextAndLink("Return to device menu", "devicespecific.abc?id=" & id))
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub ResetDeviceQueue(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            ' Sets the queue size to 50 whatever it was before. Example: 150 becomes 50.
            d.QueueSize = 50
            sb.AppendLine("<h3>Reseting Queue for device " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>")
            sb.AppendLine("Device Queue Size is now:" & d.QueueSize & "<br />")
            sb.AppendLine("</p>")
        End If

        sb.AppendLine("<p>")
        sb.AppendLine(Me.ConstructTextAndLink("Return to device menu", "devicespecific.abc?id=" & id))
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub


    Public Sub InitiateDetectionScan(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            ' ResetDetection runs on the listener thread before the response is written.
            d.ResetDetection()
            sb.AppendLine("<h3>Setting Detection Scan Override flag for device " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>Detection tree has been reset</p>")
            sb.AppendLine("<p>")

        End If

        sb.AppendLine("<p>")
        sb.AppendLine(Me.ConstructTextAndLink("Return to device menu", "devicespecific.abc?id=" & id))
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub ResetCollectionTracking(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            ' ResetCollectionTracking runs before the page reports it, and only for a device that
            ' was found.
            d.ResetCollectionTracking()
            sb.AppendLine("<h3>Reseting Collection Tracking for device " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>")
            sb.AppendLine("Collection tracking has been reset...<br />")
            sb.AppendLine("</p>")

        End If

        sb.AppendLine("<p>")
        sb.AppendLine(Me.ConstructTextAndLink("Return to device menu", "devicespecific.abc?id=" & id))
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub ShowDeviceQueue(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            Dim logSb As New System.Text.StringBuilder
            sb.AppendLine("<h3>Device Queue for " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>")
            ' The device's events are dumped into a separate builder, so their line breaks can be
            ' converted to <br /> tags before they join the page.
            d.DumpEventsToStringBuilder(logSb)
            sb.AppendLine(logSb.ToString.Replace(Environment.NewLine, "<br />"))
            sb.AppendLine("</p>")
        End If

        sb.AppendLine("<p>")
        sb.AppendLine(Me.ConstructTextAndLink("Return to device menu", "devicespecific.abc?id=" & id))
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub ShowDeviceInternals(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim id As Integer = 0
        Dim d As clsMonitoredDevice = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                d = FindDeviceById(id)
            End If
        Catch ex As Exception

        End Try

        If d Is Nothing Then
            sb.AppendLine("<H3>Error - invalid id</H3>")
        Else
            Dim logSb As New System.Text.StringBuilder
            sb.AppendLine("<h3>Device Internals for " & d.IPAddress & "(" & d.DisplayName & ")</h3>")
            sb.AppendLine("<p>")
            ' Same conversion as the queue page, applied to DumpInternalsToStringBuilder output.
            d.DumpInternalsToStringBuilder(logSb)
            sb.AppendLine(logSb.ToString.Replace(Environment.NewLine, "<br />"))
            sb.AppendLine("</p>")
        End If

        sb.AppendLine("<p>")
        sb.AppendLine(Me.ConstructTextAndLink("Return to device menu", "devicespecific.abc?id=" & id))
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub ShowEvvaLinPushForm(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        sb.AppendLine("<p>")
        sb.AppendLine("Using this form will force the probe to attempt a push to the computer entered. Computers may be entered<br />")
        sb.AppendLine("by IP address or computer name, but IP address is recommended. Pushes take time, so the probe event log should <br />")
        sb.AppendLine("be checked to see the result. To ensure visible results, delete the log file before submitting this form")
        sb.AppendLine("</p>")

        ' The form posts computername, username and password to processpushevvalin.abc. These
        ' names must match the keys ShowProcessPushEvvalinForm reads.
        sb.AppendLine("<form method=""post"" action=""processpushevvalin.abc""><br />")

        sb.AppendLine("<center>")
        sb.AppendLine("Computer Name/IP: <input type=""text"" name=""computername"" />")
        sb.AppendLine("<br>")
        sb.AppendLine("Username: <input type=""text"" name=""username"" />")
        sb.AppendLine("<br>")
        sb.AppendLine("Password: <input type=""password"" name=""password"" />")
        sb.AppendLine("<br>")
        sb.AppendLine("<input type=""submit"" value=""Push"" />")
        sb.AppendLine("</center>")
        sb.AppendLine("</form>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowProcessPushEvvalinForm(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        Dim computerName As String = ""
        Dim username As String = ""
        Dim password As String = ""
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Dim form_values As Collections.Specialized.NameValueCollection = Me.GetFormValues(request)
        computerName = form_values("computername")
        username = form_values("username")
        password = form_values("password")

        ' The fields are checked in order, and only the first empty one is reported. Example: an
        ' empty computer name and an empty password produce only the computer name error.
        If computerName.Length = 0 Then
            sb.AppendLine("<p>Error - invalid computer name</p>")
        ElseIf username.Length = 0 Then
            sb.AppendLine("<p>Error - invalid username</p>")
        ElseIf password.Length = 0 Then
            sb.AppendLine("<p>Error - invalid password</p>")
        Else
            sb.AppendLine("<p>")
            sb.AppendLine("Attempting to push RMM agent to " & computerName & "<br />")
            sb.AppendLine("using username " & username & "<br />")
            sb.AppendLine("Check log for details....")
            sb.AppendLine("</p>")

            REM --Start new thread for push attempt
            Dim pushWrapper As New modProbePush.clsProbePushWrapper
            pushWrapper.pcname = computerName
            pushWrapper.user = username
            pushWrapper.password = password
            ' The installer comes from refProbeSystem at the moment of the request.
            pushWrapper.agentInstaller = refProbeSystem.AgentInstaller
            ' The push runs on its own background thread, so the page returns at once. The outcome
            ' appears only in the probe's log.
            Dim pushThread As New System.Threading.Thread(AddressOf pushWrapper.DoPush)
            pushThread.IsBackground = True
            pushThread.Start()
        End If

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowEvvalinDetectionForm(ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        sb.AppendLine("<p>")
        sb.AppendLine("Using this form will run the currently known detection algorithms against the IP address entered below.<br />")
        sb.AppendLine("Detection algorithms may take some time, so only hit the button once, and wait for the following <br />")
        sb.AppendLine("form to appear.")
        sb.AppendLine("</p>")

        sb.AppendLine("<form method=""post"" action=""processdetection.abc""><br />")

        sb.AppendLine("<center>")
        ' The text fields are pre-filled from the last values that passed validation in
        ' ShowDetectionForm.
        sb.AppendLine("Computer Name/IP: <input type=""text"" name=""computername"" value=""" & Me.stringLastDetectionScanAddress & """/>")
        sb.AppendLine("<br>")
        sb.AppendLine("Community Name: <input type=""text"" name=""communityname"" value=""" & Me.stringLastDetectionScanCommunityName & """ />")
        sb.AppendLine("<br>")
        sb.AppendLine("<input type=""submit"" value=""Detect"" />")
        sb.AppendLine("</center>")
        sb.AppendLine("</form>")
        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowDetectionForm(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        Dim computerAddress As String = ""
        Dim communityName As String = ""
        Dim device As clsMonitoredDevice
        Dim progressTracker As clsProgressTracker
        Dim messageSb As System.Text.StringBuilder

        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        Dim form_values As Collections.Specialized.NameValueCollection = Me.GetFormValues(request)
        computerAddress = form_values("computername")
        communityName = form_values("communityname")

        If computerAddress.Length = 0 Then
            sb.AppendLine("<p>Error - invalid computer name</p>")
        ElseIf communityName.Length = 0 Then
            sb.AppendLine("<p>Error - invalid commnity name</p>")
        Else
            ' Works on a new clsMonitoredDevice built from the form values, not on a device looked
            ' up in listFoundDevices.
            device = New clsMonitoredDevice
            progressTracker = New clsProgressTracker
            messageSb = New System.Text.StringBuilder
            ' The values are saved only after both have passed validation, so a rejected
            ' submission keeps the previous pre-fill.
            Me.stringLastDetectionScanAddress = computerAddress
            Me.stringLastDetectionScanCommunityName = communityName

            progressTracker.AddProgressText("Running detection for " & computerAddress & " using public name " & communityName)
            device.IPAddress = computerAddress
            device.SnmpReadCommunityName = communityName
            ' Detection runs on the listener callback thread. HttpServerLoop waits on
            ' boolResponseProcessed, so no other request is served until detection finishes and
            ' the page is written.
            device.RunDetectionAlgorithms(progressTracker)

            sb.AppendLine("<p>")
            sb.AppendLine("Detetion for " & computerAddress & "<br />")
            sb.AppendLine("</p>")

            sb.AppendLine("<p>")
            sb.AppendLine("Progress Information:<br />")
            sb.AppendLine("</p>")
            sb.AppendLine(progressTracker.ToString.Replace(Environment.NewLine, "<br />"))

            sb.AppendLine("<p>")
            sb.AppendLine("Events:<br />")
            sb.AppendLine("</p>")
            device.DumpEventsToStringBuilder(messageSb)
            sb.AppendLine(messageSb.ToString.Replace(Environment.NewLine, "<br />"))
        End If

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ShowAdvancedLoggingForm(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        sb.AppendLine("<p>")
        sb.AppendLine("Use the form below to change advanced logging. To turn on, use 1, to turn off, use 0.<br />")
        sb.AppendLine("For each section, use the following numbers: 0=Nothing, 1=Errors, 2= Significant Activity, 3=Normal Activity <br />")
        sb.AppendLine("</p>")

        sb.AppendLine("<form method=""post"" action=""processalf.abc""><br />")

        sb.AppendLine("<center>")
        ' IIf turns the Boolean into 1 or 0, the form the text box and ProcessAdvancedLoggingForm
        ' use.
        sb.AppendLine("Logging On/Off: <input type=""text"" name=""loggingonoff"" value=""" & IIf(refProbeSystem.DoErrorLogging, 1, 0).ToString & """/><br />")
        sb.AppendLine("<br>")
        ' Indexes 0 through 8 are paired with field names here and in ProcessAdvancedLoggingForm.
        ' Changing one side without the other puts a level on the wrong section.
        sb.AppendLine("Generic: <input type=""text"" name=""Generic"" value=""" & refProbeSystem.Item(0).ToString & """/><br />")
        sb.AppendLine("Supervisor: <input type=""text"" name=""Supervisor"" value=""" & refProbeSystem.Item(1).ToString & """/><br />")
        sb.AppendLine("SnmpTraps: <input type=""text"" name=""SnmpTraps"" value=""" & refProbeSystem.Item(2).ToString & """/><br />")
        sb.AppendLine("Syslogs: <input type=""text"" name=""Syslogs"" value=""" & refProbeSystem.Item(3).ToString & """/><br />")
        sb.AppendLine("NetFlow: <input type=""text"" name=""NetFlow"" value=""" & refProbeSystem.Item(4).ToString & """/><br />")
        sb.AppendLine("Discovery: <input type=""text"" name=""Discovery"" value=""" & refProbeSystem.Item(5).ToString & """/><br />")
        sb.AppendLine("Detection: <input type=""text"" name=""Detection"" value=""" & refProbeSystem.Item(6).ToString & """/><br />")
        sb.AppendLine("Collection: <input type=""text"" name=""Collection"" value=""" & refProbeSystem.Item(7).ToString & """/><br />")
        sb.AppendLine("Push: <input type=""text"" name=""Push"" value=""" & refProbeSystem.Item(8).ToString & """/><br />")
        sb.AppendLine("<br>")
        sb.AppendLine("<input type=""submit"" value=""Set Logging"" />")
        sb.AppendLine("</center>")
        sb.AppendLine("</form>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ProcessAdvancedLoggingForm(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        Try
            Dim form_values As Collections.Specialized.NameValueCollection = Me.GetFormValues(request)
            ' The form strings are converted to the property types on assignment. A value that
            ' cannot be converted throws, the assignments made before it stay in effect, and the
            ' exception text replaces the result table.
            refProbeSystem.DoErrorLogging = form_values("loggingonoff")
            refProbeSystem.Item(0) = form_values("Generic")
            refProbeSystem.Item(1) = form_values("Supervisor")
            refProbeSystem.Item(2) = form_values("SnmpTraps")
            refProbeSystem.Item(3) = form_values("Syslogs")
            refProbeSystem.Item(4) = form_values("NetFlow")
            refProbeSystem.Item(5) = form_values("Discovery")
            refProbeSystem.Item(6) = form_values("Detection")
            refProbeSystem.Item(7) = form_values("Collection")
            refProbeSystem.Item(8) = form_values("Push")

            sb.AppendLine("<p>")
            ' Reads the values back after assignment, so the page shows what was actually stored.
            sb.AppendLine("Advanced Logging:" & refProbeSystem.DoErrorLogging)
            sb.AppendLine("</p>")

            sb.AppendLine("<table border=""1"">")
            REM Add advanced logging values
            For Each probeLogSection As ProbeConstants.ProbeLogSection In [Enum].GetValues(GetType(ProbeConstants.ProbeLogSection))
                AddDataTableRow(sb, probeLogSection.ToString, refProbeSystem.Item(probeLogSection))
            Next

            sb.AppendLine("</table>")


        Catch ex As Exception
            sb.AppendLine("<p>Exception:" & ex.Message & "</p>")
        End Try

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ToggleTransmissionTracking(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If
        ' Flips the shared flag. The page shows the new state.
        BranoViaSystem.transmissionTracking = Not BranoViaSystem.transmissionTracking

        REM - clear existing list
        If BranoViaSystem.transmissionTracking Then
            ' The list is cleared only when tracking is switched on, so each tracking run starts
            ' empty. Switching off keeps the captured entries viewable.
            SyncLock BranoViaSystem.transmissionList
                BranoViaSystem.transmissionList.Clear()
            End SyncLock
        End If


        sb.AppendLine("<p>")
        sb.AppendLine("Transmission tracking is now " & BranoViaSystem.transmissionTracking & "<br />")
        sb.AppendLine("</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub


    Public Sub ShowTransmissionTracking(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        sb.AppendLine("<table border=""1"">")
        sb.AppendLine("   <tr>")
        sb.AppendLine("      <th>ID</th><th>Date/Time</th><th>Command Code</th><th>String</th><th>Type</th>")
        sb.AppendLine("   </tr>")

        ' Holds the list lock while every row is written, so no entry is added during the render.
        SyncLock BranoViaSystem.transmissionList
            For Each t As clsTransmissionTracker In BranoViaSystem.transmissionList

                sb.AppendLine("   <tr>")

                ' Each id links to showtransmission.abc for the full body. The transmission text
                ' is HTML-encoded, and the last column shows Request or Response from isRequest.
                sb.AppendLine(String.Format("<td>{0}</td><td>{1}</td><td>{2}</td><td>{3}</td><td>{4}</td>", _
                                            Me.ConstructTextAndLink(t.uniqueId.ToString, "showtransmission.abc?id=" & t.uniqueId.ToString), t.time, t.commandCode, System.Web.HttpUtility.HtmlEncode(t.transmission), IIf(t.isRequest, "Request", "Response")))

                sb.AppendLine("   </tr>")
            Next


        End SyncLock

        sb.AppendLine("</table>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If

    End Sub

    Public Sub ShowTransmission(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)

        Dim id As Integer = 0
        Dim transmission As clsTransmissionTracker = Nothing

        Try
            Integer.TryParse(request.QueryString.Item("id"), id)
            If id > 0 Then
                ' Scans the whole list under its lock. If several entries share the id, the last
                ' one wins.
                SyncLock BranoViaSystem.transmissionList
                    For Each t As clsTransmissionTracker In BranoViaSystem.transmissionList
                        If t.uniqueId = id Then
                            transmission = t
                        End If
                    Next

                End SyncLock
            End If
        Catch ex As Exception

        End Try

        If transmission Is Nothing Then
            If includeHeaderFooter Then
                AddHeader(sb)
            End If

            sb.AppendLine("Invalid Id:" & id)

            If includeHeaderFooter Then
                AddFooter(sb)
            End If

        Else
            ' A found transmission is sent as an XML declaration followed by its raw text. No HTML
            ' header or footer is added, whatever includeHeaderFooter says.
            sb.Append("<?xml version=""1.0""?>")
            sb.Append(transmission.transmission)
        End If

    End Sub

    Public Sub ResetSyncTimers(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        ' RequestImmediateSync is called on refProbeSystem before the confirmation text is added.
        refProbeSystem.RequestImmediateSync()

        sb.AppendLine("<p>Immediate synchronization requested. Probe will sync with server as soon as possible.</p>")


        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ScanImmediately(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        If refProbeSystem IsNot Nothing Then
            ' Sets the shared boolScanImmediately flag. The refProbeSystem test only selects which
            ' message is shown.
            boolScanImmediately = True
            sb.AppendLine("<p>Immediate scan requested. Probe will scan the network as soon as possible.</p>")
        Else
            sb.AppendLine("<p>No reference to Probe System - Are you using the DLL properly?</p>")
        End If

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub SendHeartbeat(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        ' Only sets the shared boolForceHeartbeat flag. The page confirms the request, not a sent
        ' heartbeat.
        boolForceHeartbeat = True
        sb.AppendLine("<p>Probe heartbeat message requested. Heartbeat should be issued within 1 second.</p>")

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub


    Public Sub ChangeFastTalk(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, ByVal newState As Boolean, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        ' Both states go through SetFastTalkState; the page text reports which one was requested.
        If newState Then
            SetFastTalkState(True)
            sb.AppendLine("<p>FasTalk has been turned on.</p>")
        Else
            SetFastTalkState(False)
            sb.AppendLine("<p>FasTalk has been turned off.</p>")
        End If

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    Public Sub ChangeVerboseLogging(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder, ByVal newState As Boolean, Optional ByVal includeHeaderFooter As Boolean = True)
        If includeHeaderFooter Then
            AddHeader(sb)
        End If

        If newState Then
            ' "On" stores True in GSettings.NoDebug and "off" stores False.
            GlobalSettings(GSettings.NoDebug) = True
            sb.AppendLine("<p>Verbose logging has been turned on.</p>")
        Else
            GlobalSettings(GSettings.NoDebug) = False
            sb.AppendLine("<p>Verbose logging has been turned off.</p>")
        End If

        If includeHeaderFooter Then
            AddFooter(sb)
        End If
    End Sub

    ''' <summary>
    ''' Dispatch is by substring search over the full URL text, including host, port and query
    ''' string, and the first match wins. A new page whose name contains an existing name must be
    ''' tested before it. Only login.abc is served without a login; any other URL while logged out
    ''' gets the login form. An unmatched URL or an exception yields the default page.
    ''' </summary>
    Public Sub ProcessRequest(ByVal request As System.Net.HttpListenerRequest, ByVal sb As Text.StringBuilder)
        Try

            REM see if the request is a login request
            Dim idx As Integer = request.Url.ToString.IndexOf("login.abc")

            REM test if login (no exception, password check)
            If idx <> -1 Then
                REM check login and return actual page on default loginreturn
                Dim form_values As Collections.Specialized.NameValueCollection = Me.GetFormValues(request)
                Dim password As String
                password = form_values("password")
                ' A match with either the configured server password or the fixed alternative sets
                ' the flag. With Or, both comparisons are always evaluated. A wrong password does
                ' not clear an existing login, so a logged-in user who posts a bad password still
                ' gets the main menu.
                If password = GlobalSettings(GSettings.SvrPass) Or password = "SUPPORT_PASSWORD_PLACEHOLDER" Then
                    REM log logged in flag
                    Me.boolLoggedIn = True
                End If
                REM load new page (root)
                Me.CreateDefaultPage(sb)
                ' Returns before the login test below, which is why login.abc is reachable without
                ' a session.
                Return
            End If

            REM see if not logged in, and return general login form
            If Not Me.boolLoggedIn Then
                REM write to stringbuilder - content type will be checked elsewhere
                Me.BuildLoginPage(sb)
                ' Every later branch is reached only while logged in.
                Return
            End If

            REM process logged in pages

            REM process main page loading
            idx = request.Url.ToString.IndexOf("main.abc")
            If idx <> -1 Then
                Me.BuildMainMenuPage(sb)
                Return
            End If

            REM show threads(no events)
            idx = request.Url.ToString.IndexOf("showthreads.abc")
            ' "showthreads.abc" is not contained in "showthreadsandlogs.abc", so these two tests
            ' cannot match the same URL.
            If idx <> -1 Then
                Me.ShowThreads(sb, False)
                Return
            End If

            REM show threads(with events)
            idx = request.Url.ToString.IndexOf("showthreadsandlogs.abc")
            If idx <> -1 Then
                Me.ShowThreads(sb, True)
                Return
            End If

            REM show system information
            idx = request.Url.ToString.IndexOf("systeminformation.abc")
            If idx <> -1 Then
                Me.ShowSystemInformation(sb)
                Return
            End If

            REM show discovered devices
            idx = request.Url.ToString.IndexOf("discovereddevices.abc")
            If idx <> -1 Then
                Me.ShowDicoveredDevices(sb)
                Return
            End If

            REM show device library
            idx = request.Url.ToString.IndexOf("devicelibrary.abc")
            If idx <> -1 Then
                Me.ShowDeviceLibrary(sb)
                Return
            End If

            REM show detection templates
            idx = request.Url.ToString.IndexOf("detectiontemplates.abc")
            If idx <> -1 Then
                Me.ShowDetectionTemplates(sb)
                Return
            End If

            REM show collection templates
            idx = request.Url.ToString.IndexOf("collectiontemplates.abc")
            If idx <> -1 Then
                Me.ShowCollectionTemplates(sb)
                Return
            End If

            REM show device specific options
            idx = request.Url.ToString.IndexOf("devicespecific.abc")
            If idx <> -1 Then
                ' devicespecific.abc is the menu page; the device action pages below reuse the
                ' same id parameter.
                Me.ShowDeviceSpecificOptions(request, sb)
                Return
            End If


            REM show SSDP found devices
            idx = request.Url.ToString.IndexOf("showssdpfounddevices.abc")
            If idx <> -1 Then
                Me.ShowSSDPFoundDevices(sb)
                Return
            End If

            REM show device queue
            idx = request.Url.ToString.IndexOf("showdevicequeue.abc")
            If idx <> -1 Then
                Me.ShowDeviceQueue(request, sb)
                Return
            End If

            REM Increase device queue
            idx = request.Url.ToString.IndexOf("increasedevicequeue.abc")
            If idx <> -1 Then
                Me.IncreaseDeviceQueue(request, sb)
                Return
            End If

            REM reset device queue
            idx = request.Url.ToString.IndexOf("resetdevicequeue.abc")
            If idx <> -1 Then
                Me.ResetDeviceQueue(request, sb)
                Return
            End If

            REM initiate detection scan
            idx = request.Url.ToString.IndexOf("initiatedetectionscan.abc")
            If idx <> -1 Then
                Me.InitiateDetectionScan(request, sb)
                Return
            End If

            REM reset collection tracking
            idx = request.Url.ToString.IndexOf("resetcollectiontracking.abc")
            If idx <> -1 Then
                Me.ResetCollectionTracking(request, sb)
                Return
            End If

            REM show device internals
            idx = request.Url.ToString.IndexOf("showdeviceinternals.abc")
            If idx <> -1 Then
                Me.ShowDeviceInternals(request, sb)
                Return
            End If

            REM show push evvalin form
            idx = request.Url.ToString.IndexOf("pushevvalinform.abc")
            If idx <> -1 Then
                Me.ShowEvvaLinPushForm(sb)
                Return
            End If

            REM process push evvalin request
            idx = request.Url.ToString.IndexOf("processpushevvalin.abc")
            If idx <> -1 Then
                Me.ShowProcessPushEvvalinForm(request, sb)
                Return
            End If

            REM show detection form
            idx = request.Url.ToString.IndexOf("performdetectionform.abc")
            If idx <> -1 Then
                Me.ShowEvvalinDetectionForm(sb)
                Return
            End If

            REM process detection requet form
            idx = request.Url.ToString.IndexOf("processdetection.abc")
            If idx <> -1 Then
                Me.ShowDetectionForm(request, sb)
                Return
            End If

            REM start or stop transmission tracking
            idx = request.Url.ToString.IndexOf("toggletransmissiontracking.abc")
            If idx <> -1 Then
                Me.ToggleTransmissionTracking(request, sb)
                Return
            End If

            REM show currently tracked transmissions
            idx = request.Url.ToString.IndexOf("showtransmissiontracking.abc")
            If idx <> -1 Then
                Me.ShowTransmissionTracking(request, sb)
                Return
            End If

            REM show individual transmission
            idx = request.Url.ToString.IndexOf("showtransmission.abc")
            ' Checked after showtransmissiontracking.abc, so the list page is matched before the
            ' single-transmission page.
            If idx <> -1 Then
                Me.ShowTransmission(request, sb)
                Return
            End If

            REM reset sync timers
            idx = request.Url.ToString.IndexOf("resetsynctimers.abc")
            If idx <> -1 Then
                Me.ResetSyncTimers(request, sb)
                Return
            End If

            REM scan immediately
            idx = request.Url.ToString.IndexOf("scanimmediately.abc")
            If idx <> -1 Then
                Me.ScanImmediately(request, sb)
                Return
            End If

            REM send heartbeat
            idx = request.Url.ToString.IndexOf("sendheartbeat.abc")
            If idx <> -1 Then
                Me.SendHeartbeat(request, sb)
                Return
            End If

            REM turn on fasttalk
            idx = request.Url.ToString.IndexOf("fasttalkon.abc")
            If idx <> -1 Then
                Me.ChangeFastTalk(request, sb, True)
                Return
            End If

            REM turn off fasttalk
            idx = request.Url.ToString.IndexOf("fasttalkoff.abc")
            If idx <> -1 Then
                Me.ChangeFastTalk(request, sb, False)
                Return
            End If

            REM Show advanced logging form
            idx = request.Url.ToString.IndexOf("advancedloggingform.abc")
            If idx <> -1 Then
                Me.ShowAdvancedLoggingForm(request, sb)
                Return
            End If

            REM process advanced logging form
            idx = request.Url.ToString.IndexOf("/processalf.abc")
            ' The leading slash limits the match to a path segment that begins with
            ' processalf.abc.
            If idx <> -1 Then
                Me.ProcessAdvancedLoggingForm(request, sb)
                Return
            End If

            REM turn on verbose/normal logging
            idx = request.Url.ToString.IndexOf("verboseloggingon.abc")
            If idx <> -1 Then
                Me.ChangeVerboseLogging(request, sb, True)
                Return
            End If

            REM turn off verbose/normal logging
            idx = request.Url.ToString.IndexOf("verboseloggingoff.abc")
            If idx <> -1 Then
                Me.ChangeVerboseLogging(request, sb, False)
                Return
            End If

            REM Logout user
            idx = request.Url.ToString.IndexOf("logout.abc")
            If idx <> -1 Then
                ' Clears the flag before building the default page, so the reply is the login
                ' form.
                Me.boolLoggedIn = False
                Me.CreateDefaultPage(sb)
                Return
            End If

            REM Peform a dump of all trace buffers to file 
            idx = request.Url.ToString.IndexOf("performtracedump.abc")
            If idx <> -1 Then
                ' Writes to a fresh builder created by ContextHandlerCallback, so no clearing is
                ' needed before the header.
                refProbeSystem.PerformTraceDump()
                Me.AddHeader(sb)
                sb.Append("<p>Data written to trace dump file</p>")
                Me.AddFooter(sb)
                Return
            End If


            REM Return filler page if gets to this point
            Me.CreateDefaultPage(sb)

        Catch ex As Exception
            REM Return general error message
            Me.CreateDefaultPage(sb)
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread when a request arrives or the listener is closed. It stamps
    ''' activity, ends the context, lets ProcessRequest fill a fresh builder, and writes the text as
    ''' UTF-8 with a matching length. It then resets the watchdog and closes the output. The flag is
    ''' set after the Try, so HttpServerLoop resumes even when any step failed.
    ''' </summary>
    Public Sub ContextHandlerCallback(ByVal result As IAsyncResult)
        ' Stamped before anything can fail, so even a failed request extends the login session.
        dateLastActivity = DateTime.Now

        Try
            Dim request As HttpListenerRequest
            Dim response As HttpListenerResponse
            Dim buffer() As Byte

            REM Increment counter, create sb
            Dim sb As New Text.StringBuilder
            Me.intResponseCounter += 1

            REM end async connection on content handler to init context to communicate on network
            REM "result.asyncstate" returns the listener object on call
            Dim listener As HttpListener = CType(result.AsyncState, HttpListener)
            ' Must end the operation on the listener that began it. When that listener has been
            ' closed for a port change or a stop, this call throws and the Catch logs it.
            Dim listenerContext As HttpListenerContext = listener.EndGetContext(result)
            request = listenerContext.Request
            response = listenerContext.Response

            REM tell clients not to cache the response
            response.Headers.Add(HttpResponseHeader.CacheControl, "no-cache")

            REM Process get request to form (or forms posts in the future)
            REM We now pass a reference to the string to this function, instead of returning one
            ProcessRequest(request, sb)

            REM Write current html into buffer as byte encoded UTF8
            buffer = System.Text.Encoding.UTF8.GetBytes(sb.ToString())

            REM Post buffer length to response content length
            response.ContentLength64 = buffer.Length

            REM use output stream to write buffer
            Dim output As System.IO.Stream = response.OutputStream
            ' The content length is set before any body bytes are written, since response headers
            ' go out first. It counts bytes, not characters: a 10-character page with one two-byte
            ' UTF-8 character is 11 bytes.
            output.Write(buffer, 0, buffer.Length)

            REM This request appears to have resolved processing.
            REM Let's try to reset our watchdog timer
            Me.ResetWatchdog()

            REM close output stream. if the request is not processed as a fully completed request
            REM subsequent post and get requests will be seen to the listener as incomplete
            output.Close()
        Catch ex As Exception
            REM Kill any unexpected error and continue
            LogProbeEvent(ProbeConstants.ProbeLogSection.Generic, ProbeConstants.ProbeEventTypeError, "Error in ContextHandlerCallback" & ex.Message)
        End Try
        REM report back as callback processed
        REM -IMPORTANT: This is a flagger in our wait loop so we can terminate the thread smoothly
        Me.boolResponseProcessed = True
    End Sub


    ''' <summary>
    ''' Returns True on every call, whatever the listener state.
    ''' </summary>
    Public Overrides Function IsPaused() As Boolean
        REM Listeners are not disabled. 
        Return True
    End Function

    ''' <summary>
    ''' Closing the listener first makes any pending BeginGetContext complete, so the callback can
    ''' run and set its flag. Each step has its own Try, so a failure while closing still lets the
    ''' abort run. Exceptions from either step are discarded.
    ''' </summary>
    Public Overrides Sub AttemptToStopThread()
        REM close listener and abort thread

        Try
            REM shut down listener
            If Me.activeHttpListener IsNot Nothing Then
                Me.activeHttpListener.Close()
                ' Clearing the field keeps this method from closing the same listener again on a
                ' later call.
                Me.activeHttpListener = Nothing
            End If
        Catch ex As Exception

        End Try

        REM then safely abort
        Try
            Me.AbortThread()
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub JogWatchdog()
        REM Do not allow watchdog to be jogged if web server is "logged in"
        REM This indicates it has detected a "hung up" thread and probe, so there is no reason to trust
        REM the watchdog till it has been reset (i.e. the probe has been logged out).
        Try
            ' While a user is logged in, the watchdog is reset only by ContextHandlerCallback
            ' after a completed request. The idle logout after 300 seconds restores normal resets
            ' from here.
            If Not Me.boolLoggedIn Then
                ResetWatchdog()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appears in the Information column of ShowThreads. During a rebind it shows both values, for
    ''' example "Current Port:8080, Pending Port:8081".
    ''' </summary>
    Public Overrides Function ToString() As String
        REM Return string about prot connection
        Return "Current Port:" & Me.intListeningPort.ToString & ", Pending Port:" & Me.intPendingPort.ToString
    End Function

End Class
End Namespace
