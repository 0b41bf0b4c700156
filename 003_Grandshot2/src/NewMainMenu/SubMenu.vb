' One level of the menu tree, built by Load from an indented text description. Parent links let
' Menu climb back up, and Selected indexes Items, with -1 meaning nothing is chosen.
Namespace NewMainMenu
    Public Class SubMenu
        Public Parent As SubMenu
        Public Items As New List(Of MenuItem)
        Public Selected As Integer

        Public Shared Function Load(Data As String) As SubMenu

            ' Splitting on both CR and LF with empty entries removed treats CRLF endings and blank
            ' lines alike.
            Dim Lines = Data.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)

            Dim OldTabCount As Integer = 0
            Dim M As New SubMenu
            Dim PM = M
            For i = 0 To Lines.Length - 1
                Dim L = Lines(i)
                Dim TabCount = CountTabs(L)
                L = Mid(L, TabCount + 1)

                ' After its leading tabs, each line is Name>Text; it needs a '>' for s(1) to
                ' exist, and any text after a second '>' is dropped.
                Dim s = L.Split(">"c)


                Dim Diference = TabCount - OldTabCount

                ' Fewer tabs climb one level per tab; more tabs open one new submenu under the
                ' last added item. Example: A>a, then a tabbed B>b, then C>c puts B under A and C
                ' back at the root.
                If Diference < 0 Then
                    For j = 1 To -Diference
                        Menu.ExitMenu(M)

                    Next
                End If

                If Diference > 0 Then
                    M.SelectedItem.SubItems = New SubMenu
                    Menu.EnterMenu(M)
                End If

                M.Items.Add(New MenuItem(s(0), s(1)))
                ' Selected tracks the newest item, so SelectedItem is the parent for a following
                ' deeper line; the first line therefore needs zero tabs.
                M.Selected = M.Items.Count - 1
                OldTabCount = TabCount
            Next
            ' M may end deep in the tree, but PM still holds the root. Selections are reset to 0
            ' before the back items are appended.
            PM.ResetSelection()
            PM.AddBackItem()
            Return PM
        End Function

        Private Shared Function CountTabs(S As String) As Integer
            Dim Tabs As Integer = 0
            For i = 0 To S.Length - 1
                ' Counts only the leading tab characters (code 9).
                If Microsoft.VisualBasic.Asc(S(i)) = 9 Then

                    Tabs += 1
                Else

                    Return Tabs
                End If
            Next

            Return Tabs
        End Function


        Public Sub New()

        End Sub

        Public Sub SelectionUp()
            ' Keeps Selected within 0..Count-1; from -1, SelectionUp stays put and SelectionDown
            ' goes to 0.
            If Selected > 0 Then Selected -= 1
        End Sub


        Public Sub SelectionDown()
            If Selected < Items.Count - 1 Then Selected += 1
        End Sub


        Public Overloads ReadOnly Property SelectedItem As MenuItem
            Get
                ' Selected must be a valid index and -1 throws, so callers check it first.
                Return Items(Selected)
            End Get
        End Property


        Public Sub ResetSelection()
            Selected = 0
            For Each It In Items
                If Not IsNothing(It.SubItems) Then
                    It.SubItems.ResetSelection()
                End If
            Next
        End Sub

        Public Sub AddBackItem()
            For Each It In Items
                If Not IsNothing(It.SubItems) Then
                    It.SubItems.AddBackItem()
                End If
            Next
            If Not IsNothing(Parent) Then
                ' Only submenus get a back entry, placed last, which Menu selects when the mouse
                ' is above the first row.
                Items.Add(New MenuItem("_BACK_", "<"))
            End If
        End Sub

    End Class
End Namespace
