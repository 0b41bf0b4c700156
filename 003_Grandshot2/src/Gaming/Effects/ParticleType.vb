' Names each particle effect kind, from bullet sparks and blood to fire, smoke, shock waves, ice
' and shock.
Namespace Gaming.Effects
Public Enum ParticleType
    BulletSpark
    BulletRem
    Blood
    BloodMark
    Fire
    FireSpark
    BigFire
    Smoke
    SmallSmoke
    FireEmiter
    SmallFireEmiter
    ShockWave
    LittleFire
    Ice
    Shock
End Enum
End Namespace
