''' <summary>
''' One link: source and sink component ids and a numeric flow kind.
''' </summary>
Public Class Flow
    Public Origin As UInt32
    Public Destination As UInt32
    Public FlowType As UInt32
End Class
