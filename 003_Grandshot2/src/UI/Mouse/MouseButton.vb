' Mouse buttons: left, middle and right; Left is the default.
Namespace UI.Mouse
Public Enum MouseButton
    Left
    Middle
    Right
End Enum
End Namespace
