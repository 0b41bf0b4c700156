Imports MathFramework
Imports Grandshot2
Imports Grandshot2.Gaming.Weapons
Imports Grandshot2.Physics.Optimizer
Imports FarseerGames.FarseerPhysics
Imports FarseerGames.FarseerPhysics.Collisions

''' <summary>
''' The bullet's ray, the physics optimizer's grids and cache, the Verlet particle, and the
''' averager behind the timing figures.
''' </summary>
Public Class PhysicsTests

    Private Shared Function Block(ByVal Sim As PhysicsSimulator, ByVal X As Single, ByVal Y As Single) As Geom
        ' Places a 100 by 100 static box with its corner at X, Y in the given simulator; the tests
        ' use it as a wall or as a geom the optimizer shows, hides or caches.
        Return Physics.Factory.AddStaticRectangle(Sim, New Math.Box(X, Y, 100, 100))
    End Function

    <Fact>
    Public Sub ABulletWithNoWallAheadHitsNothing()
        Dim B As New Bullet(New Vector2(10, 10), New Vector2(1, 0), 20, 1, 0, 1, 1, 1, BulletType.Bullet)
        Dim NoGeoms As New List(Of Geom)
        ' With an empty geom list, neither the static pass nor the intersection query has anything
        ' to hit.
        B.ComputeStaticIntersection(NoGeoms)
        Assert.Empty(B.GetIntersections(NoGeoms, 1))
    End Sub

    <Fact>
    Public Sub TheGridCoversTheCanvasAndNoMore()
        Dim Cells As New List(Of Math.Box)
        ' With 300 by 300 cells over a 1000 by 1000 canvas, each axis needs 4 cells (1000 / 300 is
        ' about 3.3, rounded up), so there are 16 cells, and the last row and column are cut off
        ' at 1000.
        Dim Grid As New DensityGrid(Of Integer)(New Vector2(300, 300), New Math.Box(0, 0, 1000, 1000))
        Grid.Draw(Sub(B, Density) Cells.Add(B))
        Assert.Equal(16, Cells.Count)
        Assert.All(Cells, Sub(B) Assert.True(B.Max.X <= 1000 AndAlso B.Max.Y <= 1000))
    End Sub

    <Fact>
    Public Sub OnlyGeomsOnCameraAreVisible()
        Dim Sim As New PhysicsSimulator(Vector2.Zero)
        Dim OnCamera = Block(Sim, 100, 100), Below = Block(Sim, 100, 1500)
        ' The zero-length step moves nothing, but it lets the simulator take in the newly added
        ' geoms before the optimizer reads them.
        Sim.Update(0)
        ' The camera spans 0 to 1000 on both axes: the block at Y 100 is inside it, and the block
        ' at Y 1500 is below it.
        Call New Optimizer(New Math.Box(0, 0, 10000, 10000)).BodyInactivity(Sim, 1, New Math.Box(0, 0, 1000, 1000))
        Assert.True(OnCamera.Parameters.Visible)
        Assert.False(Below.Parameters.Visible)
    End Sub

    ''' <summary>
    ''' Both blocks leave the simulator once the camera is off them; the high one only when the
    ''' camera moves to the aside one, which must then come back.
    ''' </summary>
    <Fact>
    Public Sub ACachedGeomComesBackWhenTheCameraReachesIt()
        Dim Sim As New PhysicsSimulator(Vector2.Zero)
        Dim Opt As New Optimizer(New Math.Box(0, 0, 10000, 10000))
        Dim Aside = Block(Sim, 3000, 500), High = Block(Sim, 500, 5000)
        Aside.Parameters.Cache = True
        High.Parameters.Cache = True
        Sim.Update(0)
        Opt.BodyCache(Sim, New Math.Box(0, 0, 1000, 1000))
        Sim.Update(0)
        Assert.Equal({Aside}, Opt.Cache)
        ' This camera spans X 2500 to 3500, which takes in Aside's box at X 3000, so Aside leaves
        ' the cache while High, at Y 5000, is now held.
        Opt.BodyCache(Sim, New Math.Box(2500, 0, 1000, 1000))
        Assert.Equal({High}, Opt.Cache)
    End Sub

    <Fact>
    Public Sub AVerletParticleBouncesOffTheFloor()
        Dim Floor = Block(New PhysicsSimulator(Vector2.Zero), 0, 100)
        ' Falling 5 a step, it is 2 into the floor.
        Dim P As New Physics.VerletParticle(New Vector2(50, 102), New Vector2(1, 5))
        Assert.True(P.Collide(Floor))
        ' The vertical step turns from 5 to -4.5, which is 0.9 of its size reversed, while the
        ' horizontal 1 stays as it was.
        Assert.Equal(New Vector2(1, -4.5F), P.Pos - P.OldPos)
    End Sub

    <Fact>
    Public Sub AVerletParticleOnItsTargetStaysANumber()
        Dim P As New Physics.VerletParticle(New Vector2(50, 50))
        ' The particle sits exactly on the target point, so the distance between them is zero.
        Physics.VerletParticle.ConstraintDistance(P, New Vector2(50, 50), 4)
        Assert.False(Single.IsNaN(P.Pos.X))
    End Sub

    <Fact>
    Public Sub TheFirstAveragesAreTheMeanOfTheSamples()
        Dim A As New Math.Averager(4)
        A.Update(10)
        Assert.Equal(10.0F, A.Average)
        A.Update(20)
        ' After two samples the average is 15, that is (10 + 20) / 2, so early averages divide by
        ' the samples taken rather than by 4, which would give 2.5 and then 7.5.
        Assert.Equal(15.0F, A.Average)
    End Sub

End Class
