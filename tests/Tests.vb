' Tests of MelraDor, run with mono from out/, where the service stand-in stands too.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports TORTERIO.TORTERIOTools

Module Tests
    ''' <summary>
    ''' GetProcessesByName takes the name without ".exe", while HelloBox adds ".exe" to start the
    ''' file from out/.
    ''' </summary>
    Private Const ServiceName As String = "TORTERIO.TORTERIOAdobeRemoteService"
    ''' <summary>
    ''' Shared by every test through Run; Main's exit code is 0 only when failed stays at 0.
    ''' </summary>
    Private passed, failed As Integer

    Function Main() As Integer
        ' The class can start the service only before anything here touches Windows Forms.
        Run("the class starts the service and runs its jobs", AddressOf ServiceJobs)
        Run("jobs fail without a connection", AddressOf NoConnection)
        ' ServiceJobs waits for its service to stop, so NoConnection finds nothing listening;
        ' HelloBox starts and kills its own service after that.
        Run("testAdobeRemoteServer shows the reply and leaves a running service", AddressOf HelloBox)
        Run("WaitForQuiescent", AddressOf Quiescent)
        Run("MessagesLastID counts per type", AddressOf MessageTypes)
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Private Sub Run(ByVal name As String, ByVal test As Action)
        Try
            ' Any exception counts as a failure and is caught, so one failing test never stops the
            ' later ones.
            test()
            passed += 1
            Console.WriteLine("PASS " & name)
        Catch ex As Exception
            failed += 1
            Console.WriteLine("FAIL " & name & ": " & ex.Message)
        End Try
    End Sub

    Private Sub Check(ByVal ok As Boolean, ByVal what As String)
        ' Failures surface as exceptions, and Run prints this text after "FAIL".
        If Not ok Then Throw New Exception(what)
    End Sub

    Private Function Out(ByVal name As String) As String
        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    ''' <summary>
    ''' Widths are in points, one page each: MakePdf("a.pdf", 300, 310) writes two pages, 300 and
    ''' 310 wide.
    ''' </summary>
    Private Function MakePdf(ByVal name As String, ByVal ParamArray widths As Integer()) As String
        Using doc As New PdfDocument
            For Each width As Integer In widths
                doc.AddPage().Width = PdfSharp.Drawing.XUnit.FromPoint(width)
            Next
            doc.Save(Out(name))
        End Using
        Return Out(name)
    End Function

    ' Each page as "width/rotation".
    Private Function Pages(ByVal name As String) As String
        Using doc As PdfDocument = PdfReader.Open(Out(name), PdfDocumentOpenMode.Import)
            ' For example, "300/0,310/0" for an unrotated two-page file.
            Return String.Join(",", doc.Pages.Cast(Of PdfPage).Select(Function(p) p.MediaBox.Width & "/" & p.Rotate))
        End Using
    End Function

    Private Sub ServiceJobs()
        Dim adobe As New MelraDor, log As New Collection
        ' SortedList orders by key, so b.pdf (key "1") comes before a.pdf (key "2"), giving
        ' "200/0,300/0,310/0" once joined.
        Dim files As New SortedList(Of String, String) From {{"2", MakePdf("a.pdf", 300, 310)}, {"1", MakePdf("b.pdf", 200)}}

        Check(adobe.initAdobeObj(log), "initAdobeObj")
        Check(log.Cast(Of String).Contains("TORTERIOAdobeRemoteService initialize - ready"), "the service's log line")
        Check(adobe.concatenateDocuments(files, Out("joined.pdf")), "concatenateDocuments")
        Check(Pages("joined.pdf") = "200/0,300/0,310/0", "pages in key order: " & Pages("joined.pdf"))
        Check(adobe.rotateDocument(Out("a.pdf"), Out("rotated.pdf")), "rotateDocument")
        ' Rotation goes from 0 to 90 while MediaBox width stays unchanged.
        Check(Pages("rotated.pdf") = "300/90,310/90", "rotated pages: " & Pages("rotated.pdf"))
        ' Key "3" sorts last, and this file is never written, so the call has to return False
        ' rather than throw.
        files.Add("3", Out("missing.pdf"))
        Check(Not adobe.concatenateDocuments(files, Out("joined2.pdf")), "a missing input fails")
        Check(adobe.myFinalize(log), "myFinalize")
        ' Polls 50 times at 100 ms, about five seconds, for the service process to exit after
        ' myFinalize.
        For i As Integer = 1 To 50
            If Process.GetProcessesByName(ServiceName).Length = 0 Then Exit Sub
            Threading.Thread.Sleep(100)
        Next
        Check(False, "the service was not stopped")
    End Sub

    Private Sub NoConnection()
        Dim adobe As New MelraDor
        ' No initAdobeObj call is made on this instance, so each job is expected to return False.
        Check(Not adobe.rotateDocument(Out("a.pdf"), Out("r.pdf")), "rotateDocument")
        Check(Not adobe.concatenateDocuments(New SortedList(Of String, String) From {{"1", Out("a.pdf")}}, Out("j.pdf")), "concatenateDocuments")
    End Sub

    Private Sub HelloBox()
        ' Started here so that testAdobeRemoteServer meets a service that is already running.
        Dim service As Process = Process.Start(Out(ServiceName & ".exe"))
        Dim shown As String = Nothing
        Try
            ' Tries the port up to 100 times at 100 ms, until something accepts a connection.
            For i As Integer = 1 To 100
                Try
                    Using New Net.Sockets.TcpClient("localhost", CInt(AdobeRemoteService.Interface.sharedFunctions.getPort))
                    End Using
                    Exit For
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            ' Reads the text of the message box once it is shown, and closes it.
            Dim closer As New Threading.Thread(
                Sub()
                    ' shown is set inside Invoke on the box's own thread; the loop ends once one
                    ' box's text has been read.
                    Do While shown Is Nothing
                        Threading.Thread.Sleep(200)
                        For Each box As System.Windows.Forms.Form In System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form).ToArray()
                            box.Invoke(Sub()
                                           ' Reads the non-public instance field msgbox_text of
                                           ' the open form by reflection.
                                           shown = box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box)
                                           box.Close()
                                       End Sub)
                        Next
                    Loop
                End Sub)
            ' As a background thread it can't keep the process alive if no box ever opens.
            closer.IsBackground = True
            closer.Start()
            MelraDor.testAdobeRemoteServer()
            Check(shown = "Hello from TORTERIOAdobeRemoteService: TestStrAN01", "message box: " & shown)
            Check(Not service.HasExited, "the running service was stopped")
        Finally
            ' In Finally so the service never keeps holding the port after this test.
            service.Kill()
        End Try
    End Sub

    Private Sub Quiescent()
        ' With no process named acrodist running, the wait is expected to succeed.
        Check(MelraDor.WaitForQuiescent(1), "no acrodist")
        ' yes keeps using CPU, so False is expected; sleep uses almost none, so True.
        CheckQuiescent("/usr/bin/yes", "", False)
        CheckQuiescent("/bin/sleep", "60", True)
    End Sub

    ' Runs a copy of program named acrodist while WaitForQuiescent watches it for one window. It is
    ' started through sh, as no child of this process: Mono reads a child's name and CPU time otherwise.
    Private Sub CheckQuiescent(ByVal program As String, ByVal args As String, ByVal expected As Boolean)
        ' Each program goes into its own temp folder named after it, such as yes/acrodist, so both
        ' copies run under the name acrodist.
        Dim acrodist As String = System.IO.Path.Combine(System.IO.Directory.CreateDirectory(System.IO.Path.GetTempPath() & System.IO.Path.GetFileName(program)).FullName, "acrodist")
        System.IO.File.Copy(program, acrodist, True)
        ' The trailing & puts acrodist in the background, so sh exits at once and WaitForExit
        ' returns.
        Process.Start("/bin/sh", "-c """ & acrodist & " " & args & " > /dev/null &""").WaitForExit()
        Try
            ' Gives the copy time to start before the one-second watch begins.
            Threading.Thread.Sleep(500)
            Check(MelraDor.WaitForQuiescent(1) = expected, program & " as acrodist")
        Finally
            ' Every acrodist is killed and awaited, so the next case starts with none running.
            For Each proc As Process In Process.GetProcessesByName("acrodist")
                proc.Kill()
                proc.WaitForExit()
            Next
        End Try
    End Sub

    Private Sub MessageTypes()
        ' The IDs are shared and earlier tests may have added messages, so only changes from this
        ' baseline are checked.
        Dim last As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim log As New Collection
        TORTERIOMessaging.MessageAdd("info", "Tests", Nothing, TORTERIOMessaging.MsgTypes.Info, False, Nothing)
        ' An Info message sets only the Info entry, leaving the All ID where it was.
        Check(TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) = last, "an Info message moved All")
        TORTERIOMessaging.MessageAdd("failure", "Tests", Nothing, TORTERIOMessaging.MsgTypes.All, False, log)
        Check(TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) > last, "an All message left All")
        ' Only the second message was given a collection.
        Check(log.Count = 1, "one log line a message")
    End Sub
End Module
