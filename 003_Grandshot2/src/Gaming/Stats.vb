' Tracks combat state per entity: health split into a shield and a life value, both kept in 0 to
' 1, plus an adrenaline gauge and per-player kill and death counts. Damage is scaled first, then
' taken from the shield, and any rest comes off life. Callers run Update each frame with dt. It
' counts down the wait after a hit, may regenerate, clamps the values and advances the three wave
' managers. The adrenaline gauge drains while in use and refills only after a pause. Player stats
' count kills and deaths unless they are locked.
Imports Grandshot2.Math
Imports Grandshot2.Graphics

Namespace Gaming

    Public Structure LiveManager

        Public Const ShieldAddRate As Single = (1.0F / 180.0F)
        Public Const LiveAddRate As Single = (1.0F / 7200.0F)
        Public Const LiveRegenerationWait As Single = Timing.InverseTimeUnit
        ''' <summary>
        ''' Shared and writable, so a change here scales damage for every LiveManager at once, on
        ''' top of each instance's own LiveDammageMul.
        ''' </summary>
        Public Shared GlobalLiveDamageMul As Single = 0.3F

        Public Shield, Live As Single
        Public LiveDammageMul As Single
        ''' <summary>
        ''' Countdown set to LiveRegenerationWait on every hit; the shield refills only once it
        ''' reaches zero.
        ''' </summary>
        Public LastDammage As Single
        Public wasRegenerating As Boolean
        Public DammageWaves As GraphicWaveManager
        Public ShieldWaves As GraphicWaveManager
        Public KillWaves As GraphicWaveManager
        Public HasKilledFlag As Boolean

        Sub New(ByVal InitialLive As Single, ByVal InitialShield As Single)
            Me.Live = InitialLive
            Me.Shield = InitialShield
            LiveDammageMul = 1.0F
            DammageWaves = New GraphicWaveManager(0.1F)
            ShieldWaves = New GraphicWaveManager(0.1F)
            KillWaves = New GraphicWaveManager(0.05!)
        End Sub

        ReadOnly Property TotalLive() As Single
            Get
                Return Live + Shield
            End Get
        End Property

        Property IsLive() As Boolean
            Get
                Return Me.Live > 0.0F
            End Get
            Set(ByVal value As Boolean)
                If value = True Then
                    Me.Live = 1.0F
                    Shield = 1.0F
                Else
                    Me.Live = 0.0F
                    Shield = 0.0F
                End If
            End Set
        End Property

        Function Dammage(ByVal Amount As Single) As Boolean
            Dim IsLiveBefore As Boolean = Me.Live > 0.0F

            ' Example: with both multipliers at their defaults (1 and 0.3), a hit of 1.0 becomes
            ' 0.3.
            Amount *= Me.LiveDammageMul * GlobalLiveDamageMul
            LastDammage = LiveRegenerationWait

            ' The shield absorbs first. With Shield 0.2 and Amount 0.3, Shield goes to -0.1 and is
            ' clamped to 0 later, and 0.1 reaches life. If the shield exceeds the hit, the rest is
            ' negative and is floored to 0.
            Dim ShieldAct = Shield
            Shield -= Amount
            Amount -= ShieldAct
            Amount = System.Math.Max(Amount, 0.0F)

            ' In a one-line If, the colon-joined statements after Else all belong to the Else
            ' branch, so a fatal hit zeroes both life and shield.
            If Amount < Me.Live Then Me.Live -= Amount Else Me.Live = 0.0F : Me.Shield = 0.0F

            Me.Shield = System.Math.Min(System.Math.Max(Shield, 0.0F), 1.0F)
            Me.Live = System.Math.Min(System.Math.Max(Me.Live, 0.0F), 1.0F)

            ' Only the hit that moves the entity from alive to dead counts. Hitting an entity that
            ' is already dead returns False and adds no kill waves.
            If IsLiveBefore AndAlso Me.Live <= 0.0F Then
                For i As Integer = 0 To 4
                    KillWaves.AddWave()
                    ' Each new kill wave is advanced by a random offset below 0.2, so the five
                    ' waves start out of step.
                    KillWaves.Update(Rnd() * 0.2F)
                Next
                HasKilledFlag = True
            End If

            ' A new damage wave is added only when there is none yet or the newest one's Value is
            ' above 0.1. This keeps rapid hits from piling up waves.
            If DammageWaves.Waves.Count = 0 OrElse DammageWaves.Waves(DammageWaves.Waves.Count - 1).Value > 0.1F Then
                DammageWaves.AddWave()
            End If

            Return IsLiveBefore AndAlso Me.Live <= 0.0F
        End Function

        Private Sub Regenerate(ByVal dt As Single)
            ' Dead entities get no regeneration. Life regrows whenever some shield remains, even
            ' during the wait after a hit, at 1/7200 per dt unit against 1/180 for the shield.
            If IsLive() Then
                If LastDammage <= 0.0F Then
                    If Shield < 1.0F Then Shield += ShieldAddRate * dt Else Shield = 1.0F
                    ' wasRegenerating makes ShieldWaves get one wave at the start of each
                    ' regeneration phase, not one per frame.
                    If wasRegenerating = False Then ShieldWaves.AddWave()
                    wasRegenerating = True
                Else
                    wasRegenerating = False
                End If
                If Shield > 0.0F Then
                    If Live < 1.0F Then Live += LiveAddRate * dt Else Live = 1.0F
                End If
            End If
            Me.Shield = System.Math.Min(System.Math.Max(Shield, 0.0F), 1.0F)
            Me.Live = System.Math.Min(System.Math.Max(Me.Live, 0.0F), 1.0F)
        End Sub
        Sub Update(ByVal dt As Single, ByVal Regen As Boolean)

            If LastDammage > 0.0F Then LastDammage -= dt Else LastDammage = 0.0F

            If Regen Then
                Regenerate(dt)
            End If

            ' The clamp is repeated here so it also applies when Regen is False.
            Me.Shield = System.Math.Min(System.Math.Max(Shield, 0.0F), 1.0F)
            Me.Live = System.Math.Min(System.Math.Max(Me.Live, 0.0F), 1.0F)

            DammageWaves.Update(dt)
            ShieldWaves.Update(dt)
            KillWaves.Update(dt)
        End Sub

    End Structure

    Public Structure AdrenalineManager

        Public Const ConsumeSpeed As Single = 0.06F
        Public Const RegenSpeed As Single = 0.05F
        Public ConsumeMultiplier As Single
        Public Value As Single
        Public TimeToRegen As Single

        Public Sub New(ByVal InitialValue As Single, ByVal ConsumeMultiplier As Single)
            Me.Value = InitialValue
            Me.ConsumeMultiplier = ConsumeMultiplier
        End Sub

        Public ReadOnly Property HasAny As Boolean
            Get
                Return Me.Value > 0.0F
            End Get
        End Property

        Public Sub Regen(ByVal Value As Single)
            Me.Value += Value
            ' Capped at 1 but not floored; a negative argument can push Value below 0 until the
            ' next Update.
            Me.Value = Math.Geo.Min(Me.Value, 1.0F)
        End Sub

        Public Sub Update(ByVal dt As Single, ByVal Consume As Boolean)
            If Consume Then
                If Me.Value > 0.0F Then Me.Value -= dt * ConsumeSpeed * ConsumeMultiplier Else Me.Value = 0.0F
                ' Any frame spent consuming resets the pause. Refill then starts after 80 dt units
                ' and goes from 0 to 1 in 20 more at RegenSpeed.
                TimeToRegen = 80.0F
            Else
                If TimeToRegen > 0.0F Then
                    TimeToRegen -= dt
                Else
                    If Me.Value < 1.0F Then Me.Value += dt * RegenSpeed Else Me.Value = 1.0F
                End If
            End If

            Me.Value = Math.Geo.Min(Math.Geo.Max(Me.Value, 0.0F), 1.0F)
        End Sub
    End Structure

    Public Structure AIReturn
        Public Walking, Jump As Single
        Public Sub New(ByVal Walking As Single, ByVal Jump As Single)
            Me.Walking = Walking
            Me.Jump = Jump
        End Sub
    End Structure

    Public Class PlayerStats
        Public Killings, TimesDead As Integer
        Public LockStats As Boolean
        Private ActualKillingSpree As Integer
        Public MaxKillingSpree As Integer

        ''' <summary>
        ''' LockStats is left as it is.
        ''' </summary>
        Sub Reset()
            Killings = 0
            TimesDead = 0
            ActualKillingSpree = 0
            MaxKillingSpree = 0
        End Sub

        Sub PlayerKill()
            If LockStats = False Then
                Killings += 1
                ActualKillingSpree += 1
                MaxKillingSpree = CInt(Math.Geo.Max(ActualKillingSpree, MaxKillingSpree))
            End If
        End Sub

        Sub PlayerIsDead()
            If LockStats = False Then
                TimesDead += 1
                ' Death ends the current spree but keeps MaxKillingSpree.
                ActualKillingSpree = 0
            End If
        End Sub

    End Class
End Namespace
