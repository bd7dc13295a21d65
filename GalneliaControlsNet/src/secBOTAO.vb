''' <summary>
''' Button subclass with no added members; it behaves exactly like Button.
''' </summary>
Public Class secBOTAO
    Inherits Button
End Class
