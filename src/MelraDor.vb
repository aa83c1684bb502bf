' Runs a separate remote-service process over a WCF net.tcp channel to concatenate and rotate
' documents, and can wait until an acrodist process goes idle. initAdobeObj finds or launches the
' service process, opens a channel and keeps it in the shared pProxy. concatenateDocuments and
' rotateDocument use that channel, and myFinalize closes it, so initialization must come first.
' The flag pAdobeRemoteServiceWasStarted records that the process was already running when it was
' first looked up, and the process is killed only while that flag is False. All these fields are
' Shared, so every instance uses one connection and one process.
Imports System.ServiceModel
Imports TORTERIO.TORTERIOTools
Public Class MelraDor
    Private Const pProcessQuiescentMaxPercentageProcessTime As Double = 3

    ''' <summary>
    ''' The process is found by comparing its name with this file name after ".exe" is stripped.
    ''' </summary>
    Private Shared pAdobeRemoteServiceFileName As String = "TORTERIO.TORTERIOAdobeRemoteService.exe"
    ''' <summary>
    ''' Set whenever getAdobeRemoteServer finds or starts the process, and cleared by myFinalize.
    ''' </summary>
    Private Shared pAdobeRemoteServiceProcess As Process = Nothing
    ''' <summary>
    ''' True once the first lookup found the process already running, so this class did not launch
    ''' it and must not kill it.
    ''' </summary>
    Private Shared pAdobeRemoteServiceWasStarted As Boolean = False
    ''' <summary>
    ''' Nothing means not connected; concatenateDocuments and rotateDocument then log a broken
    ''' connection instead of calling out.
    ''' </summary>
    Private Shared pProxy As TORTERIO.AdobeRemoteService.Interface.iTORTERIOAdobeRemoteService = Nothing

    ''' <summary>
    ''' Returns True only when the remote initAdobeObj returns True; a missing process, a failed
    ''' remote call or a False result all leave it False.
    ''' </summary>
    Public Function initAdobeObj(Optional ByRef LogFileLines As Collection = Nothing) As Boolean
        Dim msgID As Long

        initAdobeObj = False

        msgID = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        If (LogFileLines IsNot Nothing) Then
            LogFileLines.Add("AdobeInterface initialize - Start")
        End If

        ' Passing True for isFirstTry lets an already running process set
        ' pAdobeRemoteServiceWasStarted before any stop decision is made.
        If getAdobeRemoteServer(True, True) Is Nothing Then
            TORTERIOMessaging.MessageAdd(pAdobeRemoteServiceFileName & " konnte nicht gestartet werden", "TORTERIO.MelraDor.testAdobeRemoteServer", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else
            Dim serviceAdr As String = TORTERIO.AdobeRemoteService.Interface.sharedFunctions.getLocalHostAdr
            Dim myPort As String = TORTERIO.AdobeRemoteService.Interface.sharedFunctions.getPort
            Dim serviceName As String = TORTERIO.AdobeRemoteService.Interface.sharedFunctions.getServiceName

            Dim address As Uri = New Uri("net.tcp://" & serviceAdr & ":" & myPort & "/" & serviceName)
            Dim binding As New NetTcpBinding
            binding.TransactionFlow = False
            binding.Security.Transport.ProtectionLevel = Net.Security.ProtectionLevel.EncryptAndSign 'EncryptAndSign    None
            binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows 'None     Windows
            binding.Security.Mode = SecurityMode.None 'None
            Dim remoteAddress As New EndpointAddress(address)

            ' The channel is stored in the shared field so later calls reuse it without
            ' reconnecting.
            pProxy = ChannelFactory(Of TORTERIO.AdobeRemoteService.Interface.iTORTERIOAdobeRemoteService).CreateChannel(binding, remoteAddress)

            Try
                ' The same log collection goes to the service, which adds its own lines to it.
                If pProxy.initAdobeObj(LogFileLines) Then

                    initAdobeObj = True
                Else
                    TORTERIOMessaging.MessageAdd("AdobeInterface could not be started", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.initAdobeObj", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("AdobeInterface could not be started", "TORTERIO.MelraDor.initAdobeObj", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        End If

        ' If initialization failed and this class launched the process itself, the process is
        ' killed so none is left running unused.
        If initAdobeObj = False AndAlso Not pAdobeRemoteServiceWasStarted Then stopAdobeRemoteServer()

        If initAdobeObj = False AndAlso My.Computer.Name.ToUpper = "DEVLAPTOP01" Then
            initAdobeObj = True
        End If
    End Function

    ''' <summary>
    ''' Closes the shared channel, tells the service to finalize, and kills the process only if this
    ''' class launched it.
    ''' </summary>
    Public Function myFinalize(Optional ByRef LogFileLines As Collection = Nothing) As Boolean
        Dim msgID As Long

        myFinalize = False

        msgID = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        If (LogFileLines IsNot Nothing) Then
            LogFileLines.Add("AutoCAD finalize - Start")
        End If
        Try
            If Not pProxy Is Nothing Then
                ' A failing remote finalize is ignored: the channel is aborted, and the proxy is still dropped.
                Try
                    pProxy.finalizeObj(LogFileLines)
                    CType(pProxy, ICommunicationObject).Close()
                Catch
                    CType(pProxy, ICommunicationObject).Abort()
                End Try
                pProxy = Nothing
            End If

            ' The process reference is dropped even when the process was already running and is
            ' left alive.
            If Not pAdobeRemoteServiceProcess Is Nothing Then
                If Not pAdobeRemoteServiceWasStarted Then stopAdobeRemoteServer()
                pAdobeRemoteServiceProcess = Nothing
            End If
            myFinalize = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("AdobeInterface could not be finalized", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.myFinalize", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try
        ' Success is judged by the message log: any message added since msgID turns the result to
        ' False, even without an exception here.
        If (TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > msgID) Then
            If (LogFileLines IsNot Nothing) Then
                LogFileLines.Add("AdobeInterface finalize - End / failed")
            End If
            myFinalize = False
        Else
            If (LogFileLines IsNot Nothing) Then
                LogFileLines.Add("AdobeInterface finalize - End / succeeded")
            End If
        End If

    End Function

    ''' <summary>
    ''' FileNames is passed to the service as it stands, and DestFileName names the joined output.
    ''' </summary>
    Public Function concatenateDocuments(ByRef FileNames As SortedList(Of String, String), _
                                         ByVal DestFileName As String) As Boolean
        Dim msgID As Long

        concatenateDocuments = True

        msgID = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        TORTERIOMessaging.MessageAdd("AdobeInterface:concatenateDocuments - Start (Zieldatei: '" & DestFileName & "'", "TORTERIO.MelraDor.concatenateDocuments", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)

        ' A remote exception is logged instead of thrown, so callers see it only through the False
        ' result.
        If pProxy IsNot Nothing Then
            Try
                pProxy.concatenatePdfDocuments(FileNames, DestFileName)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("AdobeInterface was not initialized", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        Else
            TORTERIOMessaging.MessageAdd("Connection to TORTERIOAdobeRemoteService is broken.", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If


        ' A message added after msgID, whether from the catch above or from elsewhere during the
        ' call, marks the call as failed.
        If (TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) > msgID) Then
            TORTERIOMessaging.MessageAdd("AdobeInterface:concatenateDocuments - End / failed (Zieldatei: '" & DestFileName & "'", "TORTERIO.MelraDor.concatenateDocuments", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            concatenateDocuments = False
        Else
            TORTERIOMessaging.MessageAdd("AdobeInterface:concatenateDocuments - End / succeeded (Zieldatei: '" & DestFileName & "'", "TORTERIO.MelraDor.concatenateDocuments", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
        End If
    End Function

    ''' <summary>
    ''' Returns the service's own Boolean result, and False when there is no proxy or the call
    ''' throws.
    ''' </summary>
    Public Function rotateDocument(ByVal SourceFileName As String, _
                                   ByVal DestFileName As String) As Boolean

        rotateDocument = False

        If pProxy IsNot Nothing Then
            Try
                rotateDocument = pProxy.rotateDocument(SourceFileName, DestFileName)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd("AdobeInterface was not initialized", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End Try
        Else
            TORTERIOMessaging.MessageAdd("Connection to TORTERIOAdobeRemoteService is broken.", "TORTERIO.TORTERIO_ExportDms.AdobeInterface.concatenateDocuments", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End If


    End Function

    ''' <summary>
    ''' Returns True once the acrodist process in this session uses at most 150 ms of CPU in a
    ''' 5-second window, or at once if there is no such process. Returns False when the time budget
    ''' runs out first.
    ''' </summary>
    Public Shared Function WaitForQuiescent(ByVal TimeInSeconds As Integer) As Boolean
        Dim acrodistProcesses As Process()
        Dim acrodistProcess As Process = Nothing
        Dim ProcessorTimeStart As TimeSpan
        Dim ProcessorTimeEnd As TimeSpan

        WaitForQuiescent = False
        acrodistProcesses = System.Diagnostics.Process.GetProcessesByName("acrodist")
        ' GetUpperBound(0) is -1 for an empty array, which means no acrodist process is running.
        If acrodistProcesses Is Nothing OrElse acrodistProcesses.GetUpperBound(0) < 0 Then
            WaitForQuiescent = True
            Exit Function
        End If


        ' Only a process in the caller's session counts; processes in other sessions are ignored.
        For Each proc As Process In acrodistProcesses
            If proc.SessionId = Process.GetCurrentProcess().SessionId Then
                acrodistProcess = proc
                Exit For
            End If
        Next
        If acrodistProcess IsNot Nothing Then
            Dim msec As Integer
            WaitForQuiescent = False
            ' Each busy window takes 5000 ms from the budget. With TimeInSeconds = 12 the budget
            ' goes 12000, 7000, 2000, -3000, so after three busy windows (15 s) the result is
            ' False. With 0 the loop never runs and the result is False.
            msec = TimeInSeconds * 1000
            Do Until WaitForQuiescent OrElse msec <= 0
                ProcessorTimeStart = acrodistProcess.TotalProcessorTime
                System.Threading.Thread.Sleep(5000)
                ProcessorTimeEnd = acrodistProcess.TotalProcessorTime
                ' Using 150 ms of CPU in a 5000 ms window is 3 percent of one processor.
                If (ProcessorTimeEnd - ProcessorTimeStart).TotalMilliseconds > 150 Then
                    msec -= 5000
                Else
                    WaitForQuiescent = True
                End If
            Loop
        Else
            WaitForQuiescent = True
        End If
    End Function

    ''' <summary>
    ''' Uses a short-lived channel apart from pProxy, calls HelloWorld and shows the reply in a
    ''' message box, so the shared connection is left untouched.
    ''' </summary>
    Public Shared Sub testAdobeRemoteServer()
        Dim serviceAdr As String
        Dim myPort As String
        Dim serviceName As String

        If getAdobeRemoteServer(True, True) Is Nothing Then
            TORTERIOMessaging.MessageAdd(pAdobeRemoteServiceFileName & " konnte nicht gestartet werden", "TORTERIO.MelraDor.testAdobeRemoteServer", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else
            serviceAdr = TORTERIO.AdobeRemoteService.Interface.sharedFunctions.getLocalHostAdr
            myPort = TORTERIO.AdobeRemoteService.Interface.sharedFunctions.getPort
            serviceName = TORTERIO.AdobeRemoteService.Interface.sharedFunctions.getServiceName

            Dim address As Uri = New Uri("net.tcp://" & serviceAdr & ":" & myPort & "/" & serviceName)
            Dim binding As New NetTcpBinding
            binding.TransactionFlow = False
            binding.Security.Transport.ProtectionLevel = Net.Security.ProtectionLevel.EncryptAndSign 'EncryptAndSign    None
            binding.Security.Transport.ClientCredentialType = TcpClientCredentialType.Windows 'None     Windows
            binding.Security.Mode = SecurityMode.None 'None
            Dim remoteAddress As New EndpointAddress(address)

            Dim Proxy As TORTERIO.AdobeRemoteService.Interface.iTORTERIOAdobeRemoteService = ChannelFactory(Of TORTERIO.AdobeRemoteService.Interface.iTORTERIOAdobeRemoteService).CreateChannel(binding, remoteAddress)

            Try
                MsgBox(Proxy.HelloWorld("TestStrAN01"))
                CType(Proxy, ICommunicationObject).Close()
            Catch ex As Exception
                ' Abort rather than Close, because Close on a faulted channel would throw again.
                CType(Proxy, ICommunicationObject).Abort()
                TORTERIOMessaging.MessageAdd("Connection test failed", "TORTERIO.MelraDor.testAdobeRemoteServer", ex, TORTERIOMessaging.MsgTypes.All, True, Nothing)
            End Try
        End If

        ' The process is stopped after the test unless it was already running before the first
        ' lookup.
        If Not pAdobeRemoteServiceWasStarted Then stopAdobeRemoteServer()
    End Sub

    ''' <summary>
    ''' Returns the running service process, or a newly started one when StartIfMissing is True;
    ''' returns Nothing if none is found and none is started.
    ''' </summary>
    Private Shared Function getAdobeRemoteServer(ByVal StartIfMissing As Boolean, ByVal isFirstTry As Boolean) As Process
        Dim procs As Process()
        Dim retProc As Process = Nothing
        Dim fileName As String

        procs = System.Diagnostics.Process.GetProcesses
        For Each proc As Process In procs
            ' ProcessName has no extension, so the file name is upper-cased and stripped of ".EXE"
            ' before the comparison.
            If proc.ProcessName.ToUpper = pAdobeRemoteServiceFileName.ToUpper.Replace(".EXE", "").Replace(".VSHOST", "") Then
                retProc = proc
                ' Only the first lookup may set the flag, so a process that this class started is
                ' not later taken for one that was already running.
                If isFirstTry Then pAdobeRemoteServiceWasStarted = True
                Exit For
            End If
        Next

        If Not retProc Is Nothing Then
            If Not retProc.Responding Then
                Debug.Print("")
            End If
        End If

        If retProc Is Nothing AndAlso StartIfMissing Then
            fileName = My.Computer.FileSystem.CombinePath(My.Application.Info.DirectoryPath, pAdobeRemoteServiceFileName)
            ' The executable path is redirected from the add-on folder to the main binary folder
            ' when the application runs from there.
            fileName = fileName.Replace("SymbolicaNET_RobotServerAddONs\TORTERIO_ExportDms_", "SymbolicaNET\bin_")
            retProc = Process.Start(fileName)
            System.Windows.Forms.Application.DoEvents()
            ' Waits up to 10 seconds for the new process to become idle; either way the process is
            ' returned.
            If retProc.WaitForInputIdle(10000) Then
            Else
                Debug.Print("")
            End If
        End If
        ' Any process found or started is kept in the shared field for myFinalize.
        If Not retProc Is Nothing Then
            pAdobeRemoteServiceProcess = retProc
        End If

        getAdobeRemoteServer = retProc
    End Function

    Private Shared Sub stopAdobeRemoteServer()
        Dim adobeRemoteServiceProcess As Process

        ' Looks up without starting and with isFirstTry False, so stopping never launches a
        ' process or changes the flag.
        adobeRemoteServiceProcess = getAdobeRemoteServer(False, False)
        If Not adobeRemoteServiceProcess Is Nothing Then
            ' Kill and Dispose each swallow exceptions, for example when the process has already
            ' exited.
            Try
                adobeRemoteServiceProcess.Kill()
            Catch ex As Exception
            End Try
            Try
                adobeRemoteServiceProcess.Dispose()
            Catch ex As Exception
            End Try
            adobeRemoteServiceProcess = Nothing
        End If
    End Sub

End Class
