' Turns the player into a speed-powered character in GTA IV through ScriptHookDotNet. Key presses
' toggle modes held in shared Boolean fields, and four Tick handlers read those flags to apply
' velocities, forces, particle effects, time scaling and regeneration. keyDown is where nearly
' every mode changes. The tick handlers act on the flags and on the target arrays that keyDown
' fills at press time. FlashOn gates every binding except the flash key, and the key handlers keep
' Speed1On, Speed2On and MaxSpeedOn mutually exclusive. Bindings come from the script's Settings,
' which the constructor fills with defaults.
Imports System
Imports System.IO
Imports System.Text
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

''' <summary>
''' ScriptHookDotNet script. The KeyDown, KeyUp, Tick, ConsoleCommand and PerFrameDrawing events
''' below are wired with Handles, and several separate methods all handle Tick.
''' </summary>
Public Class NewFlash : Inherits Script
#Region "Variables"
    ''' <summary>
    ''' Master switch flipped by the flash key. While it is False, keyDown ignores every other
    ''' binding, and general_tick skips its movement, slow-time and regeneration code.
    ''' </summary>
    Public FlashOn As Boolean = False
    ''' <summary>
    ''' Picks the model (ig_darko when True, ig_faustin when False) and the colour of every bone
    ''' effect: orange when True, blue when False.
    ''' </summary>
    Public BarryOn As Boolean = False
    Private EffectsEnabled As Boolean = False
    Public UseFlashModel As Boolean = False
    Public DecisionTaken As Boolean = False
    ''' <summary>
    ''' Slow-time mode toggled by the FlashTime key. While it is on, general_tick writes TimeScale
    ''' into Game.TimeScale and other_Tick uses the stronger unarmed knockback.
    ''' </summary>
    Public TimeScaleOn As Boolean = False
    Public Speed1On As Boolean = False
    Public Speed2On As Boolean = False
    Public MaxSpeedOn As Boolean = False
    ''' <summary>
    ''' Flipped on each general_tick while slow time is on and TimeScale is exactly 0. keyDown reads
    ''' it to allow flashtimespeedActive.
    ''' </summary>
    Public TimeScaleZero As Boolean = False
    Private PhasingEnabled As Boolean = False
    Private IsWindActive As Boolean = False
    Private IsCycloneActive As Boolean = False
    Private isTornadoActive As Boolean = False
    ''' <summary>
    ''' Toggled by the literal R key, not by the FlashTime binding. With the default binding, which
    ''' is also R, one press toggles both this and TimeScaleOn.
    ''' </summary>
    Private flashtimeEnabled As Boolean = False
    ''' <summary>
    ''' Set in keyDown when a movement key is held under TimeScaleZero. Cleared in keyUp once W, A,
    ''' S and D are all released. While it is set, other_Tick drives the player at 37.5 along the
    ''' facing.
    ''' </summary>
    Private flashtimespeedActive As Boolean = False
    ''' <summary>
    ''' Sprint state sampled only when a key goes down, not on each tick. other_Tick uses it for the
    ''' 75.5 burst.
    ''' </summary>
    Private quickmode As Boolean = False
    Private iniFile As String
    ''' <summary>
    ''' Key codes read from Settings in the constructor and compared with e.Key in keyDown.
    ''' </summary>
    Private Flash As Integer
    Private Barry As Integer
    ''' <summary>
    ''' Integer multiplier for the horizontal run force in general_tick. On ticks without sprint,
    ''' general_tick subtracts 0.5 and clamps the result at 0, and the result is rounded back to an
    ''' Integer when stored. Nothing in this class raises it again.
    ''' </summary>
    Private Speed As Integer
    Public Speed1 As Integer
    Public Speed2 As Integer
    Public MaxSpeed As Integer
    Private WindPowers As Integer
    Private Cyclone As Integer
    Private Tornado As Integer
    Private Phasing As Integer
    Private FlashTime As Integer
    ''' <summary>
    ''' A single sound slot taken from GET_SOUND_ID. The cyclone loop is played on it and every stop
    ''' call uses it, so a stop silences whatever this slot is playing.
    ''' </summary>
    Private soundID As Integer
    Public TimeAux As Date
    ''' <summary>
    ''' Tornado orbit radius. ApplyTornado pulls anything within five times this value, which is
    ''' 13.75.
    ''' </summary>
    Private radius As Single = 2.75F
    ''' <summary>
    ''' Degrees per second the player circles the tornado centre. other_Tick scales it by
    ''' Game.LastFrameTime on each tick.
    ''' </summary>
    Private orbitSpeed As Single = 1000.0F
    ''' <summary>
    ''' Current orbit angle in degrees. It is reset to 0 when a tornado starts, so the player begins
    ''' at centre + (radius, 0).
    ''' </summary>
    Private angle As Single = 180F
    ''' <summary>
    ''' Minimum milliseconds between tornado damage hits. lastDamageTime is one timestamp shared by
    ''' all peds, and it starts at Date.MinValue so the first hit is never delayed.
    ''' </summary>
    Private damageInterval As Integer = 500
    Private lastDamageTime As Date = Date.MinValue
    Public PedModel As Model
    ''' <summary>
    ''' Snapshots taken at key-press time. Entities created later are not in them, so every element
    ''' is re-checked with Exists before use.
    ''' </summary>
    Private pedsToTarget As Ped() = Nothing
    Private vehiclesToTarget As Vehicle() = Nothing
    Private objectsToTarget As GTA.Object() = Nothing
    ''' <summary>
    ''' Wanted game time scale for slow time. It is normally 0.2. keyDown sets it to 0 when flash
    ''' mode turns off, and general_tick restores 0.2 on ticks where flash is on and slow time is
    ''' off.
    ''' </summary>
    Private TimeScale As Double
    Private PlayerSpeedValue As Double
    ''' <summary>
    ''' The last run force built in general_tick. powers_tick reapplies it while phasing and
    ''' sprinting, so it holds whatever was set on the last sprinting tick, or zero before any.
    ''' </summary>
    Private RunDir As Vector3
    ''' <summary>
    ''' Player position captured when the tornado starts. Both the orbit and the pull centre on it,
    ''' and it does not follow the player.
    ''' </summary>
    Private centerPosition As Vector3
#End Region

#Region "ini Declarations"
    ''' <summary>
    ''' Win32 profile-file functions bound from Kernel32. Auto lets the runtime choose the
    ''' character-set variant.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
    ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" (ByVal lpAppName As String, _
    ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
#End Region

    ''' <summary>
    ''' Runs once when the script loads. It sets the tick interval, preloads models and animation
    ''' sets, writes a default for each setting that is empty, saves, then reads every setting into
    ''' a field. Because defaults are written before the reads, an empty entry ends up as its
    ''' default both in the file and in memory.
    ''' </summary>
    Public Sub New()
        Interval = 10

        ' Asks the game to load three models before any later code needs them.
        Call Native.Function.Call("REQUEST_MODEL", 57218969)
        Call Native.Function.Call("REQUEST_MODEL", 1862763509)
        Call Native.Function.Call("REQUEST_MODEL", 386513184)

        ' A default is written only when the entry reads back empty, so values the user has edited
        ' are kept across reloads.
        If Settings.GetValueString("FlashKey", "Main") = "" Then
            Settings.SetValue("FlashKey", "Main", Keys.M)
        End If


        If Settings.GetValueString("ArmorKey", "Main") = "" Then
            Settings.SetValue("ArmorKey", "Main", Keys.B)
        End If


        If Settings.GetValueString("UseFlashModel", "Main", "") = "" Then
            Settings.SetValue("UseFlashModel", "Main", "1")
        End If

        If Settings.GetValueString("Speed", "General", "") = "" Then
            Settings.SetValue("Speed", "General", 6)
        End If

        If Settings.GetValueString("FlashTime", "General") = "" Then
            Settings.SetValue("FlashTime", "General", Keys.R)
        End If

        If Settings.GetValueString("WindPowers", "General") = "" Then
            Settings.SetValue("WindPowers", "General", Keys.T)
        End If


        If Settings.GetValueString("Tornado", "General") = "" Then
            Settings.SetValue("Tornado", "General", Keys.G)
        End If

        If Settings.GetValueString("Cyclone", "General") = "" Then
            Settings.SetValue("Cyclone", "General", Keys.Q)
        End If

        If Settings.GetValueString("Phasing", "General") = "" Then
            Settings.SetValue("Phasing", "General", Keys.P)
        End If


        If Settings.GetValueString("Speed1", "General") = "" Then
            Settings.SetValue("Speed1", "General", Keys.H)
        End If

        If Settings.GetValueString("Speed2", "General") = "" Then
            Settings.SetValue("Speed2", "General", Keys.J)
        End If

        If Settings.GetValueString("MaxSpeed", "General") = "" Then
            Settings.SetValue("MaxSpeed", "General", Keys.K)
        End If

        If Settings.GetValueString("EffectsEnabled", "General", "") = "" Then
            Settings.SetValue("EffectsEnabled", "General", "1")
        End If


        ' Persists the filled-in defaults so the settings file holds every entry.
        Settings.Save()


        'Defining Keys
        Flash = Settings.GetValueKey("FlashKey", "Main", Keys.M)
        Barry = Settings.GetValueKey("ArmorKey", "Main", Keys.B)
        ' UseFlashModel is True only when the value read compares equal to "1".
        UseFlashModel = Settings.GetValueKey("UseFlashModel", "Main", "1") = "1"
        ' Read as a key value, so the stored number is used as an integer multiplier for the
        ' run force. The fallback 6 matches the default written above.
        Speed = Settings.GetValueKey("Speed", "General", 6)
        FlashTime = Settings.GetValueKey("FlashTime", "General", Keys.R)
        WindPowers = Settings.GetValueKey("WindPowers", "General", Keys.T)
        Tornado = Settings.GetValueKey("Tornado", "General", Keys.G)
        Cyclone = Settings.GetValueKey("Cyclone", "General", Keys.Q)
        Phasing = Settings.GetValueKey("Phasing", "General", Keys.P)
        Speed1 = Settings.GetValueKey("Speed1", "General", Keys.H)
        Speed2 = Settings.GetValueKey("Speed2", "General", Keys.J)
        MaxSpeed = Settings.GetValueKey("MaxSpeed", "General", Keys.K)
        ' Only "1" enables effects. Any other text turns off the Effects, SuperEffects, MaxEffects
        ' and PLayerINFINITEEffects calls. The cyclone and tornado effects are not gated by this
        ' flag.
        EffectsEnabled = Settings.GetValueString("EffectsEnabled", "General", "1") = "1"


        ' Slow time runs the game at one fifth speed.
        TimeScale = 0.2

        ' misselizabeta1 supplies the sit_drive clip for the cyclone pose. move_player is the anim
        ' group that general_tick assigns on each tick.
        Native.Function.Call("REQUEST_ANIMS", "misselizabeta1")
        Native.Function.Call("REQUEST_ANIMS", "move_player")

        ' One sound ID is reserved up front and reused for every play and stop.
        soundID = Native.Function.Call(Of Integer)("GET_SOUND_ID")
    End Sub

    ''' <summary>
    ''' Handles every key press. The flash key toggles the whole mode, and every other binding is
    ''' checked only while FlashOn is True. Several blocks below also re-apply state, such as
    ''' phasing collision and tornado visibility, on every press, not only when their own key is
    ''' pressed.
    ''' </summary>
    Public Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown


        If e.Key = Flash Then
            FlashOn = Not FlashOn

            ' Turning on gives an optional model swap, unlimited stamina, and the default
            ' component variation for the current model.
            If FlashOn Then

                If UseFlashModel Then
                    Player.Model = New Model("ig_faustin")
                End If

                Player.NeverGetsTired = True

                Call Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)

                msg("The Savitar!!!", 2000)

            Else
                ' Turning off undoes the on branch and resets animation rates and the game clock
                ' to 1.0. TimeScale becomes 0 here. When flash is turned back on, general_tick
                ' puts it back to 0.2 only on a tick with slow time off. If slow time was left on,
                ' the game clock is set to 0 instead, and TimeScaleZero starts flipping on each
                ' tick.
                If UseFlashModel Then
                    Player.Model = New Model("player")
                End If

                Player.Character.Task.ClearAllImmediately()
                Player.NeverGetsTired = False

                Call Native.Function.Call("SET_CHAR_DEFAULT_COMPONENT_VARIATION", Player.Character, True)
                Call Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 1.0)
                Call Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, 1.0)
                Call Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, 1.0)
                Game.TimeScale = 1.0F
                TimeScale = 0.0

                msg("Niko!!!", 2000)
            End If

        End If

        If FlashOn Then

            ' When BarryOn is True, this loads ig_darko and shows "Armor OFF!!!". When it is
            ' False, it loads ig_faustin. Unlike the flash toggle, this swap ignores
            ' UseFlashModel.
            If e.Key = Barry Then
                BarryOn = Not BarryOn

                If BarryOn Then
                    Player.Model = New Model("ig_darko")
                    msg("Armor OFF!!!", 2000)

                End If

                If Not BarryOn Then
                    Player.Model = New Model("ig_faustin")
                    msg("Armor ON!!!", 2000)
                End If
            End If


            ' Toggling slow time also cancels all three speed modes.
            If e.Key = FlashTime Then
                TimeScaleOn = Not TimeScaleOn
                Speed1On = False
                Speed2On = False
                MaxSpeedOn = False
            End If


            ' Refreshes two snapshots: every ped in the world, and vehicles within 30 units of the
            ' player. other_Tick checks both for damage done by the player.
            If e.Key = Keys.LButton Then
                pedsToTarget = World.GetAllPeds()
                vehiclesToTarget = World.GetVehicles(Player.Character.Position, 30)
            End If


            ' The hard-coded R is compared here, not the FlashTime binding.
            If e.Key = Keys.R Then
                flashtimeEnabled = Not flashtimeEnabled
            End If

            ' Runs on every key press while flash time is on, so quickmode reflects sprint only at
            ' the moment of the latest press.
            If flashtimeEnabled Then
                If Game.isGameKeyPressed(GameKey.Sprint) Then
                    quickmode = True
                Else
                    quickmode = False
                End If
            End If


            ' Pressing the active speed key again turns it off. Pressing another speed key
            ' switches to that mode, so at most one of the three stays on.
            If e.Key = Speed1 Then
                Speed1On = Not Speed1On
                Speed2On = False
                MaxSpeedOn = False
            End If


            If e.Key = Speed2 Then
                Speed2On = Not Speed2On
                Speed1On = False
                MaxSpeedOn = False
            End If

            If e.Key = MaxSpeed Then
                MaxSpeedOn = Not MaxSpeedOn
                Speed1On = False
                Speed2On = False
            End If

            ' All three conditions must hold at the moment some key goes down: TimeScaleZero True,
            ' flash time on, and W, A, S or D held.
            If TimeScaleZero Then
                If flashtimeEnabled Then
                    If Game.isKeyPressed(Keys.W) OrElse Game.isKeyPressed(Keys.S) OrElse Game.isKeyPressed(Keys.A) OrElse Game.isKeyPressed(Keys.D) Then
                        flashtimespeedActive = True

                    End If
                End If

            End If


            ' Wind toggle. Tornado and the cyclone pose depend on it, and powers_tick does nothing
            ' for the cyclone without it.
            If e.Key = WindPowers Then
                IsWindActive = Not IsWindActive

                If IsWindActive Then
                    msg("Wind Power Activated!", 2000)
                Else
                    msg("Wind Power Deactivated!", 2000)
                    ' The tornado and the cyclone sound need wind, so they end with it. Collision
                    ' comes back with the phasing check below.
                    isTornadoActive = False
                    Player.Character.Visible = True
                    Native.Function.Call("stop_sound", soundID, "GENERAL_WEAPONS_ROCKET_LOOP", Player.Character)
                End If


            End If

            ' Turning the cyclone on takes fresh snapshots: all peds, vehicles within 100 units,
            ' and all objects. powers_tick sweeps these on every tick. Turning it off leaves the
            ' arrays as they are, and other_Tick keeps reading pedsToTarget and vehiclesToTarget.
            If e.Key = Cyclone Then
                IsCycloneActive = Not IsCycloneActive

                If IsCycloneActive Then
                    pedsToTarget = World.GetAllPeds()
                    vehiclesToTarget = World.GetVehicles(Player.Character.Position, 100)
                    objectsToTarget = World.GetAllObjects()

                End If


            End If

            ' Replays the upper-body sit_drive clip on every key press while wind and cyclone are
            ' both on, not only on the cyclone key.
            If IsWindActive Then

                If IsCycloneActive Then

                    Call Native.Function.Call("TASK_PLAY_ANIM_SECONDARY_UPPER_BODY", Player.Character, _
                                              "sit_drive", "misselizabeta1", 8.0, _
                                               False, False, False, True, _
                                               CShort(0))

                End If

            End If

            If e.Key = Phasing Then
                PhasingEnabled = Not PhasingEnabled
            End If

            ' Applied on every key press: collision off plus a message while phasing, otherwise
            ' collision back on. This is what restores collision after wind is switched off. While
            ' phasing, powers_tick also turns collision off on each tick.
            If PhasingEnabled Then
                Native.Function.Call("SET_CHAR_COLLISION", Player.Character, False, False)
                msg("Phasing Activated", 2000)
            Else
                Native.Function.Call("SET_CHAR_COLLISION", Player.Character, True, True)
            End If

            ' The tornado key works only while wind is on. Starting a tornado pins the orbit
            ' centre to the current position and restarts the angle at 0.
            If IsWindActive Then
                If e.Key = Tornado Then

                    isTornadoActive = Not isTornadoActive

                    If isTornadoActive Then
                        msg("Tornado!", 2000)
                        centerPosition = Player.Character.Position
                        angle = 0.0F
                    End If

                End If

                ' Runs on every press while wind is on and after the phasing block. With wind on
                ' and no tornado, it turns collision back on even when phasing is enabled, until
                ' the next powers_tick turns it off again.
                If isTornadoActive Then
                    Player.Character.Visible = False
                    Native.Function.Call("SET_CHAR_COLLISION", Player.Character, False, False)
                Else
                    Player.Character.Visible = True
                    Native.Function.Call("SET_CHAR_COLLISION", Player.Character, True, True)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Per-tick work for wind, phasing, and the water and jump boosts. With wind and cyclone on, it
    ''' sweeps the snapshot arrays and pushes whatever lies near the player's line of facing.
    ''' Phasing keeps collision off and makes the player proof to damage. The sprint and jump
    ''' sections change vertical speed for any active speed mode.
    ''' </summary>
    Private Sub powers_tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        If IsWindActive Then

            If IsCycloneActive Then
                ' Reissued on every tick, so the text stays on screen while the cyclone is on.
                msg("Cyclone Arms", 2000)

                ' Same sound ID every tick. The stop below is reached only while wind is
                ' active, and turning wind off stops it in keyDown.
                Native.Function.Call("PLAY_SOUND_FROM_PED", soundID, "GENERAL_WEAPONS_ROCKET_LOOP", Player.Character)

                CycloneEffect(Player.Character)

                '-------[ PEDS ]-------
                If Exists(pedsToTarget) Then
                    ' Aim test used throughout. aimPoint is the spot at the target's own distance
                    ' straight along the player's facing, and a target counts as in front when it
                    ' lies within 1.75 of that spot. At 10 units away that is a cone of roughly 10
                    ' degrees (1.75 / 10 rad), and closer targets get a wider one.
                    For Each ped As Ped In pedsToTarget
                        ' The second clause only adds a fire test to the first, so any existing
                        ' ped other than the player passes, burning or not.
                        If Exists(ped) AndAlso ped <> Player.Character OrElse
                           Exists(ped) AndAlso ped <> Player.Character AndAlso ped.isOnFire Then
                            Dim distance As Single = ped.Position.DistanceTo(Player.Character.Position)
                            Dim aimPoint As Vector3 = Player.Character.Position +
                                Player.Character.Direction * distance
                            If ped.Position.DistanceTo(aimPoint) < 1.75 Then
                                ' A hit ped ragdolls for 2000 ms, gets a push of 1.5 along the
                                ' facing, and has any fire put out.
                                ped.ForceRagdoll(2000, True)
                                ped.ApplyForce(Vector3.Multiply(Player.Character.Direction, 1.5F))
                                Native.Function.Call("EXTINGUISH_CHAR_FIRE", ped)
                            End If
                        End If

                    Next

                End If

                '-------[ VEHICLES ]-------
                If Exists(vehiclesToTarget) Then
                    For Each v As Vehicle In vehiclesToTarget
                        ' Only existing, on-screen vehicles other than the one the player is in
                        ' are tested.
                        If Exists(v) AndAlso v <> Player.Character.CurrentVehicle AndAlso v.isOnScreen OrElse
                            Exists(v) AndAlso v <> Player.Character.CurrentVehicle AndAlso v.isOnScreen AndAlso v.isOnFire Then
                            Dim position As Vector3 = v.Position
                            Dim distance As Single = position.DistanceTo(Player.Character.Position)
                            Dim aimPoint As Vector3 = Player.Character.Position +
                                    Player.Character.Direction * distance
                            If position.DistanceTo(aimPoint) < 1.75 Then
                                v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.75F))
                                Native.Function.Call("EXTINGUISH_CAR_FIRE", v)
                            Else
                                ' If the centre misses, the test tries the front, back, left,
                                ' right and top points in turn, each at half the model's length,
                                ' width or height. Each is checked against the same aimPoint,
                                ' because distance is recomputed from the centre every time. The
                                ' first point within 1.75 gets the 0.75 push, so a vehicle is
                                ' pushed at most once per tick.
                                Dim front As Vector3 = v.GetOffsetPosition(Vector3.RelativeFront * v.Model.GetDimensions().Y * 0.5F)

                                distance = position.DistanceTo(Player.Character.Position)
                                aimPoint = Player.Character.Position +
                                Player.Character.Direction * distance
                                If front.DistanceTo(aimPoint) < 1.75 Then
                                    v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.75F))
                                    Native.Function.Call("EXTINGUISH_CAR_FIRE", v)
                                Else
                                    Dim back As Vector3 = v.GetOffsetPosition(Vector3.RelativeBack * v.Model.GetDimensions().Y * 0.5F)

                                    distance = position.DistanceTo(Player.Character.Position)
                                    aimPoint = Player.Character.Position +
                                    Player.Character.Direction * distance
                                    If back.DistanceTo(aimPoint) < 1.75 Then
                                        v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.75F))
                                        Native.Function.Call("EXTINGUISH_CAR_FIRE", v)
                                    Else
                                        Dim left As Vector3 = v.GetOffsetPosition(Vector3.RelativeLeft * v.Model.GetDimensions().X * 0.5F)
                                        distance = position.DistanceTo(Player.Character.Position)
                                        aimPoint = Player.Character.Position +
                                        Player.Character.Direction * distance
                                        If left.DistanceTo(aimPoint) < 1.75 Then
                                            v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.75F))
                                            Native.Function.Call("EXTINGUISH_CAR_FIRE", v)
                                        Else
                                            Dim right As Vector3 = v.GetOffsetPosition(Vector3.RelativeRight * v.Model.GetDimensions().X * 0.5F)
                                            distance = position.DistanceTo(Player.Character.Position)
                                            aimPoint = Player.Character.Position +
                                                Player.Character.Direction * distance
                                            If right.DistanceTo(aimPoint) < 1.75 Then
                                                v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.75F))
                                                Native.Function.Call("EXTINGUISH_CAR_FIRE", v)
                                            Else
                                                Dim top As Vector3 = v.GetOffsetPosition(Vector3.RelativeTop * v.Model.GetDimensions().Z * 0.5F)
                                                distance = position.DistanceTo(Player.Character.Position)
                                                aimPoint = Player.Character.Position +
                                                    Player.Character.Direction * distance
                                                If top.DistanceTo(aimPoint) < 1.75 Then
                                                    v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.75F))
                                                    Native.Function.Call("EXTINGUISH_CAR_FIRE", v)
                                                End If
                                            End If

                                        End If

                                    End If

                                End If

                            End If

                        End If

                    Next

                End If

                '-------[ Objects ]-------
                If Exists(objectsToTarget) Then
                    For Each o As GTA.Object In objectsToTarget

                        ' Objects get no on-screen filter. Detach comes before the push, so an
                        ' attached object is released before the 1.75 force is applied.
                        If Exists(o) Then
                            Dim distance As Single = o.Position.DistanceTo(Player.Character.Position)
                            Dim aimPoint As Vector3 = Player.Character.Position +
                                Player.Character.Direction * distance

                            If o.Position.DistanceTo(aimPoint) < 1.75 Then
                                o.Detach()
                                o.ApplyForce(Vector3.Multiply(Player.Character.Direction, 1.75F))
                            End If

                        End If

                    Next

                End If

            End If

            ' With wind on but cyclone off, the loop sound is stopped on every tick. With wind off
            ' this branch is skipped, and keyDown's wind-off branch does the stop instead.
            If Not IsCycloneActive Then
                Native.Function.Call("stop_sound", soundID, "GENERAL_WEAPONS_ROCKET_LOOP", Player.Character)

            End If

        End If

        ' On every tick while phasing: collision off, proof against all five damage types,
        ' invincible, and vertical speed replaced by 0.125 while horizontal speed is kept.
        ' Sprinting adds RunDir, the last force general_tick built.
        If PhasingEnabled Then
            Native.Function.Call("SET_CHAR_COLLISION", Player.Character, False, False)
            Player.Character.MakeProofTo(True, True, True, True, True)
            Player.Character.Invincible = True
            Dim velocity As Vector3 = Player.Character.Velocity
            Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 0.125)

            If Game.isGameKeyPressed(GameKey.Sprint) Then
                Player.Character.ApplyForce(RunDir)
            End If
        End If

        ' Clears proofs and invincibility on every tick that phasing is off, so the player never
        ' keeps them after phasing ends.
        If Not PhasingEnabled Then
            Player.Character.MakeProofTo(False, False, False, False, False)
            Player.Character.Invincible = False
        End If

        ' Within one tick, each later velocity call overwrites the one before it: 2.75 upward in
        ' water, then 0.2 if also airborne, then 2.0 if swimming. All three keep the horizontal
        ' velocity read first.
        If Game.isGameKeyPressed(GameKey.Sprint) Then
            If Speed1On OrElse Speed2On OrElse MaxSpeedOn Then
                If Player.Character.isInWater Then

                    Dim velocity As Vector3 = Player.Character.Velocity
                    Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 2.75)

                    If Player.Character.isInAir Then
                        Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 0.2)
                    End If

                    If Player.Character.isSwimming Then
                        Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 2.0)
                    End If
                End If


            End If
        End If

        ' Sets an upward speed of 10, 11.75 or 13.5 for the active mode. Wait(2000) then pauses
        ' this script's execution for two seconds. If the player is still airborne after that,
        ' vertical speed becomes -1 and horizontal speed is reset to the values read before the
        ' jump.
        If Game.isGameKeyPressed(GameKey.Jump) Then
            Dim velocity As Vector3 = Player.Character.Velocity
            If Speed1On Then
                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 10.0)


                Call Wait(2000)
                If Player.Character.isInAir Then
                    Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, -1.0)
                End If
            End If
            If Speed2On Then
                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 11.75)


                Call Wait(2000)
                If Player.Character.isInAir Then
                    Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, -1.0)
                End If
            End If
            If MaxSpeedOn Then
                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, 13.5)


                Call Wait(2000)
                If Player.Character.isInAir Then
                    Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, -1.0)
                End If
            End If


        End If


    End Sub

    ''' <summary>
    ''' On any key release while flash time is on: if none of W, A, S or D is still held, the
    ''' flash-time run stops and velocity is zeroed on all three axes.
    ''' </summary>
    Public Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If flashtimeEnabled Then
            If Not Game.isKeyPressed(Keys.W) AndAlso
                Not Game.isKeyPressed(Keys.S) AndAlso
                Not Game.isKeyPressed(Keys.A) AndAlso
                Not Game.isKeyPressed(Keys.D) Then
                flashtimespeedActive = False
                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, 0.0F, 0.0F, 0.0F)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Pulls every living ped other than the player, every object and every vehicle within radius ×
    ''' 5 (13.75) toward center. The forces along the unit direction are 6.75, 4.5 and 8.5.
    ''' </summary>
    Private Sub ApplyTornado(center As Vector3)
        ' Peds
        For Each ped As Ped In World.GetAllPeds()
            If ped.isAlive AndAlso Not ped = Player.Character Then
                Dim distance As Single = center.DistanceTo(ped.Position)

                If distance <= radius * 5.0F Then
                    ' center minus position points from the ped to the centre. Normalising makes
                    ' the push strength the same at any distance within range.
                    Dim forceDirection As Vector3 = NormalizeVector(center - ped.Position)
                    ped.ApplyForce(forceDirection * 6.75F)
                    ' Because lastDamageTime is shared, the first ped damaged in a pass resets it,
                    ' and the remaining peds must wait for a later 500 ms window.
                    If DateTime.Now.Subtract(lastDamageTime).TotalMilliseconds > damageInterval Then
                        ped.Health -= 50
                        ped.ForceRagdoll(2000, True)
                        lastDamageTime = DateTime.Now
                    End If
                End If
            End If
        Next

        ' Objects 
        For Each [object] As GTA.Object In World.GetAllObjects()
            Dim distance As Single = center.DistanceTo([object].Position)

            If distance <= radius * 5.0F Then
                Dim forceDirection As Vector3 = NormalizeVector(center - [object].Position)
                [object].ApplyForce(forceDirection * 4.5F)
            End If
        Next

        ' Vehicles 
        For Each vehicle As Vehicle In World.GetAllVehicles()
            Dim distance As Single = center.DistanceTo(vehicle.Position)

            If distance <= radius * 5.0F Then
                Dim forceDirection As Vector3 = NormalizeVector(center - vehicle.Position)
                vehicle.ApplyForce(forceDirection * 8.5F)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fires ten dusty bursts as five pairs, one burst of each pair on each of two numbered bones.
    ''' The first offset steps from 0.25 to 1.1 and the scale from 0.55 to 1.35. powers_tick calls
    ''' it on every tick, so the bursts repeat for as long as the cyclone is on.
    ''' </summary>
    Public Sub CycloneEffect(ByVal EffectsPed As Ped)
        If IsWindActive Then
            If IsCycloneActive Then

                '   *** Cyclone effects ***
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.25, 0.0, 0, 0, 0, 0, 1225, 0.55)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.25, 0.0, 0, 0, 0, 0, 1218, 0.55)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.45, 0.0, 0, 0, 0, 0, 1225, 0.75)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.45, 0.0, 0, 0, 0, 0, 1218, 0.75)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.65, 0.0, 0, 0, 0, 0, 1225, 0.95)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.65, 0.0, 0, 0, 0, 0, 1218, 0.95)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.85, 0.0, 0, 0, 0, 0, 1225, 1.15)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 0.85, 0.0, 0, 0, 0, 0, 1218, 1.15)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 1.1, 0.0, 0, 0, 0, 0, 1225, 1.35)
                Native.Function.Call(Of Integer)("TRIGGER_PTFX_ON_PED_BONE", "bang_dusty", EffectsPed, 1.1, 0.0, 0, 0, 0, 0, 1218, 1.35)

            End If

        End If
    End Sub


    ''' <summary>
    ''' Small explode effect at scale 0.12 on eight arm and hand bones. BarryOn picks orange over
    ''' blue. general_tick calls it on sprinting ground ticks.
    ''' </summary>
    Public Sub Effects(ByVal EffectsPed As Ped)
        If Not BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02,
            Bone.SKEL_R_UpperArm, Bone.SKEL_R_Hand, Bone.SKEL_R_Finger01}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_blue", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.12)
            Next

        End If

        If BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02,
          Bone.SKEL_R_UpperArm, Bone.SKEL_R_Hand, Bone.SKEL_R_Finger01}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_orange", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.12)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Same bones and colour rule as Effects, at scale 0.22. general_speed_tick calls it while
    ''' Speed 2 is driving the player.
    ''' </summary>
    Public Sub SuperEffects(ByVal EffectsPed As Ped)
        If Not BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02,
            Bone.SKEL_R_UpperArm, Bone.SKEL_R_Hand, Bone.SKEL_R_Finger01}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_blue", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.22)
            Next

        End If

        If BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02,
          Bone.SKEL_R_UpperArm, Bone.SKEL_R_Hand, Bone.SKEL_R_Finger01}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_orange", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.22)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Same bones and colour rule at scale 0.28, used while MaxSpeed is driving the player.
    ''' </summary>
    Public Sub MaxEffects(ByVal EffectsPed As Ped)
        If Not BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02,
            Bone.SKEL_R_UpperArm, Bone.SKEL_R_Hand, Bone.SKEL_R_Finger01}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_blue", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.28)
            Next

        End If

        If BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02,
             Bone.SKEL_R_UpperArm, Bone.SKEL_R_Hand, Bone.SKEL_R_Finger01}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_orange", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.28)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Merge effect at scale 0.12 on eleven arm and finger bones. general_speed_tick calls it on
    ''' every tick while slow time is on and effects are enabled.
    ''' </summary>
    Public Sub PLayerINFINITEEffects(ByVal EffectsPed As Ped)
        If Not BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger10, Bone.SKEL_L_Finger11,
            Bone.SKEL_R_Finger10, Bone.SKEL_R_Finger11, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02, Bone.SKEL_R_Hand, Bone.SKEL_R_UpperArm}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_blue", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.12)
            Next

        End If

        If BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm, Bone.SKEL_L_Hand, Bone.SKEL_L_Finger00, Bone.SKEL_L_Finger10, Bone.SKEL_L_Finger11,
          Bone.SKEL_R_Finger10, Bone.SKEL_R_Finger11, Bone.SKEL_L_Finger01, Bone.SKEL_L_Finger02, Bone.SKEL_R_Hand, Bone.SKEL_R_UpperArm}

            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_orange", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.12)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Two large effects, at 0.85 and 0.95, on the left upper arm only. other_Tick calls it on
    ''' every tornado tick, whatever EffectsEnabled says.
    ''' </summary>
    Public Sub PLayersuperINFINITEEffects(ByVal EffectsPed As Ped)
        If Not BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm}
            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_blue", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.85)
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_blue", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.95)

            Next

        End If

        If BarryOn Then
            Dim bones = New Bone() {Bone.SKEL_L_UpperArm}
            For Each bone In bones
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_sm_explode_orange", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.85)
                Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "qub_merge_orange", EffectsPed, 0, 0, 0, 0, 0, 0, CInt(bone), 0.95)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Core flash-mode tick: sprint force and animation speed, Speed decay without sprint,
    ''' slow-time clock control, and health and armour regeneration. Everything except the
    ''' TimeScaleZero flip needs FlashOn.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick

        If TimeScaleOn Then
            ' TimeScale is 0 only after flash mode was turned off in keyDown and before a tick
            ' with slow time off restores 0.2. In that window TimeScaleZero alternates, True on
            ' one tick and False on the next.
            If TimeScale = 0 Then
                TimeScaleZero = Not TimeScaleZero

            End If


        End If

        If FlashOn Then

            ' Ground only. Airborne or ragdoll ticks keep the previous PlayerSpeedValue and Speed.
            If Not Player.Character.isInAir AndAlso Not Player.Character.isRagdoll Then


                If Game.isGameKeyPressed(GameKey.Sprint) Then

                    PlayerSpeedValue = 1.75

                    If Game.isGameKeyPressed(GameKey.MoveForward) OrElse
                        Game.isGameKeyPressed(GameKey.MoveLeft) OrElse
                        Game.isGameKeyPressed(GameKey.MoveRight) Then
                        ' With Speed 6 and facing (0.6, 0.8, 0), RunDir is (3.6, 4.8, 0), because
                        ' Z is not scaled. Pressing backward alone adds no push.
                        RunDir.X = Player.Character.Direction.X * Speed
                        RunDir.Y = Player.Character.Direction.Y * Speed
                        RunDir.Z = Player.Character.Direction.Z
                        Player.Character.ApplyForce(RunDir)
                    End If

                    Native.Function.Call("set_char_all_anims_speed", Player.Character, PlayerSpeedValue)

                    If EffectsEnabled Then
                        Effects(Player.Character)
                    End If
                Else

                    ' When not sprinting, animation rate is 1.95 in melee and 1.1 otherwise.
                    If Player.Character.isInMeleeCombat Then
                        PlayerSpeedValue = 1.95F
                    Else
                        PlayerSpeedValue = 1.1F
                    End If

                    ' The result is stored back into an Integer, so it is rounded before the clamp
                    ' below.
                    Speed -= 0.5


                    If Speed < 0 Then
                        Speed = 0

                    End If
                End If

            End If

            If FlashOn Then

                ' Re-applied on every tick while flash is on, including in the air.
                Native.Function.Call("SET_ANIM_GROUP_FOR_CHAR", Player.Character, "move_player")
            End If

            ' The game clock takes TimeScale on each tick. CInt(TimeScaleZero) is -1 for True and
            ' 0 for False, so the fast-animation block runs only when TimeScale is 0 on a tick
            ' where TimeScaleZero is False. With TimeScale at 0.2 it never runs.
            If TimeScaleOn Then
                Game.TimeScale = CSng(TimeScale)
                msg("SlowTime SpeedForce", 2000)

                If TimeScale = CInt(TimeScaleZero) Then
                    Native.Function.Call("SET_CHAR_ANIMS_SPEED", Player.Character, 250.5F)
                    Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 17.5F)
                    Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, 17.5F)
                    Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, 17.5F)
                End If


            Else
                ' Without slow time, all three animation rates follow PlayerSpeedValue, and the
                ' clock and TimeScale are put back.
                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, PlayerSpeedValue)
                Native.Function.Call("Set_Char_Move_Anim_Speed_Multiplier", Player.Character, PlayerSpeedValue)
                Native.Function.Call("Set_Char_Climb_Anim_Rate", Player.Character, PlayerSpeedValue)

                Game.TimeScale = 1.0F
                ' Back to the 0.2 slow-down set in the constructor for the next time slow time
                ' is on.
                TimeScale = 0.2

            End If


        End If
        If FlashOn Then

            ' Adds a small step to armour and to health on each tick while the player is alive and
            ' below 100.
            If Player.Character.isAlive AndAlso Player.Character.Armor < 100 Then
                Player.Character.Armor += 1.05
            End If

            If Player.Character.isAlive AndAlso Player.Character.Health < 100 Then
                Player.Character.Health += 0.85
            End If

        End If
    End Sub

    ''' <summary>
    ''' Drives the three speed modes. Each mode shows its label on every tick. While sprint and any
    ''' of W, A, S or D are held, it sets velocity to the facing times 37.5, 47.5 or 65.5 and adds a
    ''' small push. Velocity is overwritten on every tick, so the player moves at that speed at once
    ''' instead of building up to it.
    ''' </summary>
    Private Sub general_speed_tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick

        If TimeScaleOn Then
            If EffectsEnabled Then
                PLayerINFINITEEffects(Player.Character)

            End If


        End If

        If Speed1On Then
            msg("SPEED 1", 2000)

            If Speed1On AndAlso
                Game.isGameKeyPressed(GameKey.Sprint) AndAlso
                (Game.isKeyPressed(Keys.W) OrElse
                Game.isKeyPressed(Keys.D) OrElse
                Game.isKeyPressed(Keys.A) OrElse
                Game.isKeyPressed(Keys.S)) Then

                ' Facing (0.6, 0.8, 0) gives a velocity of (22.5, 30, 0).
                Dim velocity As Vector3 = Vector3.Multiply(Player.Character.Direction, 37.5F)

                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, velocity.Z)

                Player.Character.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.25F))

            End If

        End If


        If Speed2On Then
            msg("SPEED 2", 2000)

            If Speed2On AndAlso
                Game.isGameKeyPressed(GameKey.Sprint) AndAlso
                (Game.isKeyPressed(Keys.W) OrElse
                Game.isKeyPressed(Keys.D) OrElse
                Game.isKeyPressed(Keys.A) OrElse
                Game.isKeyPressed(Keys.S)) Then

                Dim velocity As Vector3 = Vector3.Multiply(Player.Character.Direction, 47.5F)

                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, velocity.Z)

                Player.Character.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.25F))
                If EffectsEnabled Then
                    SuperEffects(Player.Character)
                End If

            End If

        End If


        If MaxSpeedOn Then
            msg("MAXSPEED", 2000)

            If MaxSpeedOn AndAlso
                Game.isGameKeyPressed(GameKey.Sprint) AndAlso
                (Game.isKeyPressed(Keys.W) OrElse
                Game.isKeyPressed(Keys.D) OrElse
                Game.isKeyPressed(Keys.A) OrElse
                Game.isKeyPressed(Keys.S)) Then

                Dim velocity As Vector3 = Vector3.Multiply(Player.Character.Direction, 65.5F)

                Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, velocity.Z)

                Player.Character.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.1F))

                If EffectsEnabled Then
                    MaxEffects(Player.Character)

                End If


            End If


        End If
    End Sub

    ''' <summary>
    ''' Reacts to damage the player dealt to snapshot peds and vehicles, runs the flash-time
    ''' velocity, and moves the player around the tornado. Each reaction clears the entity's
    ''' last-damage record, so the same hit is not handled again on the next tick.
    ''' </summary>
    Private Sub other_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick

        '-------[ PEDS ]-------
        If Exists(pedsToTarget) Then

            For Each ped As Ped In pedsToTarget
                If Exists(ped) Then
                    If Native.Function.Call(Of Boolean)("HAS_CHAR_BEEN_DAMAGED_BY_CHAR", ped, Player.Character) Then

                        ' Unarmed hits outside slow time get a light reaction: 100 ms ragdoll and
                        ' a 0.1 push. Under slow time, the block further down gives 1200 ms and
                        ' 1.0 instead.
                        If Player.Character.Weapons.Current = Weapon.Unarmed AndAlso Not TimeScaleOn Then
                            If Native.Function.Call(Of Boolean)("IS_CHAR_DEAD", ped) = False Then
                                Native.Function.Call("CLEAR_CHAR_LAST_DAMAGE_ENTITY", ped)
                                ped.ForceRagdoll(100, True)
                                ped.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.1F))
                            End If

                        End If


                        ' Knife hits are handled whether or not slow time is on. damage_char is
                        ' called with 200, followed by a 500 ms ragdoll and a 0.5 push.
                        If Player.Character.Weapons.Current = Weapon.Melee_Knife Then

                            If Native.Function.Call(Of Boolean)("IS_CHAR_DEAD", ped) = False Then
                                Native.Function.Call("damage_char", ped, 200, 0)

                                Native.Function.Call("CLEAR_CHAR_LAST_DAMAGE_ENTITY", ped)
                                ped.ForceRagdoll(500, True)
                                ped.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.5F))
                            End If


                        End If

                    End If

                End If


            Next
        End If

        ' Holds the player at 37.5 along the facing while a movement key is down. Releasing all
        ' four keys lets keyUp zero the velocity.
        If flashtimeEnabled Then
            If flashtimespeedActive Then
                If Game.isKeyPressed(Keys.W) OrElse
                    Game.isKeyPressed(Keys.S) OrElse
                    Game.isKeyPressed(Keys.A) OrElse
                    Game.isKeyPressed(Keys.D) Then

                    Dim velocity As Vector3 = Vector3.Multiply(Player.Character.Direction, 37.5F)
                    Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, velocity.Z)

                End If

            End If

        End If

        ' This runs after the 37.5 set above in the same tick, so the 75.5 burst replaces it while
        ' sprint is held.
        If flashtimeEnabled AndAlso flashtimespeedActive AndAlso quickmode AndAlso Game.isGameKeyPressed(GameKey.Sprint) Then
            Dim velocity As Vector3 = Vector3.Multiply(Player.Character.Direction, 75.5F)
            Native.Function.Call("SET_CHAR_VELOCITY", Player.Character, velocity.X, velocity.Y, velocity.Z)

            Player.Character.ApplyForce(Vector3.Multiply(Player.Character.Direction, 0.5F))

        End If

        '-------[ TIME SCALE ]-------
        If TimeScaleOn Then
            '-------[ PEDS ]-------
            If Exists(pedsToTarget) Then

                For Each ped As Ped In pedsToTarget
                    If Exists(ped) Then
                        If Native.Function.Call(Of Boolean)("HAS_CHAR_BEEN_DAMAGED_BY_CHAR", ped, Player.Character) Then

                            If Player.Character.Weapons.Current = Weapon.Unarmed Then
                                If Native.Function.Call(Of Boolean)("IS_CHAR_DEAD", ped) = False Then
                                    Native.Function.Call("CLEAR_CHAR_LAST_DAMAGE_ENTITY", ped)
                                    ped.ForceRagdoll(1200, True)
                                    ped.ApplyForce(Vector3.Multiply(Player.Character.Direction, 1.0F))
                                End If

                            End If

                        End If

                    End If

                Next

            End If

            '-------[ VEHICLES ]-------
            If Exists(vehiclesToTarget) Then
                ' Under slow time, unarmed damage to an on-screen snapshot vehicle calls
                ' damage_car and pushes it by 1.5, then clears the damage record.
                For Each v As Vehicle In vehiclesToTarget
                    If Exists(v) AndAlso v <> Player.Character.CurrentVehicle AndAlso v.isOnScreen Then

                        If Native.Function.Call(Of Boolean)("HAS_CAR_BEEN_DAMAGED_BY_CHAR", v, Player.Character) Then
                            If Player.Character.Weapons.Current = Weapon.Unarmed Then

                                Native.Function.Call("damage_car", v)

                                Native.Function.Call("CLEAR_CAR_LAST_DAMAGE_ENTITY", v)
                                v.ApplyForce(Vector3.Multiply(Player.Character.Direction, 1.5F))
                            End If

                        End If

                    End If
                Next

            End If

        End If

        If isTornadoActive Then
            With Player.Character
                ' Advances orbitSpeed degrees per second of frame time. At 1000 and a 0.016 s
                ' frame the angle moves 16 degrees. One subtraction keeps it below 360 only
                ' while a step stays under 360, which means a frame under 0.36 s.
                angle += orbitSpeed * Game.LastFrameTime
                If (angle >= 360.0F) Then
                    angle -= 360.0F
                End If

                ' Converts degrees to radians and places the player on the circle of the given
                ' radius around centerPosition, at the centre's height. An angle of 90 puts the
                ' player at centre + (0, 2.75).
                Dim radian As Double = Math.PI / 180.0 * angle
                Dim x As Double = centerPosition.X + radius * Math.Cos(radian)
                Dim y As Double = centerPosition.Y + radius * Math.Sin(radian)
                .Position = New Vector3(CSng(x), CSng(y), centerPosition.Z)
                ' Heading is the orbit angle plus 90, wrapped once. An angle of 300 gives 390,
                ' which becomes 30.
                Dim heading As Single = angle + 90.0F

                If (heading >= 360.0F) Then
                    heading -= 360.0F
                End If

                .Heading = heading
            End With
            ' Each tick the surroundings are pulled toward the fixed centre, not toward the
            ' player's new position.
            ApplyTornado(centerPosition)


            PLayersuperINFINITEEffects(Player.Character)


        End If
    End Sub

    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles MyBase.ConsoleCommand
    End Sub

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs) Handles MyBase.PerFrameDrawing

    End Sub

    ''' <summary>
    ''' Shows literal text at once for time milliseconds. The tick handlers call it on every tick,
    ''' which keeps their labels visible.
    ''' </summary>
    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub

#Region "INI"
    ''' <summary>
    ''' Reads through the Win32 profile API into a 500-character buffer. A missing key yields
    ''' default_value, and a longer value is cut at the buffer size.
    ''' </summary>
    Private Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim tmp As New StringBuilder(500)

        GetPrivateProfileString(section_name, key_name, default_value, tmp, 500, iniFile)

        Return tmp.ToString()
    End Function

    Private Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    ''' <summary>
    ''' Creates an empty file when none exists and disposes the writer at once, then waits 100 ms
    ''' before returning.
    ''' </summary>
    Private Sub checkIniExists()
        If Not File.Exists(iniFile) Then
            File.CreateText(iniFile).Dispose()
            Wait(100)
        End If
    End Sub

    ''' <summary>
    ''' Writes def only when the key reads back empty, then reads again, so an existing value is
    ''' never overwritten.
    ''' </summary>
    Private Function Read_INI_String(ByVal opt As String, ByVal categoy As String, ByVal def As String) As String
        If ReadINI(opt, categoy, "") = "" Then
            WriteINI(opt, categoy, def)
        End If
        Return ReadINI(opt, categoy, def)
    End Function
#End Region

    ''' <summary>
    ''' Returns a unit vector, or the zero vector for zero length to avoid dividing by 0. For
    ''' example, (3, 4, 0) has length 5 and becomes (0.6, 0.8, 0).
    ''' </summary>
    Private Function NormalizeVector(vector As Vector3) As Vector3
        Dim length As Single = CSng(Math.Sqrt(vector.X * vector.X + vector.Y * vector.Y + vector.Z * vector.Z))

        If length = 0.0F Then
            Return New Vector3(0.0F, 0.0F, 0.0F)
        End If

        Return New Vector3(vector.X / length, vector.Y / length, vector.Z / length)
    End Function

End Class
