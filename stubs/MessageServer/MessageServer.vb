' STAND-IN: a small replacement for the message server that NeutrinoServer calls "the Tomcat
' server" (localhost:8080), written from its callers. It is not that server.
' A request is "POST <target>" CRLF "Content-Length: <n>" CRLF CRLF and n characters of XML; the
' answer is one XML document on the same connection, then the connection is closed.
'   run://host:port      delivers the XML to host:port; answers <reply success="true|false"/>.
'   rmi://.../repository answers a service-request from the repository folder named on the
'                        command line (GetPlatform, GetArchitectures, GetMission).
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml

Public Module MessageServer

    Public Sub Main(ByVal args As String())
        Dim repository As String = If(args.Length > 0, args(0), ".")
        Dim lis As New TcpListener(IPAddress.Loopback, 8080)
        lis.Start()
        Console.WriteLine("Message server stand-in on localhost:8080, repository " & Path.GetFullPath(repository))
        Serve(lis, repository)
    End Sub

    ''' <summary>
    ''' Answers the connections on lis one by one, for as long as the listener runs.
    ''' </summary>
    Public Sub Serve(ByVal lis As TcpListener, ByVal repository As String)
        While True
            Dim cli As TcpClient
            Try
                cli = lis.AcceptTcpClient()
            Catch ex As Exception
                Return
            End Try
            Try
                Dim stream As NetworkStream = cli.GetStream()
                Dim target As String = Nothing
                Dim body As String = ReadRequest(stream, target)
                Dim reply As String = Answer(target, body, repository)
                Console.WriteLine("POST " & target & " (" & body.Length & " chars) -> " & reply.Split(">"c)(0) & ">")
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(reply)
                stream.Write(bytes, 0, bytes.Length)
            Catch ex As Exception
                Console.WriteLine("bad request: " & ex.Message)
            Finally
                cli.Close()
            End Try
        End While
    End Sub

    Private Function ReadRequest(ByVal stream As Stream, ByRef target As String) As String
        Dim length As Integer = -1
        Dim line As String = ReadLine(stream)
        If Not line.StartsWith("POST ") Then Throw New InvalidDataException("no POST line")
        target = line.Substring(5).Trim()
        line = ReadLine(stream)
        While line.Length > 0
            If line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase) Then
                length = Integer.Parse(line.Substring(15).Trim())
            End If
            line = ReadLine(stream)
        End While
        If length < 0 Then Throw New InvalidDataException("no Content-Length")
        Dim data(length - 1) As Byte
        Dim got As Integer = 0
        While got < length
            Dim n As Integer = stream.Read(data, got, length - got)
            If n = 0 Then Throw New EndOfStreamException()
            got += n
        End While
        Return Encoding.ASCII.GetString(data)
    End Function

    Private Function ReadLine(ByVal stream As Stream) As String
        Dim sb As New StringBuilder()
        Do
            Dim b As Integer = stream.ReadByte()
            If b < 0 Then Throw New EndOfStreamException()
            If b = 10 Then Return sb.ToString().TrimEnd(ChrW(13))
            sb.Append(ChrW(b))
        Loop
    End Function

    Private Function Answer(ByVal target As String, ByVal body As String, ByVal repository As String) As String
        If target.StartsWith("run://", StringComparison.OrdinalIgnoreCase) Then
            Dim hostPort As String() = target.Substring(6).TrimEnd("/"c).Split(":"c)
            Return "<reply target=""" & target & """ success=""" & Deliver(hostPort(0), Integer.Parse(hostPort(1)), body).ToString().ToLower() & """/>"
        End If
        Dim request As New XmlDocument()
        request.XmlResolver = Nothing
        request.LoadXml(body)
        Dim name As String = request.DocumentElement.GetAttribute("name")
        Dim fileName As String = Nothing
        Select Case name
            Case "GetPlatform"
                fileName = Argument(request, "platform") & "platform.xml"
            Case "GetArchitectures"
                fileName = "architectures.xml"
            Case "GetMission"
                fileName = Argument(request, "mission") & ".xml"
        End Select
        Dim file As String = If(fileName Is Nothing, Nothing, Path.Combine(repository, fileName))
        If file Is Nothing OrElse Not System.IO.File.Exists(file) Then
            Return "<reply target=""" & target & """ service=""" & name & """ success=""false""/>"
        End If
        Dim doc As New XmlDocument()
        doc.XmlResolver = Nothing
        doc.Load(file)
        Return doc.DocumentElement.OuterXml
    End Function

    Private Function Argument(ByVal request As XmlDocument, ByVal name As String) As String
        Dim arg As XmlElement = request.SelectSingleNode("//argument[@name='" & name & "']")
        Return If(arg Is Nothing, "", arg.GetAttribute("value"))
    End Function

    Private Function Deliver(ByVal host As String, ByVal port As Integer, ByVal body As String) As Boolean
        Try
            Using peer As New TcpClient(host, port)
                Dim bytes As Byte() = Encoding.ASCII.GetBytes(body)
                peer.GetStream().Write(bytes, 0, bytes.Length)
            End Using
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function
End Module
