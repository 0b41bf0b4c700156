' Top-level manager states: playing, paused, main menu or online menu.
Namespace Manager
Public Enum GameState
    Playing
    Paused
    MainMenu
    OnlineMenu
End Enum
End Namespace
