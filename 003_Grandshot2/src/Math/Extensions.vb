' Converts Vector2 and Box to and from comma-separated text in the invariant culture, so saved
' numbers read back the same under any locale.
Imports MathFramework
Namespace Math
Public Module Extensions
    <System.Runtime.CompilerServices.Extension()> Public Function GetSaveString(ByVal V As Vector2) As String
        ' Output is "X, Y" with a decimal point whatever the culture; Vector2FromString and
        ' BoxFromString split on commas, and Single.Parse accepts the leading space.
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}, {1}", V.X, V.Y)
    End Function
    ''' <summary>
    ''' Fields go out as X, Y, Width, Height, the order BoxFromString reads them back.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function GetSaveString(ByVal B As Box) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}, {1}, {2}, {3}", B.X, B.Y, B.Width, B.Height)
    End Function
    Public Function BoxFromString(ByVal Text As String) As Box
        ' RemoveEmptyEntries drops blanks left by doubled commas; text with fewer than four
        ' numbers throws when indexed below.
        Dim TextBreaked As String() = Text.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Dim Invariant = Globalization.CultureInfo.InvariantCulture
        Return New Box(Single.Parse(TextBreaked(0), Invariant), Single.Parse(TextBreaked(1), Invariant), Single.Parse(TextBreaked(2), Invariant), Single.Parse(TextBreaked(3), Invariant))
    End Function
    ''' <summary>
    ''' Marked as a String extension, so it is callable as Text.Vector2FromString(); any parts after
    ''' the second are ignored.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()> Public Function Vector2FromString(ByVal Text As String) As Vector2
        Dim TextBreaked As String() = Text.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        Return New Vector2(Single.Parse(TextBreaked(0), Globalization.CultureInfo.InvariantCulture), Single.Parse(TextBreaked(1), Globalization.CultureInfo.InvariantCulture))
    End Function
End Module
End Namespace
