' Builds the mouse-to-row delegate that Menu needs. It closes over a Drawer and a
' screen-to-menu-box function, so the rows follow the current screen size.
Imports MathFramework
Namespace NewMainMenu
    Public Class GetIndexAtMouseCreator
        Private Drawer As Drawer
        Private GetMenuBox As Func(Of Vector2, Math.Box)

        Public Sub New(Drawer As Drawer, GetMenuBox As Func(Of Vector2, Math.Box))
            Me.Drawer = Drawer
            Me.GetMenuBox = GetMenuBox
        End Sub

        Private Function _GetIndexAtMousePos(MousePos As Vector2) As Integer
            Dim Scr = Drawer.GetScreenSize()

            Dim Y = MousePos.Y
            Dim Size = GetMenuBox(Scr)
            Dim H = Drawer.GetTextHeight(TextType.SmallText) * 1.3F

            Y -= Size.Y + 16



            ' Only Y is used. Example: box top 200 and text height 20 give H = 26; mouse Y 260
            ' gives 44, floor 1, minus 1, row 0, while Y 230 gives −1.
            Return CInt(Math.Geo.Floor(Y / H) - 1)

        End Function

        Public ReadOnly Property GetIndexAtMousePos As Menu.GetMenuIndexAtMousePos
            Get
                Return AddressOf _GetIndexAtMousePos
            End Get
        End Property
    End Class
End Namespace
