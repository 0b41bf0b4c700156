''' <summary>
''' Offers a shared accessor that always returns Nothing, so callers must handle null.
''' </summary>
Public Class SoundWrapper
    Public Shared Function GetSoundCreator() As Object
        Return Nothing
    End Function
End Class
