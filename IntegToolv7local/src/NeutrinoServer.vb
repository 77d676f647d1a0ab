' Holds the connections used to run one sequencer step: a fresh outgoing client to the local
' server on port 8080 for each request, and a listener on port 8081 that accepts the module's
' callback. Send or SendSequencerCommand opens the client through Init and writes a POST-style
' request. Recv then reads the reply until it parses as XML and closes the client, and
' GetTomcatCommand takes one callback connection. All state is shared, so calls are expected one
' at a time in that order.
Imports System.Xml
Imports System.Net.Sockets

Public Class NeutrinoServer
    Private Shared nStream As NetworkStream
    ''' <summary>
    ''' Init sets this to the receive buffer size of 30000, so Recv must follow an Init.
    ''' </summary>
    Private Shared MAXBUFFERSIZE As Integer
    Private Shared TomcatServerHost As String = "localhost"
    Private Shared TomcatServerPort As UInteger = 8080
    Private Shared myServerPort As UInteger = 8081
    Private Shared tCli As TcpClient = Nothing
    Private Shared _serverConfigFilename As String = "ServerConfig.txt"
    ''' <summary>
    ''' Created when the class is first used; InitServer must start it before AcceptTcpClient is
    ''' called.
    ''' </summary>
    Private Shared lis As TcpListener = New TcpListener(myServerPort)
    Public Shared Sub InitServer()
        lis.Start()
    End Sub

    Public Shared Sub Init()
        tCli = New TcpClient
        tCli.Connect(TomcatServerHost, TomcatServerPort)
        nStream = tCli.GetStream


        ' The size is set before it is read back, so Recv reads in 30000-byte blocks.
        tCli.ReceiveBufferSize = 30000
        MAXBUFFERSIZE = tCli.ReceiveBufferSize

        ' Disables Nagle batching so the small request goes out at once.
        tCli.NoDelay = True

    End Sub

    Public Shared Function GetTomcatCommand() As String

        Dim CommandFrmTomcat As String
        Try

            ' Blocks until the module connects back, then reads until the result is a whole XML
            ' document or the module closes, and closes the connection.
            Dim ServerTcpClient As TcpClient = lis.AcceptTcpClient()
            Dim serverStream As NetworkStream = ServerTcpClient.GetStream()
            Dim data As [Byte]() = New [Byte](ServerTcpClient.ReceiveBufferSize) {}

            Dim bytesRead As Integer
            Do
                bytesRead = serverStream.Read(data, 0, ServerTcpClient.ReceiveBufferSize)
                ' Only the bytesRead bytes just received are decoded, so a short read adds no
                ' stale bytes left in the buffer.
                CommandFrmTomcat += Text.Encoding.ASCII.GetString(data, 0, bytesRead)
            Loop While bytesRead > 0 AndAlso Not IsWholeDocument(CommandFrmTomcat)
            ServerTcpClient.Close()

        Catch ex As Exception
            ' On any error the exception text is shown and whatever was gathered so far, possibly
            ' Nothing, is returned.
            MessageBox.Show(ex.ToString())
        End Try

        Return CommandFrmTomcat

    End Function

    ''' <summary>
    ''' Sends the same request as SendSequencerCommand but with a caller-given request target and a
    ''' flush after writing; write errors are shown rather than thrown.
    ''' </summary>
    Public Shared Sub Send(ByRef n As XmlElement, ByRef postStr As String)       'pass xml element
        Init()                                                                  'and strPost
        Dim str As String
        str = "Content-Length: "
        Dim s As String
        s = str + n.OuterXml.Length.ToString
        Dim StrPost As String() = New String(5) {"POST ", postStr, vbCrLf, s, vbCrLf & vbCrLf, n.OuterXml}
        Dim ss As String
        ss = String.Concat(StrPost)
        Dim SendBytes As [Byte]()
        SendBytes = Text.Encoding.ASCII.GetBytes(ss)
        If (nStream.CanWrite And nStream.CanRead) Then
            Try
                nStream.Write(SendBytes, 0, SendBytes.Length)
            Catch ex As Exception
                MessageBox.Show(ex.ToString())
            End Try

            nStream.Flush()

        Else
            If nStream.CanRead = False Then
                MessageBox.Show("cannot not write socket")
                tCli.Close()

            ElseIf (nStream.CanWrite = False) Then
                MessageBox.Show("cannot read socket")
                tCli.Close()
            End If
        End If
    End Sub

    Public Shared Sub SendSequencerCommand(ByRef n As XmlElement)       'pass xml element
        Init()
        Dim str As String
        str = "Content-Length: "
        Dim s As String
        s = str + n.OuterXml.Length.ToString

        ' The element's taskowner attribute becomes the request target after POST.
        Dim StrPost As String() = New String(5) {"POST ", n.GetAttribute("taskowner").ToString(), vbCrLf, s, vbCrLf & vbCrLf, n.OuterXml}
        Dim ss As String
        ss = String.Concat(StrPost)
        Dim SendBytes As [Byte]()
        SendBytes = Text.Encoding.ASCII.GetBytes(ss)

        If (nStream.CanWrite And nStream.CanRead) Then

            nStream.Write(SendBytes, 0, SendBytes.Length)
        Else
            If nStream.CanRead = False Then
                MessageBox.Show("cannot not write socket")
                tCli.Close()

            ElseIf (nStream.CanWrite = False) Then
                MessageBox.Show("cannot read socket")
                tCli.Close()
            End If
        End If
    End Sub


    Public Shared Function Recv() As XmlDocument
        Dim read As Integer
        Dim ret As XmlDocument
        Dim RecvBytes As [Byte]() = New [Byte](MAXBUFFERSIZE) {}
        Dim returnData As String = ""
        ' Reads until no more bytes are buffered and the reply is a whole XML document, or the
        ' server closes.
        Do
            read = nStream.Read(RecvBytes, 0, MAXBUFFERSIZE)

            returnData += Text.Encoding.ASCII.GetString(RecvBytes, 0, read)

        Loop While nStream.DataAvailable OrElse (read > 0 AndAlso Not IsWholeDocument(returnData))


        ret = New XmlDocument
        ret.XmlResolver = Nothing
        Try
            ret.LoadXml(returnData)
        Finally
            ' The client is closed whether or not the reply parses, so a parse error still reaches
            ' the caller with the connection released.
            tCli.Close()
        End Try
        Return ret

    End Function

    ''' <summary>
    ''' True once text holds one whole XML document, so a reply that arrives in pieces is read on.
    ''' </summary>
    Friend Shared Function IsWholeDocument(ByVal text As String) As Boolean
        ' Each call reparses all the text so far, and a parse failure signals that reading should
        ' go on; clearing the resolver means the trial parse loads nothing external.
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            doc.LoadXml(text)
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Treats the first Read as the whole reply and leaves the connection open.
    ''' </summary>
    Public Shared Function Recv_Old() As XmlDocument
        Dim read As Integer
        Dim ret As XmlDocument
        Dim RecvBytes As [Byte]() = New [Byte](MAXBUFFERSIZE) {}

        read = nStream.Read(RecvBytes, 0, MAXBUFFERSIZE)

        Dim returnData As String = Text.Encoding.ASCII.GetString(RecvBytes, 0, read)
        ret = New XmlDocument
        ret.XmlResolver = Nothing
        ret.LoadXml(returnData)

        Return ret

    End Function

End Class
