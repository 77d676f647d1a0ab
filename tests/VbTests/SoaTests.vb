Imports Adaptv6_3local
Imports AEEControllerv1_2local

''' <summary>
''' Adapt as a module of the sequencer: 002's NeutrinoServer against the message server stand-in.
''' </summary>
Public Class SoaTests
    <Fact>
    Public Sub SoaInputFromTheSequencerEndsInTheTotalsAndPrevAlgoReportsBack()
        StartStandIn()
        ' IntegTool's class and the unqualified one are both initialized before the sequencer
        ' sends and before Adapt_Load runs.
        IntegToolv7local.NeutrinoServer.InitServer()
        NeutrinoServer.InitServer()
        Dim f As New Adapt()
        ' The sequencer's instruction, sent as IntegTool sends it.
        Dim sequencer = Threading.Tasks.Task.Run(Sub()
                                                     ' Sending and then waiting for the answer both
                                                     ' block, so the sequencer side runs on its own task
                                                     ' while the form loads on this thread.
                                                     IntegToolv7local.NeutrinoServer.SendSequencerCommand(Elem("<task name=""Adapt"" taskowner=""run://localhost:9001""/>"))
                                                     IntegToolv7local.NeutrinoServer.Recv()
                                                 End Sub)
        Click(f, "Adapt_Load")
        Dim out = Lines(f)
        ' The command appears on the form's second line, in the same form it was sent.
        Assert.StartsWith("From Sequencer:<task name=""Adapt"" taskowner=""run://localhost:9001"" />", out(1))
        Assert.Contains("Total: 4 component types,3 architectures,7 mission segments.", out)
        Click(f, "JulyAlgo_Click")
        ' Once the earlier algorithm finishes, IntegTool's listener reads a success status with
        ' code 0.
        Assert.Equal("<status code=""0"">success</status>", IntegToolv7local.NeutrinoServer.GetTomcatCommand())
    End Sub

    <Fact>
    Public Sub SendIsFramedForTheMessageServerAndRecvReadsItsAnswer()
        StartStandIn()
        Dim target = Peer(9106)
        ' The task goes to the message server on 8080, which delivers the body to the peer and
        ' answers whether that worked.
        NeutrinoServer.Send(Elem("<a b=""c&amp;d"">e</a>"), "run://localhost:9106")
        Assert.Equal("true", NeutrinoServer.Recv().DocumentElement.GetAttribute("success"))
        ' The escaped '&amp;' arrives unchanged.
        Assert.Equal("<a b=""c&amp;d"">e</a>", target.Result)
    End Sub

    <Fact>
    Public Sub GetTomcatCommandReadsACommandInPiecesAndClosesTheConnection()
        NeutrinoServer.InitServer()
        Dim sender = SendInPieces(9001, "<task name=""A"">", "</task>")
        Assert.Equal("<task name=""A""></task>", NeutrinoServer.GetTomcatCommand())
        ' The sender gets back an empty reply, so the connection is closed without an answer.
        Assert.Equal("", sender.Result)
    End Sub

    <Fact>
    Public Sub SendClosesTheLastConnectionAndRecvReadsAReplyInPieces()
        Dim lis As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 9107)
        lis.Start()
        SetShared(GetType(NeutrinoServer), "TomcatServerPort", CUInt(9107))
        Try
            ' The result's connection on 9107 stays open until the next Send.
            NeutrinoServer.SendSequencerResult(0, "done")
            Using first = lis.AcceptTcpClient()
                lis.Stop()
                Answering(9108, "<a>", "</a>")
                SetShared(GetType(NeutrinoServer), "TomcatServerPort", CUInt(9108))
                NeutrinoServer.Send(Elem("<q/>"), "rmi://localhost/repository")
                Assert.Equal("<a></a>", NeutrinoServer.Recv().OuterXml)
                first.ReceiveTimeout = 5000
                ' Only the end of what arrived is checked.
                Assert.EndsWith("<status code=""0"">done</status>", New IO.StreamReader(first.GetStream()).ReadToEnd())
            End Using
        Finally
            ' Restores 8080 for the tests that use the message server.
            SetShared(GetType(NeutrinoServer), "TomcatServerPort", CUInt(8080))
        End Try
    End Sub
End Class
