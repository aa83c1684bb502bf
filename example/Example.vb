' Example caller of MelraDor: runs one of its jobs from the command line, with mono from out/.
Module Example
    Function Main(ByVal args As String()) As Integer
        Dim adobe As New MelraDor, log As New Collection, ok As Boolean

        Select Case If(args.Length > 0, args(0), "")
            Case "concatenate", "rotate"
                If Report("initAdobeObj", adobe.initAdobeObj(log)) Then
                    If args(0) = "rotate" Then
                        ok = Report("rotateDocument", adobe.rotateDocument(FullPath(args(1)), FullPath(args(2))))
                    Else
                        ' The sources are joined in the order given.
                        Dim files As New SortedList(Of String, String)
                        For i As Integer = 2 To args.Length - 1
                            files.Add((i - 2).ToString("D6"), FullPath(args(i)))
                        Next
                        ok = Report("concatenateDocuments", adobe.concatenateDocuments(files, FullPath(args(1))))
                    End If
                End If
                ok = Report("myFinalize", adobe.myFinalize(log)) And ok
            Case "test"
                MelraDor.testAdobeRemoteServer()
                ok = True
            Case "wait"
                ok = Report("WaitForQuiescent", MelraDor.WaitForQuiescent(CInt(args(1))))
            Case Else
                Console.WriteLine("usage: concatenate DEST SRC1 SRC2 ... | rotate SRC DEST | test | wait SECONDS")
                Return 2
        End Select

        For Each line As String In log
            Console.WriteLine("log: " & line)
        Next
        Return If(ok, 0, 1)
    End Function

    Private Function Report(ByVal name As String, ByVal result As Boolean) As Boolean
        Console.WriteLine(name & ": " & result)
        Return result
    End Function

    ' The service may run in another folder, so it is handed full paths.
    Private Function FullPath(ByVal name As String) As String
        Return System.IO.Path.GetFullPath(name)
    End Function
End Module
