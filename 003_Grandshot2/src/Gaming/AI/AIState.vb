' Lists the behaviour modes of an AI actor; None is the default value.
Namespace Gaming.AI
Public Enum AIState
    None
    Attack
    Search
    Patrol
    RunAway
End Enum
End Namespace
