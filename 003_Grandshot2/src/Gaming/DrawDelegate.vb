' Callback signatures for drawing a single Farseer Geom or a whole Game.
Imports FarseerGames.FarseerPhysics.Collisions
Namespace Gaming
Public Delegate Sub GeomDrawer(ByVal Geom As Geom)
Public Delegate Sub ScreenDrawer(ByVal Game As Game)
End Namespace
