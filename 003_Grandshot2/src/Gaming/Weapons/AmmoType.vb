' Two ammo kinds, Ammo and Weapon; Ammo is the default value.
Namespace Gaming.Weapons
Public Enum AmmoType
    Ammo
    Weapon
End Enum
End Namespace
