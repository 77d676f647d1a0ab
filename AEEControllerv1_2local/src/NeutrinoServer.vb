Imports System.Xml
Imports System.Net.Sockets
Imports System.IO

''' <summary>
''' Shared TCP plumbing: one listener for incoming commands and one client connection that is
''' reopened for each outgoing message.
''' </summary>
Public Class NeutrinoServer

    Private Shared TomcatServerHost As String = "localhost"    'This is the Tomcat server

	Private Shared TomcatServerPort As UInt32 = 8080

    ' this is the sequencer location
	Private Shared SequencerHost As String = "localhost"    'This is the sequencer server
	Private Shared SequencerPort As Integer = 8081

    ' this is this app's listener location... it's used in many ways, but most importantly so that sequencer and simulation can reply
	Private Shared myServerPort As UInt32 = 9001

	Private Shared tCli As TcpClient = Nothing

    Private Shared _serverConfigFilename As String = "ServerConfig.txt"
	Private Shared lis As New System.Net.Sockets.TcpListener(myServerPort)

    Private Shared nStream As System.Net.Sockets.NetworkStream
	Private Shared MAXBUFFERSIZE As Integer

    ''' <summary>
    ''' Must run before GetTomcatCommand; otherwise AcceptTcpClient throws and that call returns
    ''' Nothing.
    ''' </summary>
    Public Shared Sub InitServer()

        lis.Start()

    End Sub

    ''' <summary>
    ''' Closes the last connection and opens a new one in tCli and nStream, so every send opens its
    ''' own connection.
    ''' </summary>
    Public Shared Sub Init()

        If tCli IsNot Nothing Then tCli.Close()
        tCli = New TcpClient

        tCli.Connect(TomcatServerHost, TomcatServerPort)

        nStream = tCli.GetStream()

        tCli.ReceiveBufferSize = 30000
        MAXBUFFERSIZE = tCli.ReceiveBufferSize

        tCli.NoDelay = True

    End Sub

    ''' <summary>
    ''' Blocks until a client connects, then reads until the command is a whole XML document or the
    ''' client closes, and closes the connection.
    ''' </summary>
    Public Shared Function GetTomcatCommand() As String

        Try


            Dim tli As TcpClient = lis.AcceptTcpClient()
            Dim readStream As System.Net.Sockets.NetworkStream = tli.GetStream()
            ' A VB upper bound of ReceiveBufferSize makes the array one byte longer than the read
            ' size.
            Dim data(tli.ReceiveBufferSize) As Byte

            Dim eventData As String = Nothing
            Dim bytesRead As Integer

            Do
                bytesRead = readStream.Read(data, 0, tli.ReceiveBufferSize)
                ' Only the bytes this Read filled are decoded.
                eventData += System.Text.Encoding.ASCII.GetString(data, 0, bytesRead)
            Loop While bytesRead > 0 AndAlso Not IsWholeDocument(eventData)
            tli.Close()

            Return eventData

        Catch ex As Exception
            MessageBox.Show(ex.ToString)

        End Try

        Return Nothing

    End Function


    Public Shared Sub Send(ByRef n As XmlElement, ByRef postStr As String)

        Init()

        If nStream.CanWrite And nStream.CanRead Then

            ' this puts a content length header in the HTTP request being sent to the server, which in 
            ' this case is a jetty server receiving the stream at a servlet "/msgs" on the other end
            Dim contentLengthStr = "Content-Length: " + n.OuterXml.Length.ToString
            ' Content-Length counts characters; ASCII encoding writes one byte per character and
            ' turns non-ASCII into "?", so the count still matches the bytes sent.
            Dim str As String = "POST " + postStr + vbCrLf + contentLengthStr + vbCrLf + vbCrLf + n.OuterXml
            Dim sendBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(str)


            Try
                nStream.Write(sendBytes, 0, sendBytes.Length)

            Catch e As Exception
                MessageBox.Show(e.ToString())
            End Try
            nStream.Flush()


        ElseIf Not nStream.CanRead Then
            MessageBox.Show("cannot not write socket")
            tCli.Close()
        ElseIf Not nStream.CanWrite Then
            MessageBox.Show("cannot read socket")
            tCli.Close()
        End If


    End Sub

    Public Shared Sub SendSequencerCommand(ByRef n As XmlElement)

        ' this sends a request to the sequencer

        Init()

        If nStream.CanWrite And nStream.CanRead Then

            ' this puts a content length header in the HTTP request being sent to the server, which in 
            ' this case is a jetty server receiving the stream at a servlet "/msgs" on the other end
            Dim contentLengthStr = "Content-Length: " + n.OuterXml.Length.ToString
            ' The request target is the element's "taskowner" attribute.
            Dim str As String = "POST " + n.GetAttribute("taskowner").ToString + vbCrLf + contentLengthStr + vbCrLf + vbCrLf + n.OuterXml
            Dim sendBytes As Byte() = System.Text.Encoding.ASCII.GetBytes(str)

            nStream.Write(sendBytes, 0, sendBytes.Length)

        ElseIf Not nStream.CanRead Then
            MessageBox.Show("cannot not write socket")
            tCli.Close()
        ElseIf Not nStream.CanWrite Then
            MessageBox.Show("cannot read socket")
            tCli.Close()
        End If

    End Sub

    ''' <summary>
    ''' Reads on the connection opened by the last Send, until no data is waiting and the reply is a
    ''' whole XML document (or the server closes), then closes it.
    ''' </summary>
    Public Shared Function Recv() As XmlDocument

        Dim bytesRead As Integer
        Dim recvBuffer(MAXBUFFERSIZE) As Byte
        Dim read As String = ""
        'retrieve updated environment from Tomcat server

        Do
            bytesRead = nStream.Read(recvBuffer, 0, MAXBUFFERSIZE)
            read += (System.Text.Encoding.ASCII.GetString(recvBuffer, 0, bytesRead))
        Loop While nStream.DataAvailable OrElse (bytesRead > 0 AndAlso Not IsWholeDocument(read))


        Dim newPlanDoc As New XmlDocument()
        newPlanDoc.XmlResolver = Nothing
        Try
            newPlanDoc.LoadXml(read)
        Finally
            tCli.Close()
        End Try

        Return newPlanDoc


    End Function

    ''' <summary>
    ''' Single Read with no loop, and the connection is left open.
    ''' </summary>
    Public Shared Function Recv_Old() As XmlDocument

        Dim bytesRead As Integer
        Dim recvBuffer(MAXBUFFERSIZE) As Byte
        'retrieve updated environment from Tomcat server
        bytesRead = nStream.Read(recvBuffer, 0, MAXBUFFERSIZE)

        Dim read As String = System.Text.Encoding.ASCII.GetString(recvBuffer, 0, bytesRead)
        Dim newPlanDoc As New XmlDocument()
        newPlanDoc.XmlResolver = Nothing
        newPlanDoc.LoadXml(read)

        Return newPlanDoc


    End Function


	Public Shared Sub SendSequencerResult(ByVal code As UInt32, ByRef msg As String)

        'Constructs XML message indentifying the AEE as Arbitration module of IvHM as well as giving the status

        Dim doc As XmlDocument = New XmlDocument()
        doc.XmlResolver = Nothing

        ' msg is inserted as escaped text, e.g. code 0 and "done" give <status code="0">done</status>.
        doc.LoadXml("<status code=""" + code.ToString + """>" + System.Security.SecurityElement.Escape(msg) + "</status>")

		Dim n As XmlElement = doc.DocumentElement
		' This target goes in the POST line, while the connection still goes to
		' TomcatServerHost:TomcatServerPort.
		Dim taskOwnerLine As String = "run://" + SequencerHost + ":" + SequencerPort.ToString
        Send(n, taskOwnerLine)

    End Sub

    ''' <summary>
    ''' True once text holds one whole XML document, so a reply that arrives in pieces is read on.
    ''' </summary>
    Private Shared Function IsWholeDocument(ByVal text As String) As Boolean
        Try
            Dim doc As New XmlDocument()
            doc.XmlResolver = Nothing
            doc.LoadXml(text)
            Return True
        Catch ex As XmlException
            Return False
        End Try
    End Function

End Class
