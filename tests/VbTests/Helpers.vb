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
        UseFolder("004_Adaptv63local/example")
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
    ''' Makes the given folder of the checkout (e.g. "004_Adaptv63local/example") the working folder.
    ''' </summary>
    Public Sub UseFolder(relative As String)
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        While Not Directory.Exists(Path.Combine(dir.FullName, relative))
            dir = dir.Parent
        End While
        Environment.CurrentDirectory = Path.Combine(dir.FullName, relative)
    End Sub
End Module
