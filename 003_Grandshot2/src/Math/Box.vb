' Axis-aligned rectangle stored as two corners, Min and Max, from which every size and position
' property is derived. Setters either move both corners together (Center, X, Y, Position) or move
' only Max while Min stays put (Width, Height, Size). Overlap, containment and distance queries
' compare corners directly and count edges as inside. A Farseer AABB converts implicitly, so both
' types share these tests.
Imports MathFramework
Imports FarseerGames.FarseerPhysics.Collisions

Namespace Math
Public Structure Box
    Public Min As Vector2
    Public Max As Vector2
    ''' <summary>
    ''' Min is the given corner and Max is offset by the size, e.g. Box(10, 20, 30, 40) gives Min
    ''' (10,20) and Max (40,60). A negative Width or Height is not rejected and leaves Max below
    ''' Min.
    ''' </summary>
    Sub New(ByVal X As Single, ByVal Y As Single, ByVal Width As Single, ByVal Height As Single)
        Min.X = X
        Min.Y = Y
        Max.X = X + Width
        Max.Y = Y + Height
    End Sub
    Sub New(ByVal Min As Vector2, ByVal Max As Vector2)
        Me.Min = Min
        Me.Max = Max
    End Sub
    Public Shared Function FromPosSize(ByVal Pos As Vector2, ByVal Size As Vector2) As Box
        Return New Box(Pos, Pos + Size)
    End Function
    Public Property Center() As Vector2
        Get
            Return (Max + Min) * 0.5F
        End Get
        Set(ByVal Value As Vector2)
            ' Shifts both corners by the gap to the new center so the size is kept, e.g. box
            ' (0,0)-(4,2), center (2,1), moved to (5,5) becomes (3,4)-(7,6).
            Dim Off As Vector2 = Value - Center
            Min += Off
            Max += Off
        End Set
    End Property
    Public Property Width() As Single
        Get
            Return Max.X - Min.X
        End Get
        Set(ByVal Value As Single)
            ' Only Max moves, so the box grows or shrinks from its Min edge.
            Max.X = Min.X + Value
        End Set
    End Property
    Public Property Height() As Single
        Get
            Return Max.Y - Min.Y
        End Get
        Set(ByVal Value As Single)
            Max.Y = Min.Y + Value
        End Set
    End Property
    Public Property Size() As Vector2
        Get
            Return Max - Min
        End Get
        Set(ByVal Value As Vector2)
            Max = Min + Value
        End Set
    End Property
    Public Property X() As Single
        Get
            Return Min.X
        End Get
        Set(ByVal Value As Single)
            Dim Off As Single = Value - Min.X
            Min.X += Off
            Max.X += Off
        End Set
    End Property
    Public Property Y() As Single
        Get
            Return Min.Y
        End Get
        Set(ByVal Value As Single)
            Dim Off As Single = Value - Min.Y
            Min.Y += Off
            Max.Y += Off
        End Set
    End Property
    Public Property Position() As Vector2
        Get
            Return Min
        End Get
        Set(ByVal Value As Vector2)
            Dim Off As Vector2 = Value - Min
            Min += Off
            Max += Off
        End Set
    End Property
    ''' <summary>
    ''' True only when all four edges lie within Other; shared edges count as inside.
    ''' </summary>
    Public Function InsideOf(ByVal Other As Box) As Boolean
        Return Min.X >= Other.Min.X AndAlso Min.Y >= Other.Min.Y AndAlso Max.X <= Other.Max.X AndAlso Max.Y <= Other.Max.Y
    End Function
    ''' <summary>
    ''' InsideMinPlane and InsideMaxPlane each test one half of Contains, against the Min and the
    ''' Max corner respectively.
    ''' </summary>
    Public Function InsideMinPlane(ByVal A As Vector2) As Boolean
        Return (A.X >= Min.X AndAlso A.Y >= Min.Y)
    End Function
    Public Function InsideMaxPlane(ByVal A As Vector2) As Boolean
        Return (A.X <= Max.X AndAlso A.Y <= Max.Y)
    End Function
    Public Function IntersectsWith(ByVal Other As Box) As Boolean
        ' Boxes are apart only if they are separated on one axis. The strict comparisons mean
        ' boxes that merely touch along an edge count as intersecting.
        If (Min.X > Other.Max.X OrElse Other.Min.X > Max.X) Then Return False
        If (Min.Y > Other.Max.Y OrElse Other.Min.Y > Max.Y) Then Return False
        Return True
    End Function
    Public Function IntersectsWith(ByVal Other As AABB) As Boolean
        If (Min.X > Other.Max.X OrElse Other.Min.X > Max.X) Then Return False
        If (Min.Y > Other.Max.Y OrElse Other.Min.Y > Max.Y) Then Return False
        Return True
    End Function
    Public Function Contains(ByVal Point As Vector2) As Boolean
        Return (Point.X >= Min.X AndAlso Point.Y >= Min.Y AndAlso Point.X <= Max.X AndAlso Point.Y <= Max.Y)
    End Function
    Public Shared Function Intersect(ByVal A As Box, ByVal B As Box) As Box
        Return New Box(Vector2.Max(A.Min, B.Min), Vector2.Min(A.Max, B.Max))
    End Function
    Public Shared Function Union(ByVal A As Box, ByVal B As Box) As Box
        Return New Box(Vector2.Min(A.Min, B.Min), Vector2.Max(A.Max, B.Max))
    End Function
    ''' <summary>
    ''' If the point lies within the box's vertical span, only the horizontal gap counts, and it is
    ''' zero inside the box; the horizontal span is handled the same way. Otherwise the signs of the
    ''' offset from the center pick the nearest corner. Example: box (0,0)-(2,2) and point (5,6)
    ''' give offset (4,5), so Max is used and the distance is the length of (-3,-4), which is 5.
    ''' </summary>
    Public Function Distance(ByVal Point As Vector2) As Single
        Dim BoxCenter As Vector2 = Me.Center
        Dim HalfSize As Vector2 = (Me.Size) * 0.5F
        Dim D As Vector2 = Point - BoxCenter
        Dim Orient As New Vector2
        If System.Math.Abs(D.Y) <= HalfSize.Y Then
            If Point.X < Min.X Then Return Min.X - Point.X
            If Point.X > Max.X Then Return Point.X - Max.X
            Return 0.0F
        ElseIf System.Math.Abs(D.X) <= HalfSize.X Then
            If Point.Y < Min.Y Then Return Min.Y - Point.Y
            If Point.Y > Max.Y Then Return Point.Y - Max.Y
            Return 0.0F
        End If
        If D.X < 0.0F Then
            If D.Y < 0.0F Then
                Orient = Min - Point
                Return Orient.Length
            Else
                Orient = New Vector2(Min.X, Max.Y)
                Orient -= Point
                Return Orient.Length
            End If
        Else
            If D.Y < 0.0F Then
                Orient = New Vector2(Max.X, Min.Y)
                Orient -= Point
                Return Orient.Length
            Else
                Orient = Max - Point
                Return Orient.Length
            End If
        End If
    End Function

    Public Shared Operator =(ByVal A As Box, ByVal B As Box) As Boolean
        Return (A.Min = B.Min AndAlso A.Max = B.Max)
    End Operator
    Public Shared Operator <>(ByVal A As Box, ByVal B As Box) As Boolean
        Return (A.Min <> B.Min OrElse A.Max <> B.Max)
    End Operator
    ''' <summary>
    ''' Translates by B, keeping Width and Height.
    ''' </summary>
    Public Shared Operator +(ByVal A As Box, ByVal B As Vector2) As Box
        Return New Box(A.X + B.X, A.Y + B.Y, A.Width, A.Height)
    End Operator

    ''' <summary>
    ''' Declared without a type, so this zero-size box at the origin is returned as Object.
    ''' </summary>
    Public Shared ReadOnly Property Empty()
        Get
            Return New Box(Vector2.Zero, Vector2.Zero)
        End Get
    End Property

    Public Shared Widening Operator CType(ByVal Other As AABB) As Box
        Return New Box(Other.Min, Other.Max)
    End Operator

End Structure
End Namespace
