Imports MathFramework

Namespace Gaming.AI

    Partial Class AIHelper

        Public Function GetLastKnown(ByVal P As Person) As Vector2
            ' Friends' positions are always current.
            If P.IsFriend(Parent.Team) Then
                LastPersonKnownPositions(P.Index) = P.Pos
            ElseIf CanSee(P) Then
                ' A seen enemy is stored and marked as just seen. Otherwise the stored value is
                ' returned, which is zero for someone never seen or told of.
                LastPersonKnownPositions(P.Index) = P.Pos
                LastTimeInvisibleInfo(P.Index) = 0
            End If
            Return LastPersonKnownPositions(P.Index)
        End Function

        ''' <summary>
        ''' The same sight test as GetLastKnownVelocity: within 650 units, and hidden neither by
        ''' smoke or fire nor by static geometry.
        ''' </summary>
        Protected Function CanSee(ByVal P As Person) As Boolean
            Dim vec As Vector2 = P.Pos - Parent.Pos
            Return vec.Length < 650 AndAlso IsVisibleThroughSmoke(P.Pos) AndAlso IsVisible(P.Pos)
        End Function

    End Class

End Namespace
