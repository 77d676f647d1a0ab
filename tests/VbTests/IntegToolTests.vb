Imports System.IO
Imports System.Net.Sockets
Imports IntegToolv7local

''' <summary>
''' IntegTool v7 driven through its buttons, with the message server stand-in between it and its modules.
''' </summary>
Public Class IntegToolTests
    ''' <summary>
    ''' The message server on 8080 is started once per test run, and the form's load handler runs
    ''' before any module result is sent.
    ''' </summary>
    Private Shared Function StartedTool() As ITool
        StartStandIn()
        Dim f As New ITool()
        Click(f, "ITool_Load")
        Return f
    End Function

    ''' <summary>
    ''' A module's result, sent to IntegTool's listener as the module does through the message server.
    ''' </summary>
    Private Shared Sub SendModuleResult(code As String)
        ' Port 8081 must already be listening, so a tool from StartedTool has to exist before this
        ' is called.
        Using c As New TcpClient("localhost", 8081)
            Dim b = Text.Encoding.ASCII.GetBytes("<status code=""" & code & """>done</status>")
            c.GetStream().Write(b, 0, b.Length)
        End Using
    End Sub

    <Fact>
    Public Sub LoadJobFileListsTheScript()
        UseFolder("IntegToolv7local/example")
        Dim f As New ITool()
        Click(f, "Button2_Click_1")
        ' The list holds a heading with the script's name and then each task element as XML.
        Assert.Equal({"Job script: adaptability", "<task name=""Adapt"" taskowner=""run://localhost:9001"" />"},
                     CType(Member(f, "CompList"), ListBox).Items.Cast(Of String)())
    End Sub

    <Fact>
    Public Sub ExecuteRunsEachTaskAndWaitsForItsResult()
        Dim f = StartedTool()
        Dim folder = Path.Combine(Path.GetTempPath(), "jobscript-test")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "jobscript.xml"), "<jobscript name=""two""><task name=""A"" taskowner=""run://localhost:9101""/><task name=""B"" taskowner=""run://localhost:9102""/></jobscript>")
        Environment.CurrentDirectory = folder
        Click(f, "Button2_Click_1")
        ' Both peers are listening before Execute is clicked, and each takes exactly one
        ' connection.
        Dim first = Peer(9101), second = Peer(9102)
        ' Results go out in order: A's code once its task has reached the first peer, and B's only
        ' after the second peer has its task, so each result answers the task then running.
        Dim modules = first.ContinueWith(Sub(t) SendModuleResult("0")).ContinueWith(Sub(t) second.Wait()).ContinueWith(Sub(t) SendModuleResult("0"))
        ' Execute waits on its message boxes, so MessageBoxesOf closes them from a timer; the only
        ' box that appears is the completion message.
        Assert.Equal({"All completed."}, MessageBoxesOf(Sub() Click(f, "Button1_Click")))
        Assert.Equal("<task name=""A"" taskowner=""run://localhost:9101"" />", first.Result)
        Assert.Equal("<task name=""B"" taskowner=""run://localhost:9102"" />", second.Result)
    End Sub

    <Fact>
    Public Sub ExecuteOneReportsAFailedDeliveryAndAFailedModule()
        Dim f = StartedTool()
        ' The failure code is queued on 8081 before the task runs, so the module result is already
        ' waiting.
        SendModuleResult("3")
        ' Nothing listens on 9109, so the message server answers success="false".
        Dim shown = MessageBoxesOf(Sub() Invoke(f, "ExecuteOneNew", Elem("<task taskowner=""run://localhost:9109""/>"), False))
        ' The delivery failure is reported first, then the module's nonzero code.
        Assert.Equal({"Execution failed", "Sequencer: module excuted failed"}, shown)
    End Sub

    <Fact>
    Public Sub ExecuteBeforeLoadJobFileAsksForIt()
        Dim f As New ITool()
        Assert.Equal({"Load Job file first"}, MessageBoxesOf(Sub() Click(f, "Button1_Click")))
    End Sub

    <Fact>
    Public Sub ResultsAndRepliesInPiecesAreReadWhole()
        StartedTool()
        ' Two pieces sent 300 ms apart must come back as one string.
        SendInPieces(8081, "<status code=""0"">", "done</status>")
        Assert.Equal("<status code=""0"">done</status>", NeutrinoServer.GetTomcatCommand())
        Try
            ' The shared port is pointed at a one-shot server that replies in two pieces, and it
            ' is set back to 8080 in Finally because other tests reach the message server through
            ' it.
            SetShared(GetType(NeutrinoServer), "TomcatServerPort", CUInt(9108))
            Answering(9108, "<a>", "</a>")
            NeutrinoServer.SendSequencerCommand(Elem("<task taskowner=""run://localhost:9001""/>"))
            Assert.Equal("<a></a>", NeutrinoServer.Recv().OuterXml)
        Finally
            SetShared(GetType(NeutrinoServer), "TomcatServerPort", CUInt(8080))
        End Try
        ' The old class gets the same check through its own shared host and port, which are set
        ' before Init runs.
        SetShared(GetType(Old_NeutrinoServer), "ServerHost", "localhost")
        SetShared(GetType(Old_NeutrinoServer), "ServerPort", CUInt(9108))
        Answering(9108, "<b>", "</b>")
        Old_NeutrinoServer.Init()
        Old_NeutrinoServer.Send(Elem("<task taskowner=""run://localhost:9001""/>"))
        Assert.Equal("<b></b>", Old_NeutrinoServer.Recv().OuterXml)
    End Sub
End Class
