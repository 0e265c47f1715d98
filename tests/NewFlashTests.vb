''' <summary>
''' Each test starts the host on a new world and a new NewFlash, types commands into it and
''' reads what it prints.
''' </summary>
Public Class NewFlashTests
    Private ReadOnly output As New StringWriter()

    ''' <summary>
    ''' Writes the settings file, or removes it for a first start, then loads the script.
    ''' </summary>
    Private Sub Start(Optional settings As String = Nothing)
        Dim ini = Path.ChangeExtension(GetType(the_savitar.NewFlash).Assembly.Location, ".ini")
        If settings Is Nothing Then File.Delete(ini) Else File.WriteAllText(ini, settings)
        Console.SetOut(output)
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
            Return Host.Scripts(0).Player
        End Get
    End Property

    <Fact>
    Public Sub FlashKeySwitchesTheModeOnAndOff()
        Start()
        Dim printed = Run("press M", "tick", "show")
        Assert.Contains("""The Savitar!!!""", printed)
        Assert.Contains("model ig_faustin", printed)
        Assert.True(Player.NeverGetsTired)

        printed = Run("press M", "tick", "show")
        Assert.Contains("""Niko!!!""", printed)
        Assert.Contains("time scale 1, model player", printed)
        Assert.Equal(1.0F, Game.TimeScale)
    End Sub
End Class
