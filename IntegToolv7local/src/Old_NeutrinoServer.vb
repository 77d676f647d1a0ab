' Sends the same request format to a fixed remote host on port 8080. Init must run first to open
' the connection and size the buffer. Send then writes one request, and Recv reads the reply until
' it parses, using NeutrinoServer.IsWholeDocument. Nothing here closes the connection after a
' reply, so one Init can serve several Send and Recv pairs.
Imports System.Xml
Imports System.Net.Sockets


Public Class Old_NeutrinoServer
    Private Shared nStream As NetworkStream
    Private Shared MAXBUFFERSIZE As Integer
    Private Shared ServerHost As String = "10.30.68.101"
    Private Shared ServerPort As UInteger = 8080

    Private Shared tCli As TcpClient = Nothing

    Public Shared Sub Init()
        tCli = New TcpClient
        tCli.Connect(ServerHost, ServerPort)
        nStream = tCli.GetStream
        ' Takes the socket's default receive size instead of setting one.
        MAXBUFFERSIZE = tCli.ReceiveBufferSize
    End Sub

    ''' <summary>
    ''' Unlike NeutrinoServer.SendSequencerCommand, this does not connect first, so it relies on an
    ''' earlier Init.
    ''' </summary>
    Public Shared Sub Send(ByRef n As XmlElement)
        Dim str As String
        str = "Content-Length: "
        Dim s As String
        s = str + n.OuterXml.Length.ToString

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
        ' Reads until the reply is a whole XML document or the server closes.
        Do
            read = nStream.Read(RecvBytes, 0, MAXBUFFERSIZE)
            ' Only the bytes from this read are decoded and appended, so stale buffer contents
            ' never enter the reply.
            returnData += Text.Encoding.ASCII.GetString(RecvBytes, 0, read)
        Loop While read > 0 AndAlso Not NeutrinoServer.IsWholeDocument(returnData)
        ret = New XmlDocument
        ret.XmlResolver = Nothing
        ret.LoadXml(returnData)

        Return ret

    End Function

End Class
