Namespace TORTERIOTools
    ''' <summary>
    ''' The message log that the jobs report to. Every message gets the next ID; MessagesLastID
    ''' tells the ID of the newest message of one type, 0 when there is none.
    ''' </summary>
    Public Class TORTERIOMessaging
        Public Enum MsgTypes
            All
            Info
        End Enum

        Private Shared pLastID As Long = 0
        Private Shared pLastIDs As New Dictionary(Of MsgTypes, Long)

        Public Shared Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
            Return If(pLastIDs.ContainsKey(MsgType), pLastIDs(MsgType), 0)
        End Function

        ''' <summary>
        ''' Writes the message as one line to the console, shows it in a message box when
        ''' ShowMessage is True, and adds the line to LogFileLines when one is given.
        ''' </summary>
        Public Shared Sub MessageAdd(ByVal Message As String, ByVal Source As String, ByVal ex As Exception, _
                                     ByVal MsgType As MsgTypes, ByVal ShowMessage As Boolean, ByVal LogFileLines As Collection)
            Dim line As String

            pLastID += 1
            pLastIDs(MsgType) = pLastID
            line = pLastID & " " & MsgType.ToString & " " & Source & ": " & Message
            If ex IsNot Nothing Then line &= " (" & ex.Message & ")"

            Console.WriteLine(line)
            If ShowMessage Then MsgBox(line)
            If LogFileLines IsNot Nothing Then LogFileLines.Add(line)
        End Sub
    End Class
End Namespace
