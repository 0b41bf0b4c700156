' Camera follow options: Center, LThird or RThird; Center is the default.
Namespace Gaming
Public Enum CamFollow
    Center
    LThird
    RThird
End Enum

End Namespace
