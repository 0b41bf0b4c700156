' Navigation state machine over a SubMenu tree. Each Update reads keyboard presses, then mouse
' movement and clicks. It moves ActualMenu.Selected, goes down or up the tree, and raises events:
' PlayMenuClicker on selection changes, PlayMenuEnter on activation, and MenuItemClick with a leaf
' item's name. The row under the mouse comes from the injected GetIndexAtMouse delegate.
Imports MathFramework.Vector2
Imports Grandshot2.UI
Imports Grandshot2.UI.Keyboard
Imports Grandshot2.UI.Mouse
Namespace NewMainMenu
    Public Class Menu
        Private UI As UIConnection
        Public Keys As KeyboardControls
        Public Delegate Function GetMenuIndexAtMousePos(MousePos As MathFramework.Vector2) As Integer
        Public GetIndexAtMouse As GetMenuIndexAtMousePos

        Public timeSinceClick As Single = 0
        Public Event PlayMenuClicker()
        Public Event PlayMenuEnter()
        Public Event MenuItemClick(Name As String)

        Public ActualMenu As SubMenu
        ' Shared by the main and pause menus, so that the click that leaves one is not a new click in
        ' the other.
        Shared LastMouse As MouseState
        ''' <summary>
        ''' True when the mouse is above the first row inside a submenu, where the last item (the
        ''' back entry) gets selected.
        ''' </summary>
        Public TitleSelected As Boolean = False
        Private S As New Stopwatch
        Public Sub New(UI As UIConnection, Keys As KeyboardControls, Menu As SubMenu, GetMenuIndex As GetMenuIndexAtMousePos)
            Me.UI = UI
            Me.Keys = Keys
            ActualMenu = Menu
            GetIndexAtMouse = GetMenuIndex

        End Sub

        Public Sub Update()
            ' Seconds since the previous Update, accumulated until EnterAction sets it back to
            ' zero.
            timeSinceClick += S.ElapsedTicks / Stopwatch.Frequency
            S.Reset()
            S.Start()
            If Keys.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.Up) Then
                ActualMenu.SelectionUp()
                RaiseEvent PlayMenuClicker()
                TitleSelected = False
            End If

            If Keys.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.Down) Then
                ActualMenu.SelectionDown()
                RaiseEvent PlayMenuClicker()
                TitleSelected = False
            End If

            If Keys.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.Left) Then
                ExitMenu(ActualMenu)
                RaiseEvent PlayMenuClicker()
                TitleSelected = False
            End If

            If Keys.HasBeenPressed(UI.Keyboard, KeyboardControls.ControlsItem.Enter) Then
                EnterAction()
            End If

            Dim MousePos = UI.Mouse.Position
            ' The mouse overrides the selection only when it has moved or the button is down, so a
            ' keyboard choice survives a still mouse.
            If MousePos <> LastMouse.Position Or UI.Mouse.LeftButton Then
                TitleSelected = False

                Dim MouseSelected = GetIndexAtMouse(MousePos)
                If MouseSelected < 0 Then
                    ' Above the first row: in a submenu this picks the last item, which Load makes
                    ' the back entry; at the root it picks nothing.
                    If Not IsNothing(ActualMenu.Parent) Then
                        MouseSelected = ActualMenu.Items.Count - 1
                        TitleSelected = True
                    Else
                        MouseSelected = -1
                    End If
                End If
                ' The rows below the last item select nothing; the clamp on the next line keeps
                ' the value within -1..Count-1.
                If MouseSelected >= ActualMenu.Items.Count Then MouseSelected = -1
                MouseSelected = Math.Geo.Min(Math.Geo.Max(MouseSelected, -1), ActualMenu.Items.Count - 1)

                ' The sound plays only on an actual change, not on every mouse move.
                If MouseSelected <> ActualMenu.Selected Then
                    ActualMenu.Selected = MouseSelected
                    RaiseEvent PlayMenuClicker()

                End If
            End If

            ' Only a press whose button was up at the previous Update counts as a click.
            If UI.Mouse.State.Left And (Not LastMouse.Left) Then
                LastMouse = UI.Mouse.State
                EnterAction()
            End If

            LastMouse = UI.Mouse.State
        End Sub
        Private Sub EnterAction()
            timeSinceClick = 0
            ' With nothing selected (-1), activation does nothing and plays no sound. A leaf,
            ' including the _BACK_ item, reports its name and then climbs one level, which is how
            ' back works. An item with SubItems is entered instead.
            If ActualMenu.Selected <> -1 Then
                If IsNothing(ActualMenu.SelectedItem.SubItems) Then
                    RaiseEvent MenuItemClick(ActualMenu.SelectedItem.Name)
                    ExitMenu(ActualMenu)
                Else
                    EnterMenu(ActualMenu)

                End If
                RaiseEvent PlayMenuEnter()
                TitleSelected = False
            End If
        End Sub
        ''' <summary>
        ''' ByRef: replaces the caller's reference with the selected item's submenu and links it
        ''' back so ExitMenu can return. It requires a valid selection whose SubItems is not null.
        ''' </summary>
        Public Shared Sub EnterMenu(ByRef ActualMenu As SubMenu)
            Dim OldMenu = ActualMenu
            ActualMenu = ActualMenu.SelectedItem.SubItems
            ActualMenu.Parent = OldMenu
        End Sub

        ''' <summary>
        ''' At the root ActualMenu is left unchanged. The parent keeps its Selected, so the cursor
        ''' returns to the entry used to go down.
        ''' </summary>
        Public Shared Sub ExitMenu(ByRef ActualMenu As SubMenu)
            If Not IsNothing(ActualMenu.Parent) Then
                ActualMenu = ActualMenu.Parent
            End If
        End Sub
    End Class
End Namespace
