Imports MathFramework

''' <summary>
''' A pair of objects
''' </summary>
Public Structure Pair(Of T)
	''' <summary>
	''' Both members share one type. The two-type overload allows different types.
	''' </summary>
	Public A As T, B As T

	Sub New(ByVal A As T, ByVal B As T)
		Me.A = A
		Me.B = B
	End Sub

End Structure

''' <summary>
''' A pair of objects
''' </summary>
Public Structure Pair(Of aT, bT)
	Public A As aT, B As bT

	Sub New(ByVal A As aT, ByVal B As bT)
		Me.A = A
		Me.B = B
	End Sub

End Structure

''' <summary>
''' A structure hosting trasformation data for a point
''' </summary>
Public Structure Transform2D

	''' <summary>
	''' Scale[x, y] = point size
	''' </summary>
	Public Scale As Vector2

	''' <summary>
	''' Translation[x, y] = point translation
	''' </summary>
	Public Translation As Vector2

	''' <summary>
	''' Point rotation (around [0,0] probably)
	''' </summary>
	Public Rotation As Single

	''' <summary>
	''' A Transformation hosts point transformation data. This constructor makes a transformation that alters a point only by translating it.
	''' </summary>
	''' <param name="Translation">A vector2 object contanining translation values for x, y</param>
	Sub New(ByVal Translation As Vector2)
		' Rotation is left at zero and scale at one, so the result only translates.
		Me.Translation = Translation
		Scale = Vector2.One
	End Sub

	''' <summary>
	''' A Transformation hosts point transformation data. This constructor makes a transformation that alters a point only by translating and scaling it.
	''' </summary>
	''' <param name="Translation">A vector2 object contanining translation values for x, y</param>
	''' <param name="Scale">A vector2 object contanining scale values for x, y</param>
	Sub New(ByVal Translation As Vector2, ByVal Scale As Vector2)
		Me.Translation = Translation
		Me.Scale = Scale
	End Sub

	''' <summary>
	''' A Transformation hosts point transformation data. This constructor makes a transformation that alters a point by translating, scaling and rotating it.
	''' </summary>
	''' <param name="Translation">A vector2 object contanining translation values for x, y</param>
	''' <param name="Scale">A vector2 object contanining scale values for x, y</param>
	''' <param name="Rotation">An angle value in radians</param>
	Sub New(ByVal Translation As Vector2, ByVal Scale As Vector2, ByVal Rotation As Single)
		Me.Translation = Translation
		Me.Scale = Scale
		Me.Rotation = Rotation
	End Sub

	''' <summary>
	''' Transforms a Point
	''' </summary>
	''' <param name="Point">The [x, y] cordinates of the point</param>
	Sub Transform(ByRef Point As Vector2)
		' Translate first, then scale, then rotate about the origin, so the translation is
		' scaled and rotated too. Translation (1,0), Scale (2,2), Rotation 0 maps (1,1) to
		' (4,2).
		Point += Translation
		Point *= Scale
		' The old X is kept because Point.X is overwritten before Y is computed.
		Dim TempX As Single = Point.X
		Point.X = System.Math.Cos(Rotation) * Point.X - System.Math.Sin(Rotation) * Point.Y
		Point.Y = System.Math.Sin(Rotation) * TempX + System.Math.Cos(Rotation) * Point.Y
	End Sub

	''' <summary>
	''' Inverse Transforms  a Point
	''' </summary>
	''' <param name="Point">The [x, y] cordinates of the point</param>
	Sub InverseTransform(ByRef Point As Vector2)
		' Undoes the steps in reverse order: unrotate, unscale, then untranslate.
		Dim TempX As Single = Point.X
		Point.X = System.Math.Cos(-Rotation) * Point.X - System.Math.Sin(-Rotation) * Point.Y
		Point.Y = System.Math.Sin(-Rotation) * TempX + System.Math.Cos(-Rotation) * Point.Y
		' Every Scale component must be nonzero for this to invert.
		Point /= Scale
		Point -= Translation
	End Sub

	''' <summary>
	''' An empty coordinate transformation
	''' </summary>
	Public Shared ReadOnly Property Empty() As Transform2D
		Get
			' Unit scale with zero translation and rotation leaves points unchanged. A default
			' Transform2D has zero scale instead, which collapses points and cannot be
			' inverted.
			Return New Transform2D(Vector2.Zero)
		End Get
	End Property

End Structure
