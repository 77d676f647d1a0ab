''' <summary>
''' Adds nothing to Contract; PComponent derives from it.
''' </summary>
Public Class Component
    Inherits Contract

End Class
