Imports MathFramework
Imports Grandshot2.Math

Namespace Gaming.Creators
    ''' <summary>
    ''' Describes a match; Game.Reset builds its persons, cars, world geoms and turrets from it.
    ''' </summary>
    Public Class GameCreator
        Public Persons As New List(Of PersonCreator)
        Public Cars As New List(Of CarCreator)
        Public World As New List(Of GeomCreator)
        Public Turrets As New List(Of TurretCreator)
        ''' <summary>
        ''' Only read for sub-creators, which Game.UpdateSubCreators adds once this fires.
        ''' </summary>
        Public Triger As CreatorTriger

        Public ReadOnly Property PersonsOnly As Boolean
            Get
                Return Cars.Count = 0 AndAlso World.Count = 0 AndAlso Turrets.Count = 0
            End Get
        End Property

        Public Sub Add(ByVal P As PersonCreator)
            Persons.Add(P)
        End Sub
        Public Sub Add(ByVal G As GeomCreator)
            World.Add(G)
        End Sub
        Public Sub Add(ByVal C As CarCreator)
            Cars.Add(C)
        End Sub

        ''' <summary>
        ''' One obstacle per 400 units of width, 200 or more from the side walls: half are static
        ''' blocks standing on the floor, no higher than 120, so no person or car (at 0.8 of the
        ''' height) starts inside one, and none within 100 of the car's drop point (0.8 of the
        ''' width), whose edge would roll the landing car onto its roof; the rest are loose boxes
        ''' and balls dropped from above.
        ''' </summary>
        Public Sub CreateRandom(ByVal CanvasSize As Vector2)
            For i As Integer = 1 To CInt(CanvasSize.X / 400)
                Dim X As Single = 200 + Rnd() * (CanvasSize.X - 400)
                Dim Size As New Vector2(60 + Rnd() * 240, 40 + Rnd() * 80)
                If Rnd() < 0.5F Then
                    If X < CanvasSize.X * 0.8F + 100 AndAlso X + Size.X > CanvasSize.X * 0.8F - 100 Then Continue For
                    Dim Block As New BoxGeomCreator(New Box(X, CanvasSize.Y - Size.Y, Size.X, Size.Y), 0)
                    Block.IsStatic = True
                    Add(Block)
                ElseIf Rnd() < 0.5F Then
                    Add(New BoxGeomCreator(New Box(X, 100, Size.Y * 0.4F, Size.Y * 0.4F), 0.01F))
                Else
                    Add(New CircleGeomCreator(New Vector2(X, 100), Size.Y * 0.2F, 0.01F))
                End If
            Next
        End Sub
    End Class
End Namespace
