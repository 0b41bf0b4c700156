' Wraps a test that is checked on each update until it first succeeds, then stays latched as
' triggered until Reset clears it. The test is either supplied directly or built from a horizontal
' position.
Namespace Gaming.Creators
    Public Class CreatorTriger
        Public HasTrigered As Boolean
        Public HasProcesed As Boolean

        Private Activator As ActivateTrigerDelegate

        Public Sub New(ByVal Activator As ActivateTrigerDelegate)
            Me.Activator = Activator
        End Sub
        ''' <summary>
        ''' Builds a test that fires once the main person's X coordinate is strictly greater than
        ''' Position: with Position 100, an X of 100 does not fire but an X of 100.5 does.
        ''' </summary>
        Public Sub New(ByVal Position As Single)
            Activator = (New PositionTrigerFactory(Position)).Activator
        End Sub
        Public Sub Update(ByVal Game As Game)
            If Not HasTrigered Then
                If Activator(Game, Game.MainPerson) Then
                    HasTrigered = True
                End If
            End If
        End Sub
        Private Class PositionTrigerFactory
            Private Position As Single
            Private _Activator As ActivateTrigerDelegate

            Public Sub New(ByVal Position As Single)
                Me.Position = Position
                _Activator = AddressOf Triger
            End Sub
            Private Function Triger(ByVal Game As Game, ByVal MainPerson As Person) As Boolean
                Return MainPerson.Pos.X > Position
            End Function

            Public ReadOnly Property Activator() As ActivateTrigerDelegate
                Get
                    Return _Activator
                End Get
            End Property
        End Class
        Public Delegate Function ActivateTrigerDelegate(ByVal Game As Game, ByVal MainPerson As Person) As Object
        ''' <summary>
        ''' Clears both flags so the trigger can fire again; HasProcesed is cleared here but is not
        ''' set anywhere in this class.
        ''' </summary>
        Public Sub Reset()
            HasTrigered = False
            HasProcesed = False
        End Sub
    End Class

End Namespace
