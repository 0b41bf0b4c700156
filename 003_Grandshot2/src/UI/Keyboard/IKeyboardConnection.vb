' Abstracts keyboard input: key state queries by integer code, the list of pressed keys, control
' combinations, and Update to refresh state.
Namespace UI.Keyboard
Public Interface IKeyboardConnection
    Function IsKeyDown(ByVal Key As Int32) As Boolean
    Function IsKeyUp(ByVal Key As Int32) As Boolean
    Function IsKeyPress(ByVal Key As Int32) As Boolean
    Function GetPressedKeys() As Int32()
    Function GetControlsCombinations() As Keyboard.KeyboardControls()
    Sub Update()
End Interface
End Namespace
