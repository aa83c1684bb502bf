' Stand-in for TORTERIO.TORTERIOAdobeRemoteService.exe, the real helper service that drives Adobe
' Acrobat, which can't be had here. It hosts the same contract at the same address and does the
' PDF jobs with PDFsharp; it runs until it is stopped.
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports TORTERIO.AdobeRemoteService.Interface

Public Class TORTERIOAdobeRemoteService
    Implements iTORTERIOAdobeRemoteService

    Public Shared Sub Main()
        ' Under Mono, MelraDor connects as soon as it has started this process (WaitForInputIdle does
        ' not wait there), before WCF can listen. So the port is taken at once, and each connection is
        ' handed on to the host, which listens on the next port, once the host is open.
        Dim front As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(sharedFunctions.getPort))
        front.Start()
        Dim address As String = "net.tcp://" & sharedFunctions.getLocalHostAdr & ":" & sharedFunctions.getPort & "/" & sharedFunctions.getServiceName
        Dim listenUri As Uri = New UriBuilder(address) With {.Port = CInt(sharedFunctions.getPort) + 1}.Uri
        Dim binding As New NetTcpBinding
        binding.Security.Mode = SecurityMode.None
        Dim host As New ServiceHost(GetType(TORTERIOAdobeRemoteService))
        host.AddServiceEndpoint(GetType(iTORTERIOAdobeRemoteService), binding, address, listenUri)
        host.Open()
        Do
            Dim client As Net.Sockets.TcpClient = front.AcceptTcpClient()
            Dim back As New Net.Sockets.TcpClient(listenUri.Host, listenUri.Port)
            Pipe(client, back)
            Pipe(back, client)
        Loop
    End Sub

    ' Copies one connection into the other until it ends, then closes both.
    Private Shared Async Sub Pipe(ByVal source As Net.Sockets.TcpClient, ByVal dest As Net.Sockets.TcpClient)
        Try
            Await source.GetStream().CopyToAsync(dest.GetStream())
        Catch
        End Try
        source.Close()
        dest.Close()
    End Sub

    ' Without Acrobat there is nothing to set up or release.
    Public Function initAdobeObj(ByRef LogFileLines As Collection) As Boolean Implements iTORTERIOAdobeRemoteService.initAdobeObj
        If LogFileLines IsNot Nothing Then LogFileLines.Add("TORTERIOAdobeRemoteService initialize - ready")
        Return True
    End Function

    Public Sub finalizeObj(ByRef LogFileLines As Collection) Implements iTORTERIOAdobeRemoteService.finalizeObj
        If LogFileLines IsNot Nothing Then LogFileLines.Add("TORTERIOAdobeRemoteService finalize - done")
    End Sub

    ''' <summary>Writes all pages of the files, taken in key order, to DestFileName. A file that can't be read fails the call.</summary>
    Public Sub concatenatePdfDocuments(ByVal FileNames As SortedList(Of String, String), ByVal DestFileName As String) Implements iTORTERIOAdobeRemoteService.concatenatePdfDocuments
        Using dest As New PdfDocument
            For Each fileName As String In FileNames.Values
                Using source As PdfDocument = PdfReader.Open(fileName, PdfDocumentOpenMode.Import)
                    For Each page As PdfPage In source.Pages
                        dest.AddPage(page)
                    Next
                End Using
            Next
            dest.Save(DestFileName)
        End Using
    End Sub

    ''' <summary>Writes SourceFileName to DestFileName with every page turned 90 degrees clockwise.</summary>
    Public Function rotateDocument(ByVal SourceFileName As String, ByVal DestFileName As String) As Boolean Implements iTORTERIOAdobeRemoteService.rotateDocument
        Try
            Using doc As PdfDocument = PdfReader.Open(SourceFileName, PdfDocumentOpenMode.Modify)
                For Each page As PdfPage In doc.Pages
                    page.Rotate = (page.Rotate + 90) Mod 360
                Next
                doc.Save(DestFileName)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function HelloWorld(ByVal Text As String) As String Implements iTORTERIOAdobeRemoteService.HelloWorld
        Return "Hello from TORTERIOAdobeRemoteService: " & Text
    End Function
End Class
