Namespace AdobeRemoteService.[Interface]
    ''' <summary>
    ''' The WCF contract of TORTERIO.TORTERIOAdobeRemoteService.exe, the helper service that MelraDor drives.
    ''' </summary>
    <ServiceContract()>
    Public Interface iTORTERIOAdobeRemoteService
        <OperationContract()> Function initAdobeObj(ByRef LogFileLines As Collection) As Boolean
        <OperationContract()> Sub finalizeObj(ByRef LogFileLines As Collection)
        <OperationContract()> Sub concatenatePdfDocuments(ByVal FileNames As SortedList(Of String, String), ByVal DestFileName As String)
        <OperationContract()> Function rotateDocument(ByVal SourceFileName As String, ByVal DestFileName As String) As Boolean
        <OperationContract()> Function HelloWorld(ByVal Text As String) As String
    End Interface

    ''' <summary>
    ''' The parts of the address net.tcp://host:port/name at which the service listens and MelraDor connects.
    ''' </summary>
    Public Class sharedFunctions
        Public Shared Function getLocalHostAdr() As String
            Return "localhost"
        End Function

        Public Shared Function getPort() As String
            Return "50815"
        End Function

        Public Shared Function getServiceName() As String
            Return "TORTERIOAdobeRemoteService"
        End Function
    End Class
End Namespace
