' Names what drives an actor: keyboard, AI, web or nothing.
Namespace Gaming
Public Enum ControlType
    Keyboard
    AI
    Web
    None
End Enum
End Namespace
