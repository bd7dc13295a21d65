''' <summary>
''' Button subclass with no added members; behaves exactly like Button.
''' </summary>
Public Class secFLATBOTAO
    Inherits Button
End Class
