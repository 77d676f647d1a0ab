' Drives a job script from a form. One button loads an XML file into the shared document and lists
' the root's name and each child element's markup. Another button runs every child element in
' order. Each run sends the element through NeutrinoServer, checks the "success" attribute of the
' reply, then waits for a separate result document whose numeric "code" decides the message shown.
' The form's load handler must start NeutrinoServer's listener before any run, and a script must
' be loaded first, or only a prompt appears.
Imports System.Xml
Imports System.Net.Sockets


Public Class ITool
    Private _jobscriptFilename As String = "jobscript.xml"
    ''' <summary>
    ''' Holds the loaded job script. It stays Nothing until ReadInScript runs, and ExecuteAll and
    ''' ExecuteOneByOne test for that before walking it.
    ''' </summary>
    Private xmlDoc As XmlDocument

    Dim DefaultTimeout As TimeSpan

    ''' <summary>
    ''' Read only by the two _old methods.
    ''' </summary>
    Private ServerHost As String
    Private ServerPort As UInteger

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ExecuteAll()
    End Sub

    ''' <summary>
    ''' Walks the script like ExecuteAll but with prompting on, so each module that returns code 0
    ''' shows its own success message, and no final summary appears.
    ''' </summary>
    Private Sub ExecuteOneByOne()
        If xmlDoc Is Nothing Then
            MessageBox.Show("Load Job file first")
            Return
        End If

        Dim n As XmlElement = xmlDoc.DocumentElement
        Dim i As UInteger = 1
        Dim comp As XmlElement = n.FirstChild

        While (comp IsNot Nothing)
            ' i starts at 1 because list entry 0 is the "Job script:" header, so the selection
            ' tracks the element being run: the third child is entry 3.
            CompList.SelectedIndex = i
            ExecuteOneNew(comp, True)
            comp = comp.NextSibling
            i = i + 1
        End While

    End Sub
    ''' <summary>
    ''' Opens its own connection for each element, posts it in the same request layout as
    ''' NeutrinoServer.SendSequencerCommand, and parses the first block read as the reply.
    ''' </summary>
    Private Sub ExecuteOne_old(ByRef n As XmlElement)

        Dim TClient As TcpClient = New TcpClient
        TClient.Connect(ServerHost, ServerPort)

        Dim st As NetworkStream = TClient.GetStream

        If (st.CanWrite And st.CanRead) Then
            Dim s As String
            Dim str As String
            str = "Content-Length: "
            s = str + n.OuterXml.Length.ToString

            ' The request is "POST <taskowner>", a CRLF, the length header, a blank line, then the
            ' markup. ASCII writes one byte per character, so the character count equals the
            ' body's byte count; for example "<t/>" gives Content-Length: 4.
            Dim strPostText2 As String() = New String(5) {"POST ", n.GetAttribute("taskowner").ToString(), vbCrLf, s, vbCrLf & vbCrLf, n.OuterXml}
            Dim ss As String
            ss = String.Concat(strPostText2)

            Dim PostBytes As [Byte]()
            PostBytes = System.Text.Encoding.ASCII.GetBytes(ss)

            st.Write(PostBytes, 0, PostBytes.Length)

            ' A VB array bound of ReceiveBufferSize gives one more element than the read fills,
            ' and a single Read is taken as the whole reply.
            Dim RecvBytes As [Byte]() = New [Byte](TClient.ReceiveBufferSize) {}
            st.Read(RecvBytes, 0, TClient.ReceiveBufferSize)


            Dim RecvStr As String = System.Text.Encoding.ASCII.GetString(RecvBytes)

            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument
            ' Clearing the resolver keeps the parse from fetching any external DTD or entity the
            ' reply names.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(RecvStr)
            Dim comp As XmlElement = xmlDoc.DocumentElement

            Dim success = comp.GetAttribute("success")

            If success.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                MessageBox.Show("Sequencer: execution finished")
            Else
                MessageBox.Show("Execution failed")
            End If


        Else
            If (st.CanRead = False) Then
                MessageBox.Show("cannot not write socket")
                TClient.Close()
            ElseIf (st.CanWrite = False) Then
                MessageBox.Show("cannot read socket")
                TClient.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same exchange as ExecuteOne_old, but it sends the bare element markup with no request line
    ''' or headers and reports only failures.
    ''' </summary>
    Private Sub ExecuteOneWithoutPrompt_old(ByRef n As XmlElement)

        Dim TClient As TcpClient = New TcpClient
        TClient.Connect(ServerHost, ServerPort)

        Dim st As NetworkStream = TClient.GetStream

        If (st.CanWrite And st.CanRead) Then
            Dim PostBytes As [Byte]()
            PostBytes = System.Text.Encoding.ASCII.GetBytes(n.OuterXml)

            st.Write(PostBytes, 0, PostBytes.Length)

            Dim RecvBytes As [Byte]() = New [Byte](TClient.ReceiveBufferSize) {}
            st.Read(RecvBytes, 0, TClient.ReceiveBufferSize)

            Dim RecvStr As String = System.Text.Encoding.ASCII.GetString(RecvBytes)

            Dim xmlDoc As XmlDocument
            xmlDoc = New XmlDocument
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(RecvStr)
            Dim comp As XmlElement = xmlDoc.DocumentElement

            Dim success = comp.GetAttribute("success")

            If success.Equals("true", StringComparison.OrdinalIgnoreCase) Then
            Else
                MessageBox.Show("Execution failed")
            End If


        Else
            If (st.CanRead = False) Then
                MessageBox.Show("cannot not write socket")
                TClient.Close()
            ElseIf (st.CanWrite = False) Then
                MessageBox.Show("cannot read socket")
                TClient.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs one element in two phases: first the sequencer reply on the outgoing connection, then a
    ''' result document the module sends back to the listener. stopAndPrompt governs only the second
    ''' phase's success message; failures in either phase are always shown.
    ''' </summary>
    Private Sub ExecuteOneNew(ByRef n As XmlElement, ByVal stopAndPrompt As Boolean)

        NeutrinoServer.SendSequencerCommand(n)

        Dim xmlDoc As XmlDocument
        ' Recv closes the connection that SendSequencerCommand opened, so each execution needs a
        ' fresh send.
        xmlDoc = NeutrinoServer.Recv()
        Dim comp As XmlElement = xmlDoc.DocumentElement


        Dim success = comp.GetAttribute("success")


        If success.Equals("true", StringComparison.OrdinalIgnoreCase) Then
            If stopAndPrompt Then
            End If
        Else
            MessageBox.Show("Execution failed")
        End If

        Dim comStr As String
        Dim tomcatRet As XmlElement

        ' Blocks until a connection arrives on the listener port and delivers a whole XML
        ' document, so a run does not move on until the module reports back.
        comStr = NeutrinoServer.GetTomcatCommand()
        Dim xmlDoc2 As XmlDocument
        xmlDoc2 = New XmlDocument
        xmlDoc2.XmlResolver = Nothing
        xmlDoc2.LoadXml(comStr)

        tomcatRet = xmlDoc2.DocumentElement
        Dim retCode As Integer
        ' Val reads the leading number of the attribute text: "0" counts as success and "2" as
        ' failure, while text with no leading number also gives 0.
        retCode = Val(tomcatRet.Attributes("code").Value)

        If retCode = 0 Then
            If stopAndPrompt Then
                MessageBox.Show("Sequencer: module excuted success")
            End If
        Else
            MessageBox.Show("Sequencer: module excuted failed")
        End If

    End Sub


    Private Sub LoadScript()
        ReadInScript(_jobscriptFilename)
    End Sub

    ''' <summary>
    ''' Replaces both the list and the shared document. Entry 0 becomes the header with the root's
    ''' name attribute, and each following entry holds one child's markup in document order.
    ''' </summary>
    Private Sub ReadInScript(ByVal scriptFilename As String)
        CompList.Items.Clear()

        xmlDoc = New XmlDocument()
        ' A relative file name resolves against the process's current directory.
        xmlDoc.Load(scriptFilename)

        Dim components As XmlElement = xmlDoc.DocumentElement
        CompList.Items.Add("Job script: " + components.GetAttribute("name"))

        Dim component As XmlElement = components.FirstChild
        While (component IsNot Nothing)
            CompList.Items.Add(component.OuterXml)
            component = component.NextSibling
        End While

    End Sub


    Private Sub Button2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        LoadScript()

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ExecuteAll()
    End Sub
    ''' <summary>
    ''' Runs the whole script without prompting, so only failures and the final "All completed."
    ''' message are shown.
    ''' </summary>
    Private Sub ExecuteAll()
        If xmlDoc Is Nothing Then
            MessageBox.Show("Load Job file first")
            Return
        End If

        Dim Components As XmlElement = xmlDoc.DocumentElement
        Dim i As UInteger = 1
        Dim Component As XmlElement = Components.FirstChild

        While (Component IsNot Nothing)
            CompList.SelectedIndex = i
            ExecuteOneNew(Component, False)
            Component = Component.NextSibling
            i = i + 1
        End While

        MessageBox.Show("All completed.")

    End Sub
    ''' <summary>
    ''' Same walk as ExecuteAll; only the final message text differs.
    ''' </summary>
    Private Sub OldExecuteAll()
        If xmlDoc Is Nothing Then
            MessageBox.Show("Load Job file first")
            Return
        End If

        Dim Components As XmlElement = xmlDoc.DocumentElement
        Dim i As UInteger = 1
        Dim Component As XmlElement = Components.FirstChild

        While (Component IsNot Nothing)
            CompList.SelectedIndex = i
            ExecuteOneNew(Component, False)
            Component = Component.NextSibling
            i = i + 1
        End While

        MessageBox.Show("All completed")
    End Sub

    Private Sub ITool_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Starts the listener that GetTomcatCommand accepts on, which must be running before the
        ' first element is executed.
        NeutrinoServer.InitServer()
    End Sub

End Class
