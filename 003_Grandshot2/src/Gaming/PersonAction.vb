' Actions a person can take on a car: drive it or leave it.
Namespace Gaming
Public Enum PersonAction
    DriveCar
    LeaveCar
End Enum

End Namespace
