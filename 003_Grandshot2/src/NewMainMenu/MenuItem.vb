' One menu entry: Name is what MenuItemClick reports, Text is its label, and a non-null SubItems
' makes it open a submenu.
Namespace NewMainMenu
    Public Class MenuItem
        Public Name As String
        Public Text As String
        Public Position As Integer
        Public SubItems As SubMenu
        Public Type As MenuItemType


        Public Sub New(Name As String, Text As String)
            Me.Name = Name
            Me.Text = Text
        End Sub

    End Class

End Namespace
