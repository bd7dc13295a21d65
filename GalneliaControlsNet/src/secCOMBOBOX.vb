''' <summary>
''' ComboBox subclass with no added members; behaves exactly like ComboBox.
''' </summary>
Public Class secCOMBOBOX
    Inherits ComboBox
End Class
