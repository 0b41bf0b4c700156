''' <summary>
''' Text styles: game title, small text and menu item.
''' </summary>
Public Enum TextType
    GameTitle
    SmallText
    MenuItem
End Enum
