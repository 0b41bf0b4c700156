' Menu entry kinds: a plain item, a slider or a combo.
Namespace NewMainMenu
Public Enum MenuItemType
    Normal
    Slider
    Combo
End Enum
End Namespace
