' Marks task progress as None, Working or Done; None is the default.
Namespace Parallel
Public Enum TaskState
    None
    Working
    Done
End Enum
End Namespace
