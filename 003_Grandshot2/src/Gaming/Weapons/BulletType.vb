' Projectile kinds: ordinary bullet, freezer, rocket and fire; Bullet is the default.
Namespace Gaming.Weapons
Public Enum BulletType
    Bullet
    Freezer
    Rocket
    Fire
End Enum
End Namespace
