''' <summary>
''' Pairs a parameter type with its value text; both properties read and write the same public
''' fields.
''' </summary>
Public Class PParamInst
    Public _paramType As PParam
    Public _paramValue As String

    Public Sub New(ByRef paramType As PParam, ByVal paramValue As String)
        _paramType = paramType
        _paramValue = paramValue
    End Sub

    Public Property ParamType() As PParam
        Get
            Return _paramType
        End Get
        Set(ByVal Value As PParam)
            _paramType = Value
        End Set
    End Property

    Public Property ParamValue() As String
        Get
            Return (_paramValue)
        End Get
        Set(ByVal Value As String)
            _paramValue = Value
        End Set
    End Property
End Class
