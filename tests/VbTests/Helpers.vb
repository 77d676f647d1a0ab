Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches a form's private handlers and fields, and points the working folder at a part's inputs.
''' </summary>
Public Module Helpers
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Public Function Invoke(target As Object, name As String, ParamArray args() As Object) As Object
        Return target.GetType().GetMethod(name, Flags).Invoke(target, args)
    End Function

    Public Sub Click(form As Object, handler As String)
        Invoke(form, handler, Nothing, EventArgs.Empty)
    End Sub

    Public Function Member(target As Object, name As String) As Object
        Dim f As FieldInfo = target.GetType().GetField(name, Flags)
        If f IsNot Nothing Then Return f.GetValue(target)
        Return target.GetType().GetProperty(name, Flags).GetValue(target)
    End Function

    Public Function Lines(form As Object) As List(Of String)
        Dim box As ListBox = Member(form, "DebugBox")
        Return box.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToList()
    End Function

    Private _standIn As Threading.Thread

    ''' <summary>
    ''' Starts the message server stand-in on localhost:8080 once, serving 004's example as the repository.
    ''' </summary>
    Public Sub StartStandIn()
        If _standIn IsNot Nothing Then Return
        UseFolder("Adaptv6_3local/example")
        Dim lis As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 8080)
        lis.Start()
        Dim repository As String = Environment.CurrentDirectory
        _standIn = New Threading.Thread(Sub() MessageServer.MessageServer.Serve(lis, repository))
        _standIn.IsBackground = True
        _standIn.Start()
    End Sub

    ''' <summary>
    ''' A peer that accepts one connection on port and gives back what it carried.
    ''' </summary>
    Public Function Peer(port As Integer) As Threading.Tasks.Task(Of String)
        Dim lis As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        lis.Start()
        Return Threading.Tasks.Task.Run(Function()
                                            Using c = lis.AcceptTcpClient(), r As New StreamReader(c.GetStream())
                                                lis.Stop()
                                                Return r.ReadToEnd()
                                            End Using
                                        End Function)
    End Function

    Public Function Elem(xml As String) As Xml.XmlElement
        Dim doc As New Xml.XmlDocument()
        doc.LoadXml(xml)
        Return doc.DocumentElement
    End Function

    ''' <summary>
    ''' Runs action and closes each message box it shows, returning their texts.
    ''' </summary>
    Public Function MessageBoxesOf(action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   For Each box In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name.Contains("MessageBox")).ToList()
                                       texts.Add(Member(box, "msgbox_text"))
                                       box.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' Makes the given folder of the checkout (e.g. "Adaptv6_3local/example") the working folder.
    ''' </summary>
    Public Sub UseFolder(relative As String)
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, relative))
            dir = dir.Parent
        End While
        Environment.CurrentDirectory = Path.Combine(dir.FullName, relative)
    End Sub

    Public Sub Put(stream As Stream, piece As String)
        Dim b = Text.Encoding.ASCII.GetBytes(piece)
        stream.Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' Points a class's private shared field (a host or port) at this machine.
    ''' </summary>
    Public Sub SetShared(type As Type, name As String, value As Object)
        type.GetField(name, BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, value)
    End Sub

    ''' <summary>
    ''' A server on port that answers one request with pieces, 300 ms apart.
    ''' </summary>
    Public Function Answering(port As Integer, ParamArray pieces() As String) As Threading.Tasks.Task
        Dim lis As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, port)
        lis.Start()
        Return Threading.Tasks.Task.Run(Sub()
                                            Using c = lis.AcceptTcpClient()
                                                lis.Stop()
                                                c.GetStream().Read(New Byte(9999) {}, 0, 10000)
                                                For Each piece In pieces
                                                    Put(c.GetStream(), piece)
                                                    Threading.Thread.Sleep(300)
                                                Next
                                            End Using
                                        End Sub)
    End Function

    ''' <summary>
    ''' Sends pieces, 300 ms apart, to a listener on port, and gives back what came back until it closed.
    ''' </summary>
    Public Function SendInPieces(port As Integer, ParamArray pieces() As String) As Threading.Tasks.Task(Of String)
        Return Threading.Tasks.Task.Run(Function()
                                            Using c As New Net.Sockets.TcpClient()
                                                c.Connect(Net.IPAddress.Loopback, port)
                                                c.ReceiveTimeout = 5000
                                                For Each piece In pieces
                                                    Threading.Thread.Sleep(300)
                                                    Put(c.GetStream(), piece)
                                                Next
                                                Return New StreamReader(c.GetStream()).ReadToEnd()
                                            End Using
                                        End Function)
    End Function
End Module
