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
