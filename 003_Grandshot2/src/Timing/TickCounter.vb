' Time constants: 100 ns ticks to seconds and milliseconds and back, plus TimeUnit, one sixtieth
' of a second, and its inverse, 60.
Namespace Timing
Friend Module TickCounter
    Public Const TicksToSeconds As Double = 0.0000001
    Public Const SecondsToTicks As Double = 10000000
    Public Const TicksToMiliseconds As Double = 0.0001
    Public Const TimeUnit As Single = 1.0F / 60.0F
    Public Const InverseTimeUnit As Single = 1.0F / TimeUnit
End Module
End Namespace
