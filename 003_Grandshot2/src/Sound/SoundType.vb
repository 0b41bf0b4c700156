' Names each sound effect; None is the default, and _EnumCount comes last, so its value, 21,
' equals the number of entries before it.
Namespace Sound
Public Enum SoundType
    None
    BloodDrop
    Blood
    Beep
    BeepEnter
    Car
    Shell
    BulletHit
    Machinegun
    Pistol
    Shotgun
    Rifle
    Rocket
    Explosion
    RocketLauncher
    Knife
    IceBreak
    IceCrack
    FlameInit
    FlameMid
    FlameEnd
    _EnumCount
End Enum
End Namespace
