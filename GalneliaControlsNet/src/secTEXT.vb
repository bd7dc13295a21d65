''' <summary>
''' TextBox subclass with no added members; behaves exactly like TextBox.
''' </summary>
Public Class secTEXT
    Inherits TextBox
End Class
