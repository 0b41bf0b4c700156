''' <summary>
''' The GDI back buffer of a control: each resize makes a new buffer and Graphics.
''' </summary>
Public Class GraphicManagerTests
    <Fact>
    Public Sub AResizeReleasesTheOldBufferGraphics()
        Using Panel As New Panel With {.Width = 100, .Height = 80}
            Dim Manager As New GraphicManager(Panel)
            Dim Old = Manager.G
            Panel.Width = 120
            Assert.NotSame(Old, Manager.G)
            Assert.Throws(Of ArgumentException)(Function() Old.SmoothingMode)
        End Using
    End Sub
End Class
