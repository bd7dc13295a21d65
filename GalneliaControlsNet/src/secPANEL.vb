''' <summary>
''' Panel subclass with no added members; it behaves exactly like Panel.
''' </summary>
Public Class secPANEL
    Inherits Panel
End Class
