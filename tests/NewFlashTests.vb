''' <summary>
''' Each test starts the host on a new world and a new NewFlash, types commands into it and
''' reads what it prints.
''' </summary>
Public Class NewFlashTests
    ''' <summary>
    ''' Takes everything printed to the console once Start redirects it; Run empties it first, so
    ''' each Run returns only the lines its own commands printed.
    ''' </summary>
    Private ReadOnly output As New StringWriter()

    ''' <summary>
    ''' Writes the settings file, or removes it for a first start, then loads the script.
    ''' </summary>
    Private Sub Start(Optional settings As String = Nothing)
        ' File.Delete does not throw when the file is already gone, so a first start works whether
        ' or not an earlier test left the file behind.
        If settings Is Nothing Then File.Delete(IniFile) Else File.WriteAllText(IniFile, settings)
        ' Redirected before Load, so anything the script prints while it is being created is
        ' caught too.
        Console.SetOut(output)
        ' Load resets the world and creates a new script, so each test begins with the player
        ' alone as entity 0, time scale 1 and no keys held.
        Host.Load(GetType(the_savitar.NewFlash).Assembly.Location)
    End Sub

    ''' <summary>
    ''' Types the commands and returns what they printed.
    ''' </summary>
    Private Function Run(ParamArray commands As String()) As String
        output.GetStringBuilder().Clear()
        For Each line In commands
            Host.Execute(line)
        Next
        Return output.ToString()
    End Function

    Private ReadOnly Property Player As Player
        Get
            ' Every script's Player is the one World.Player, so the first script is enough.
            Return Host.Scripts(0).Player
        End Get
    End Property

    Private ReadOnly Property IniFile As String
        Get
            ' This is the same path the Script constructor builds, so the test writes the very
            ' file the script reads.
            Return Path.ChangeExtension(GetType(the_savitar.NewFlash).Assembly.Location, ".ini")
        End Get
    End Property

    <Fact>
    Public Sub SettingsAreWrittenAtTheFirstStartAndReadAtTheNext()
        Start()
        Dim ini = File.ReadAllText(IniFile)
        For Each setting In {"FlashKey=M", "ArmorKey=B", "UseFlashModel=1", "Speed=6", "FlashTime=R", "WindPowers=T",
                             "Tornado=G", "Cyclone=Q", "Phasing=P", "Speed1=H", "Speed2=J", "MaxSpeed=K", "EffectsEnabled=1"}
            Assert.Contains(setting, ini)
        Next

        ' An empty ArmorKey fails Enum.TryParse in GetValueKey, so the default B is used, and the
        ' test expects the script to write B back to the file.
        Start(ini.Replace("FlashKey=M", "FlashKey=N").Replace("ArmorKey=B", "ArmorKey="))
        Assert.DoesNotContain("Savitar", Run("press M"))
        Assert.Contains("The Savitar!!!", Run("press N"))
        Assert.Contains("ArmorKey=B", File.ReadAllText(IniFile))
        Assert.Contains("Armor OFF!!!", Run("press B"))
    End Sub

    <Fact>
    Public Sub SettingsCanKeepTheModelAndTurnTheEffectsOff()
        ' Lines are split by vbLf alone; SettingsFile trims each line, so this reads as two
        ' sections.
        Start("[Main]" & vbLf & "UseFlashModel=0" & vbLf & "[General]" & vbLf & "EffectsEnabled=0")
        Dim printed = Run("press M", "down ShiftKey", "down W", "tick", "show")
        Assert.Contains("model player", printed)
        Assert.DoesNotContain("PTFX", printed)
    End Sub

    <Fact>
    Public Sub FlashKeySwitchesTheModeOnAndOff()
        Start()
        ' None of these keys may print anything before the flash key has switched the mode on.
        Dim printed = Run("press B", "press T", "press H", "tick")
        Assert.DoesNotContain("PRINT_STRING", printed)

        printed = Run("press M", "tick", "show")
        Assert.Contains("""The Savitar!!!""", printed)
        Assert.Contains("model ig_faustin", printed)
        Assert.True(Player.NeverGetsTired)

        printed = Run("press M", "tick", "show")
        Assert.Contains("""Niko!!!""", printed)
        Assert.Contains("SET_CHAR_ALL_ANIMS_SPEED(player, 1)", printed)
        Assert.Contains("time scale 1, model player", printed)
        Assert.False(Player.NeverGetsTired)
    End Sub

    <Fact>
    Public Sub ArmorKeySwitchesModelAndEffectColour()
        Start()
        Dim printed = Run("press M", "press B", "down ShiftKey", "down W", "tick", "show")
        Assert.Contains("Armor OFF!!!", printed)
        Assert.Contains("model ig_darko", printed)
        Assert.Contains("qub_sm_explode_orange", printed)
        Assert.DoesNotContain("qub_sm_explode_blue", printed)

        printed = Run("press B", "tick", "show")
        Assert.Contains("Armor ON!!!", printed)
        Assert.Contains("model ig_faustin", printed)
        Assert.Contains("qub_sm_explode_blue", printed)
    End Sub

    <Fact>
    Public Sub SprintPushesAlongTheFacingAndHeals()
        Start()
        ' Heading 90 gives Direction (cos 90°, sin 90°, 0) = (0, 1, 0), so the default Speed of 6
        ' should land wholly on Y. Health 50 should rise to 51 and Armor to 1 in the one tick.
        Dim printed = Run("press M", "set player Heading 90", "set player Health 50", "down ShiftKey", "down W", "tick")
        Assert.Equal(0, Player.Character.Velocity.X, 3)
        Assert.Equal(6, Player.Character.Velocity.Y, 3)
        ' The name is matched as the script spells it, because Run prints the name unchanged and
        ' Contains is case-sensitive.
        Assert.Contains("set_char_all_anims_speed(player, 1.75)", printed)
        ' The bone is expected as its number, 0 for SKEL_L_UpperArm, which is the first member of
        ' Bone.
        Assert.Contains("TRIGGER_PTFX_ON_PED_BONE(""qub_sm_explode_blue"", player, 0, 0, 0, 0, 0, 0, " & CInt(Bone.SKEL_L_UpperArm), printed)
        Assert.Equal(51, Player.Character.Health)
        Assert.Equal(1, Player.Character.Armor)
    End Sub

    <Fact>
    Public Sub SpeedModesSetRunSpeedAndJumpLift()
        Start()
        Run("press M")
        ' Each tuple holds the mode key, its message, the sprint speed as Show prints a Single
        ' (format 0.###), and the lift a jump should give.
        For Each mode In {("H", "SPEED 1", "37.5", 10.0F), ("J", "SPEED 2", "47.5", 11.75F), ("K", "MAXSPEED", "65.5", 13.5F)}
            Dim printed = Run("press " & mode.Item1, "down Space", "tick", "up Space")
            Assert.Contains("""" & mode.Item2 & """", printed)
            Assert.Equal(mode.Item4, Player.Character.Velocity.Z)

            printed = Run("down ShiftKey", "down S", "tick", "up S", "up ShiftKey")
            ' At heading 0 Direction is (1, 0, 0), so all of the sprint speed is expected on X.
            Assert.Contains("SET_CHAR_VELOCITY(player, " & mode.Item3 & ", 0, 0)", printed)
        Next

        ' A ped that is both in water and swimming should get an upward velocity of 2 when
        ' sprinting.
        Run("set player isInWater true", "set player isSwimming true", "down ShiftKey", "tick")
        Assert.Equal(2.0F, Player.Character.Velocity.Z)
    End Sub

    <Fact>
    Public Sub SlowTimeSlowsTheGameAndHitsHarder()
        Start()
        ' World.Add names entities by their index, so the ped is 1, the near vehicle is "vehicle
        ' 2" at distance 5 and the far one is "vehicle 3" at distance 50. Hit sets LastDamager, so
        ' the stub's HAS_..._DAMAGED_BY_CHAR returns True for them.
        Dim printed = Run("press M", "tick", "press R", "tick", "ped 2 0 0", "vehicle 5 0 0", "vehicle 50 0 0", "press LButton", "hit 1", "hit 2", "hit 3", "tick")
        Assert.Equal(0.2F, Game.TimeScale)
        Assert.Contains("SlowTime SpeedForce", printed)
        Assert.Contains("qub_merge_blue", printed)
        Assert.Equal(1200, World.GetAllPeds()(1).RagdollTime)
        Assert.Contains("damage_car(vehicle 2)", printed)
        Assert.Equal(1.5F, World.GetAllVehicles()(0).Velocity.X)
        ' The vehicle 50 away is expected to be left alone even though it was hit.
        Assert.DoesNotContain("damage_car(vehicle 3)", printed)

        ' R should toggle the scale back to 1 and then to 0.2 again.
        Run("press R", "tick")
        Assert.Equal(1.0F, Game.TimeScale)
        Run("press R", "tick")
        Assert.Equal(0.2F, Game.TimeScale)
    End Sub

    <Fact>
    Public Sub MovingInStoppedTimeRunsAndStops()
        Start()
        ' The pressing order M, R, M, M turns flash on, starts slow time, and switches flash off
        ' and on again before time is stopped.
        Run("press M", "press R", "press M", "press M", "tick", "down W", "tick")
        Assert.Equal(37.5F, Player.Character.Velocity.X)
        ' Only KeyUp is raised here, with no tick, so the stop must happen in the key handler
        ' itself.
        Run("up W")
        Assert.Equal(0.0F, Player.Character.Velocity.X)

        Dim printed = Run("tick", "down ShiftKey", "down W", "tick")
        Assert.Contains("SET_CHAR_VELOCITY(player, 75.5, 0, 0)", printed)
    End Sub

    <Fact>
    Public Sub MeleeHitsRagdollAndKnifeHurts()
        Start()
        ' The ped at (2, 0, 0) lies straight ahead of the player at heading 0, so the push is
        ' expected on X only.
        Run("press M", "ped 2 0 0", "press LButton", "hit 1", "tick")
        Dim ped = World.GetAllPeds()(1)
        Assert.Equal(100, ped.RagdollTime)
        Assert.Equal(0.1F, ped.Velocity.X)
        Assert.Equal(100, ped.Health)

        Run("weapon Melee_Knife", "hit 1", "tick")
        Assert.Equal(500, ped.RagdollTime)
        ' 100 − 200 = −100, so the knife hit is expected to call DAMAGE_CHAR with 200.
        Assert.Equal(-100, ped.Health)
    End Sub

    <Fact>
    Public Sub WindKeySwitchesWindPower()
        Start()
        Assert.Contains("Wind Power Activated!", Run("press M", "press T"))
        Assert.Contains("Wind Power Deactivated!", Run("press T"))
    End Sub

    <Fact>
    Public Sub CycloneArmsPushWhatIsAhead()
        Start()
        ' With heading 0 the player faces +X. The first ped, vehicle and object sit on or near the
        ' X axis, while their twins lie off to the side and are expected to stay still.
        Dim printed = Run("press M", "press T", "ped 10 1 0", "ped 10 5 0", "vehicle 20 0 0", "vehicle 20 8 0", "object 15 0.5 0", "object 15 -9 0", "press Q", "tick")
        Assert.Contains("Cyclone Arms", printed)
        Assert.Contains("PLAY_SOUND_FROM_PED", printed)
        Assert.Contains("bang_dusty", printed)
        Dim peds = World.GetAllPeds(), vehicles = World.GetAllVehicles(), objects = World.GetAllObjects()
        Assert.True(peds(1).isRagdoll)
        Assert.Equal(1.5F, peds(1).Velocity.X)
        Assert.False(peds(2).isRagdoll)
        Assert.Equal(0.75F, vehicles(0).Velocity.X)
        Assert.Equal(0.0F, vehicles(1).Velocity.X)
        Assert.Equal(1.75F, objects(0).Velocity.X)
        Assert.Equal(0.0F, objects(1).Velocity.X)

        ' Q again should stop the sound, and so should switching wind off with T while the cyclone
        ' is running.
        Assert.Contains("stop_sound", Run("press Q", "tick"))
        Run("press Q", "tick")
        Assert.Contains("stop_sound", Run("press T"))
    End Sub

    <Fact>
    Public Sub TornadoCirclesAndPullsIn()
        Start()
        ' Without wind power, G should do nothing.
        Dim printed = Run("press M", "press G", "tick")
        Assert.DoesNotContain("Tornado!", printed)

        ' Ped 1 is at distance 5 and ped 2 at 30, the vehicle is 10 away along −Y and the object 5
        ' away. The player is expected to circle at 2.75 from the origin, turned to heading 100.
        Run("press T", "ped 5 0 0", "ped 30 0 0", "vehicle 0 -10 0", "object -3 -4 0", "press G", "tick")
        Assert.False(Player.Character.Visible)
        Assert.Equal(2.75F, Player.Character.Position.DistanceTo(New Vector3(0, 0, 0)), 3)
        Assert.Equal(100.0F, Player.Character.Heading, 3)
        Dim peds = World.GetAllPeds()
        Assert.Equal(-6.75F, peds(1).Velocity.X)
        ' Only the near ped should lose health: 100 drops to 50, while the far ped keeps 100.
        Assert.Equal(50, peds(1).Health)
        Assert.Equal(100, peds(2).Health)
        Assert.Equal(8.5F, World.GetAllVehicles()(0).Velocity.Y)
        Assert.Equal(2.7F, World.GetAllObjects()(0).Velocity.X, 3)

        Run("press G")
        Assert.True(Player.Character.Visible)

        ' Switching wind off while the tornado runs should leave the player visible and unmoved on
        ' the next tick.
        Run("press G", "press T")
        Dim position = Player.Character.Position
        Run("tick")
        Assert.True(Player.Character.Visible)
        Assert.Equal(position, Player.Character.Position)
    End Sub

    <Fact>
    Public Sub PhasingKeySwitchesCollisionAndProofs()
        Start()
        Dim printed = Run("press M", "press P", "tick")
        Assert.Contains("SET_CHAR_COLLISION(player, False, False)", printed)
        Assert.Contains("Phasing Activated", printed)
        Assert.True(Player.Character.Invincible)
        ' MakeProofTo joins the five Booleans with "/", so all proofs on reads as five Trues.
        Assert.Equal("True/True/True/True/True", Player.Character.Proofs)
        ' Phasing is expected to give a small upward nudge of 0.125 in the same tick.
        Assert.Equal(0.125F, Player.Character.Velocity.Z)

        printed = Run("press P", "tick")
        Assert.Contains("SET_CHAR_COLLISION(player, True, True)", printed)
        Assert.False(Player.Character.Invincible)
        Assert.Equal("False/False/False/False/False", Player.Character.Proofs)
    End Sub
End Class
