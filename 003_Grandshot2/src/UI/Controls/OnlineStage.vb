' Stages of the online screen: create/join choice, IP, names, main and menus.
Namespace UI.Controls
Public Enum OnlineStage
    CreateJoin
    IP
    ServerName
    ClientName
    Main
    Menu
    ExitMenu
End Enum
End Namespace
