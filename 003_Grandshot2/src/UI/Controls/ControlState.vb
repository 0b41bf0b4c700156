' Pointer state of a control: none, hovered or pressed.
Namespace UI.Controls
Public Enum ControlState
    None
    MouseOver
    MouseDown
End Enum
End Namespace
