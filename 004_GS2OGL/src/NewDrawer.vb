' Implements the game's abstract Drawer on OpenGL through Tao, drawing shapes and text in pixel
' coordinates on a SimpleOpenGlControl. NewDrawer sets up a top-left-origin orthographic
' projection and alpha blending once, then sends each primitive as immediate-mode vertices through
' SetColor and SetVertex. Text goes through SpriteFont, which packs glyphs into one bitmap,
' uploads it as a texture and draws each character as a textured quad. Blend mode is shared GL
' state: the fire and smoke calls switch to additive blending, and their matching stop calls
' restore the default.
Imports System.Drawing.Drawing2D
Imports Grandshot2
Imports System.Drawing.Imaging
Imports Grandshot2.Math
Imports MathFramework
Imports Tao.OpenGl

Public Class NewDrawer
    Inherits Drawer
    Public Control As Tao.Platform.Windows.SimpleOpenGlControl
    Private SmallTextFont As SpriteFont
    Private MenuItemFont As SpriteFont
    Private TitleFont As SpriteFont
    Private Const PI As Single = CSng(System.Math.PI)

    ''' <summary>
    ''' Any TextType without its own case falls back to the small text font.
    ''' </summary>
    Public Function GetFont(ByVal Type As TextType) As SpriteFont
        Select Case Type
            Case Grandshot2.TextType.SmallText
                Return SmallTextFont
            Case Grandshot2.TextType.MenuItem
                Return MenuItemFont
            Case Grandshot2.TextType.Title
                Return TitleFont
        End Select
        Return SmallTextFont
    End Function

    ''' <summary>
    ''' Every GL call here acts on the current context, so the control's context must already be
    ''' current when this runs, including for the SpriteFont textures made at the end.
    ''' </summary>
    Public Sub New(ByVal Panel1 As Tao.Platform.Windows.SimpleOpenGlControl)
        Control = Panel1
        Gl.glClearColor(0, 0, 0, 1)
        Gl.glPolygonMode(Gl.GL_FRONT_AND_BACK, Gl.GL_FILL)
        Gl.glViewport(0, 0, Panel1.Width, Panel1.Height)

        Gl.glMatrixMode(Gl.GL_PROJECTION)
        Gl.glLoadIdentity()
        ' Bottom and top are swapped, so y grows downward and one unit is one pixel of the
        ' control's size at construction time.
        Glu.gluOrtho2D(0, Panel1.Width, Panel1.Height, 0)

        Gl.glMatrixMode(Gl.GL_MODELVIEW)
        Gl.glEnable(Gl.GL_BLEND)
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)
        SmallTextFont = New SpriteFont(New Drawing.Font("OCR A Extended", 10))
        MenuItemFont = New SpriteFont(New Drawing.Font("OCR A Extended", 12))
        TitleFont = New SpriteFont(New Drawing.Font("Niagara Solid", 72))
    End Sub

    ''' <summary>
    ''' Resets modelview to identity, undoing any ApplyTransforms, so later vertices are plain
    ''' screen pixels.
    ''' </summary>
    Public Overrides Sub BeginDrawScreenSpace()
        Gl.glLoadIdentity()
    End Sub

    Public Overrides Sub DrawCircle(ByVal Position As Vector2, ByVal Radius As Single, ByVal Color As MathFramework.Vector4, _
                                    ByVal Width As Single, ByVal Sides As Integer)
        Dim Angle As Single
        ' Loops 0 to Sides inclusive, so Sides+1 ring points make Sides quads, and the last point
        ' lands on the first at 2π, closing the ring.
        Dim Theta As Single = (PI * 2) / Sides
        Gl.glBegin(Gl.GL_QUADS)
        SetColor(Color)
        Dim Last1 As Vector2, Last2 As Vector2
        For I = 0 To Sides
            Dim T = Geo.GetVector(Angle)
            Dim Normal = T
            T *= Radius
            T += Position
            ' Offsets each ring point radially by half Width both ways, so the band is Width thick
            ' and centred on Radius, for example 8 to 12 for Radius 10 and Width 4 with a unit
            ' direction vector.
            Normal *= (Width * 0.5F)
            Dim Point1 = T + Normal, Point2 = T - Normal
            If I > 0 Then
                SetVertex(Last1)
                SetVertex(Point1)
                SetVertex(Point2)
                SetVertex(Last2)
            End If
            Last1 = Point1
            Last2 = Point2
            Angle += Theta
        Next
        Gl.glEnd()
    End Sub

    Public Overrides Sub DrawGradientLine(ByVal P1 As MathFramework.Vector2, ByVal P2 As MathFramework.Vector2, ByVal Color1 As MathFramework.Vector4, ByVal Color2 As MathFramework.Vector4, ByVal Width As Single)
        ' P1 and P2 must differ or the normalized direction is undefined; the normal is half
        ' Width, so the quad's full thickness is Width.
        Dim Normal = RightNormal(Vector2.Normalize(P1 - P2)) * Width * 0.5F
        Gl.glBegin(Gl.GL_QUADS)
        SetColor(Color1)
        SetVertex(P1 - Normal)
        SetVertex(P1 + Normal)
        SetColor(Color2)
        SetVertex(P2 + Normal)
        SetVertex(P2 - Normal)
        Gl.glEnd()
    End Sub

    ''' <summary>
    ''' Rotates V by a quarter turn, for example (1,0) to (0,1), giving the perpendicular used to
    ''' widen lines.
    ''' </summary>
    Private Function RightNormal(ByVal V As Vector2) As Vector2
        Return New Vector2(-V.Y, V.X)
    End Function

    Public Overrides Sub DrawLine(ByVal P1 As MathFramework.Vector2, ByVal P2 As MathFramework.Vector2, ByVal Color As MathFramework.Vector4, ByVal Width As Single)
        Dim Normal = RightNormal(Vector2.Normalize(P1 - P2)) * Width * 0.5F
        Gl.glBegin(Gl.GL_QUADS)
        SetColor(Color)
        SetVertex(P1 + Normal)
        SetVertex(P2 + Normal)
        SetVertex(P2 - Normal)
        SetVertex(P1 - Normal)
        Gl.glEnd()
    End Sub

    Public Overrides Sub DrawText(ByVal Text As String, ByVal Position As MathFramework.Vector2, ByVal Type As TextType, ByVal Color As MathFramework.Vector4)
        SetColor(Color)
        ' The font texture is combined with the current GL colour, so the colour must be set
        ' before Draw emits its quads.
        GetFont(Type).Draw(Text, Position)
    End Sub

    ''' <summary>
    ''' Unlike the line methods, Width is used as the cap radius here, so the capsule is 2×Width
    ''' thick.
    ''' </summary>
    Public Overrides Sub FillCapsule(ByVal P1 As MathFramework.Vector2, ByVal P2 As MathFramework.Vector2, ByVal Color As MathFramework.Vector4, ByVal CenterColor As MathFramework.Vector4, ByVal Width As Single)
        Dim NumSides As Integer = 4
        NumSides *= 2
        Dim V = P2 - P1
        ' Starts half a step off the axis, rotated so P1's vertices face away from P2. With P2
        ' straight right of P1, Theta is 5π/8, P1 gets angles 5π/8 to 11π/8 (left side) and P2
        ' gets 13π/8 to 19π/8 (right side).
        Dim Theta = ((PI * 2) / NumSides) * 0.5F
        Theta += System.Math.Atan2(V.Y, V.X) - (PI / 2) + PI
        Dim Inc = PI * 2 / NumSides
        Dim Last1, Last2 As Vector2
        Gl.glBegin(Gl.GL_TRIANGLE_FAN)
        SetColor(CenterColor)
        SetVertex(P1)
        SetColor(Color)
        For I As Integer = 0 To NumSides / 2 - 1
            Dim T = Geo.GetVector(I * Inc + Theta)
            T *= Width
            T += P1
            SetVertex(T)
            ' Keeps the first and last rim vertices of P1's cap to join the side quads below.
            If I = 0 Then Last1 = T Else If I = NumSides / 2 - 1 Then Last2 = T
        Next
        Gl.glEnd()

        Gl.glBegin(Gl.GL_TRIANGLE_FAN)
        SetColor(CenterColor)
        SetVertex(P2)
        SetColor(Color)
        Dim Last3, Last4 As Vector2
        For I As Integer = NumSides / 2 To NumSides - 1
            Dim T = Geo.GetVector(I * Inc + Theta)
            T *= Width
            T += P2
            SetVertex(T)
            If I = NumSides / 2 Then Last3 = T Else If I = NumSides - 1 Then Last4 = T
        Next
        Gl.glEnd()

        ' Two quads fill the body between the caps, each running from the axis (centre colour) to
        ' one side edge (rim colour), so colour fades across the capsule's width.
        Gl.glBegin(Gl.GL_QUADS)
        SetColor(CenterColor)
        SetVertex(P1)
        SetVertex(P2)
        SetColor(Color)
        SetVertex(Last3)
        SetVertex(Last2)
        SetColor(CenterColor)
        SetVertex(P1)
        SetVertex(P2)
        SetColor(Color)
        SetVertex(Last4)
        SetVertex(Last1)
        Gl.glEnd()
    End Sub

    ''' <summary>
    ''' All eight points, four around P1 then four around P2, form one convex outline, which
    ''' GL_POLYGON needs to fill correctly.
    ''' </summary>
    Public Overrides Sub FillCapsule(ByVal P1 As MathFramework.Vector2, ByVal P2 As MathFramework.Vector2, ByVal Color As MathFramework.Vector4, ByVal Width As Single)
        Dim NumSides As Integer = 4
        NumSides *= 2
        Dim V = P2 - P1
        Dim Theta = ((PI * 2) / NumSides) * 0.5F
        Theta += System.Math.Atan2(V.Y, V.X) - (PI / 2) + PI
        Dim Inc = PI * 2 / NumSides
        Gl.glBegin(Gl.GL_POLYGON)
        SetColor(Color)
        For I = 0 To NumSides - 1
            Dim T = Geo.GetVector(I * Inc + Theta)
            T *= Width
            If I < NumSides / 2 Then T += P1 Else T += P2
            SetVertex(T)
        Next
        Gl.glEnd()
    End Sub

    Public Overrides Sub FillCircle(ByVal Position As MathFramework.Vector2, ByVal Radius As Single, ByVal Color As MathFramework.Vector4, ByVal Sides As Integer)
        Dim Theta As Single
        Dim Inc As Single = (PI * 2) / Sides
        ' Sides points from angle 0 make the outline; GL_POLYGON closes it, so no repeated point
        ' is needed.
        Gl.glBegin(Gl.GL_POLYGON)
        SetColor(Color)
        For I = 0 To Sides - 1
            Dim T = Geo.GetVector(Theta)
            T *= Radius
            T += Position
            SetVertex(T)
            Theta += Inc
        Next
        Gl.glEnd()
    End Sub

    Public Overrides Sub FillCircle(ByVal Position As MathFramework.Vector2, ByVal Radius As Single, ByVal Color As MathFramework.Vector4, ByVal CenterColor As MathFramework.Vector4, ByVal Sides As Integer)
        Dim Theta As Single
        Dim Inc As Single = (PI * 2) / Sides
        Gl.glBegin(Gl.GL_TRIANGLE_FAN)
        SetColor(CenterColor)
        SetVertex(Position)
        SetColor(Color)
        ' Unlike the flat fill, this loops to Sides inclusive, repeating the first rim point to
        ' close the fan.
        For I = 0 To Sides
            Dim T = Geo.GetVector(Theta)
            T *= Radius
            T += Position
            SetVertex(T)
            Theta += Inc
        Next
        Gl.glEnd()
    End Sub

    Public Overrides Sub FillDoubleRadiusCircle(ByVal Position As MathFramework.Vector2, ByVal MinRadius As Single, ByVal MaxRadius As Single, ByVal CenterColor As MathFramework.Vector4, ByVal OutterColor As MathFramework.Vector4, ByVal Sides As Integer)
        FillCircle(Position, MaxRadius, (CenterColor + OutterColor) * 0.5, Sides)
    End Sub

    Public Overrides Sub FillGradientRectangle(ByVal Rect As Grandshot2.Math.Box, ByVal Color1 As MathFramework.Vector4, ByVal Color2 As MathFramework.Vector4, ByVal IsVertical As Boolean)
        Gl.glBegin(Gl.GL_QUADS)
        Dim V1 = Rect.Min, V2 = Rect.Max
        ' Vertical puts Color1 on the Min.Y edge (top, given the flipped projection) and Color2 on
        ' Max.Y; otherwise Color1 is on the Min.X side and Color2 on Max.X, with GL blending
        ' between them.
        If IsVertical Then
            SetColor(Color1)
            Gl.glVertex2f(V1.X, V1.Y)
            Gl.glVertex2f(V2.X, V1.Y)
            SetColor(Color2)
            Gl.glVertex2f(V2.X, V2.Y)
            Gl.glVertex2f(V1.X, V2.Y)
        Else
            SetColor(Color1)
            Gl.glVertex2f(V1.X, V2.Y)
            Gl.glVertex2f(V1.X, V1.Y)
            SetColor(Color2)
            Gl.glVertex2f(V2.X, V1.Y)
            Gl.glVertex2f(V2.X, V2.Y)
        End If
        Gl.glEnd()
    End Sub

    Private Sub SetColor(ByVal Color As MathFramework.Vector4)
        Gl.glColor4f(Color.X, Color.Y, Color.Z, Color.W)
    End Sub

    Private Sub SetVertex(ByVal V As MathFramework.Vector2)
        Gl.glVertex2f(V.X, V.Y)
    End Sub

    ''' <summary>
    ''' Vertices go to GL_POLYGON in array order, so the outline should be convex and ordered around
    ''' its edge.
    ''' </summary>
    Public Overrides Sub FillPolygon(ByVal Polygon() As MathFramework.Vector2, ByVal Color As MathFramework.Vector4)
        SetColor(Color)
        Gl.glBegin(Gl.GL_POLYGON)
        For Each V In Polygon
            Gl.glVertex2f(V.X, V.Y)
        Next
        Gl.glEnd()
    End Sub

    Public Overrides Sub FillRectangle(ByVal Rect As Grandshot2.Math.Box, ByVal Color As MathFramework.Vector4)
        SetColor(Color)
        Gl.glBegin(Gl.GL_QUADS)
        Dim V1 = Rect.Min, V2 = Rect.Max
        Gl.glVertex2f(V1.X, V1.Y)
        Gl.glVertex2f(V2.X, V1.Y)
        Gl.glVertex2f(V2.X, V2.Y)
        Gl.glVertex2f(V1.X, V2.Y)
        Gl.glEnd()
    End Sub

    ''' <summary>
    ''' Matches the projection's pixel units only while the control keeps the size it had when the
    ''' constructor set the projection.
    ''' </summary>
    Public Overrides Function GetScreenSize() As MathFramework.Vector2
        Return New Vector2(Control.Width, Control.Height)
    End Function

    Public Overrides Function GetTextHeight(ByVal Type As TextType) As Single
        Dim Font = GetFont(Type)
        Return Font.Height
    End Function

    Public Overrides Function GetTextSize(ByVal Text As String, ByVal Type As TextType) As MathFramework.Vector2
        Dim Font = GetFont(Type)
        ' Height is the font's line height no matter what the text contains.
        Return New Vector2(Font.GetTextWidth(Text), Font.Height)
    End Function

    Public Sub ApplyTransforms(ByVal T As Transform2D)
        ' Clamps each scale component to at least 0.01 so an axis never collapses to zero.
        T.Scale = Vector2.Max(T.Scale, Vector2.One * 0.01!)
        Gl.glLoadIdentity()
        Gl.glScalef(T.Scale.X, T.Scale.Y, 1)
        ' Scale is applied before translation in the matrix, so a vertex v ends at
        ' Scale×(v+Translation); with scale 2 and translation 10 the origin lands at 20.
        Gl.glTranslatef(T.Translation.X, T.Translation.Y, 0)
    End Sub

    Public Overrides Sub StartDrawingFire()
        ' Additive blending, so overlapping particles brighten toward white; each start must be
        ' followed by the matching stop to restore the default.
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE)
    End Sub

    Public Overrides Sub StartDrawingSmoke()
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE)
    End Sub

    Public Overrides Sub StopDrawingFire()
        ' Restores the standard alpha blending set in the constructor.
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)
    End Sub

    Public Overrides Sub StopDrawingSmoke()
        Gl.glBlendFunc(Gl.GL_SRC_ALPHA, Gl.GL_ONE_MINUS_SRC_ALPHA)
    End Sub

    Public Overrides Sub BeginScene()
    End Sub

    Public Overrides Sub EndScene()
    End Sub

End Class

Partial Public Class SpriteFont
    ''' <summary>
    ''' Each entry is a glyph rectangle in normalized texture coordinates, indexed by character
    ''' code, so Asc of each drawn character must fall within 0 to 255.
    ''' </summary>
    Private TexCoords(255) As Box
    Private TexIndex As Integer
    Private Bitmap As Bitmap
    Public Height As Single
    ''' <summary>
    ''' Each character advances by only 0.8 of its cell width (less Border), so glyphs overlap their
    ''' padding.
    ''' </summary>
    Private CharSpacing As Single = 0.8F

    Public Sub New(ByVal Font As Font)
        Dim Bmp As Bitmap
        ' Fonts over size 50, such as the 72-point title font, get a 1024-pixel atlas; smaller
        ' fonts get 512.
        If Font.Size > 50 Then Bmp = New Bitmap(1024, 1024, Imaging.PixelFormat.Format32bppArgb) Else Bmp = New Bitmap(512, 512, Imaging.PixelFormat.Format32bppArgb)
        Dim G As Graphics = Graphics.FromImage(Bmp)
        G.SmoothingMode = SmoothingMode.Default
        G.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
        Height = Font.Height
        ' Codes 32 to 161 inclusive, 130 characters, from space upward.
        InitCharacters(GetCharRange(32, 161), Font, G, Bmp)
        G.Dispose()
        Bitmap = Bmp
        ' The bitmap is kept after upload because glyph pixel sizes come from TexCoords times its
        ' dimensions.
        TexIndex = CreateGLTexture(Bmp)
    End Sub

    Private Function GetCharRange(ByVal Start As Integer, ByVal En As Integer) As String
        ' Sized En-Start, and VB arrays hold upper bound plus one, so both ends of the range are
        ' included.
        Dim S(En - Start) As Char
        For I = Start To En
            S(I - Start) = Chr(I)
        Next
        Return New String(S)
    End Function

    Private Shared Function CreateGLTexture(ByVal B As Bitmap) As Integer
        Dim TexIndex(0) As Integer
        Gl.glGenTextures(1, TexIndex)
        Gl.glBindTexture(Gl.GL_TEXTURE_2D, TexIndex(0))
        ' Nearest filtering samples glyph pixels without blurring them.
        Gl.glTexParameterf(Gl.GL_TEXTURE_2D, Gl.GL_TEXTURE_MAG_FILTER, Gl.GL_NEAREST)
        Gl.glTexParameterf(Gl.GL_TEXTURE_2D, Gl.GL_TEXTURE_MIN_FILTER, Gl.GL_NEAREST)
        Gl.glTexImage2D(Gl.GL_TEXTURE_2D, 0, Gl.GL_RGBA, B.Width, B.Height, 0, Gl.GL_BGRA, Gl.GL_UNSIGNED_BYTE, IntPtr.Zero)
        Dim Data = B.LockBits(New Rectangle(0, 0, B.Width, B.Height), Imaging.ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        ' Format32bppArgb lies in memory as B,G,R,A bytes, which is why the source format is
        ' GL_BGRA; the bits must be unlocked after upload.
        Gl.glTexImage2D(Gl.GL_TEXTURE_2D, 0, Gl.GL_RGBA, B.Width, B.Height, 0, Gl.GL_BGRA, Gl.GL_UNSIGNED_BYTE, Data.Scan0)
        B.UnlockBits(Data)
        Return TexIndex(0)
    End Function

    Public Sub Draw(ByVal Text As String, ByVal Pos As Vector2)
        ' In VB a Nothing string also equals "", so null text draws nothing.
        If Not Text = "" Then
            Gl.glBindTexture(Gl.GL_TEXTURE_2D, TexIndex)
            ' Texturing is on only for this batch and off afterwards, so untextured fills drawn
            ' later are not sampled from the atlas.
            Gl.glEnable(Gl.GL_TEXTURE_2D)
            Gl.glBegin(Gl.GL_QUADS)
            For I = 0 To Text.Length - 1
                ' One GL_QUADS block covers the whole string; each call returns the advance that
                ' moves the pen right.
                Pos.X += DrawCharacter(Text(I), Pos)
            Next
            Gl.glEnd()
            Gl.glDisable(Gl.GL_TEXTURE_2D)
        End If
    End Sub

    Public ReadOnly Property Border() As Single
        Get
            ' Subtracted from every character's advance; a font with Height 14 gives 2.
            Return Height / 7
        End Get
    End Property

    Public Function GetTextWidth(ByVal Text As String) As Single
        If Not Text = "" Then
            Dim W As Single
            For I = 0 To Text.Length - 1
                ' Uses the same advance as DrawCharacter, so measured widths match drawn text. For
                ' example, a glyph 0.03 wide in a 512-pixel atlas with Height 14 adds 15.36×0.8−2
                ' = 10.288.
                W += TexCoords(Asc(Text(I))).Width * Bitmap.Width() * CharSpacing - Border
            Next
            Return W
        End If
        Return 0
    End Function

    Private Function DrawCharacter(ByVal Ch As Char, ByVal Pos As Vector2) As Single
        Dim b = TexCoords(Asc(Ch))
        ' Normalized glyph size times atlas size gives the quad's size in screen pixels, drawn
        ' 1:1.
        Dim w = b.Width * Bitmap.Width, h = b.Height * Bitmap.Height
        Gl.glTexCoord2f(b.X, b.Y)
        Gl.glVertex2f(Pos.X, Pos.Y)
        Gl.glTexCoord2f(b.X + b.Width, b.Y)
        Gl.glVertex2f(Pos.X + w, Pos.Y)
        Gl.glTexCoord2f(b.X + b.Width, b.Y + b.Height)
        Gl.glVertex2f(Pos.X + w, Pos.Y + h)
        Gl.glTexCoord2f(b.X, b.Y + b.Height)
        Gl.glVertex2f(Pos.X, Pos.Y + h)
        Return w * CharSpacing - Border
    End Function

    Private Sub DrawTestQuad()
        Dim b As New Box(0, 0, 1, 1), P As Vector2, w = b.Width * Bitmap.Width, h = b.Height * Bitmap.Height
        Gl.glTexCoord2f(b.X, b.Y)
        Gl.glVertex2f(P.X, P.Y)
        Gl.glTexCoord2f(b.X + b.Width, b.Y)
        Gl.glVertex2f(P.X + w, P.Y)
        Gl.glTexCoord2f(b.X + b.Width, b.Y + b.Height)
        Gl.glVertex2f(P.X + w, P.Y + h)
        Gl.glTexCoord2f(b.X, b.Y + b.Height)
        Gl.glVertex2f(P.X, P.Y + h)
    End Sub

End Class
