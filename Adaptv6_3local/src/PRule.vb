''' <summary>
''' Keeps the left side, operator and right side separately, with their plain concatenation as the
''' base constraint; both flags start False.
''' </summary>
Public Class PRule
    Inherits Rule
    Public _lhs As String
    Public _oper As String
    Public _rhs As String
    Public _isSpecial As Boolean
    Public _unknownType As Boolean

    Public Sub New(ByVal lhs As String, ByVal oper As String, ByVal rhs As String)
        MyBase.New(lhs + oper + rhs)
        _lhs = lhs
        _oper = oper
        _rhs = rhs
        _isSpecial = False
        _unknownType = False
    End Sub
End Class
