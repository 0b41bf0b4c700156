' Delegate taking an untyped argument array, so one signature fits any action.
Namespace Parallel
Public Delegate Sub GenericAction(ByVal Args() As Object)
End Namespace
