' Stand-in for the script hook's host loop. Not the game: it loads a script assembly, creates
' each Script class in it and drives them from commands read one a line.

Public Module Host
    Public ReadOnly Scripts As New List(Of Script)

    Sub Main(args As String())
        Load(args(0))
        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            Try
                Execute(line)
            Catch ex As Exception
                Console.WriteLine("error: " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
    End Sub

    ''' <summary>
    ''' Starts a new world with the player alone in it, then creates the assembly's scripts.
    ''' </summary>
    Public Sub Load(assemblyFile As String)
        World.Reset()
        Scripts.Clear()
        For Each type In Assembly.LoadFrom(assemblyFile).GetTypes().Where(Function(t) t.IsSubclassOf(GetType(Script)))
            Scripts.Add(CType(Activator.CreateInstance(type), Script))
        Next
    End Sub

    Public Sub Execute(line As String)
        Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Select Case words(0).ToLowerInvariant()
            Case "press"
                Key(words(1), True)
                Key(words(1), False)
            Case "down"
                Key(words(1), True)
            Case "up"
                Key(words(1), False)
            Case "tick"
                For frame = 1 To If(words.Length > 1, CInt(words(1)), 1)
                    For Each script In Scripts
                        Game.LastFrameTime = script.Interval / 1000.0F
                        script.RaiseTick()
                    Next
                Next
            Case "ped", "vehicle", "object"
                Console.WriteLine(World.Add(words(0).ToLowerInvariant(), New Vector3(CSng(Val(words(1))), CSng(Val(words(2))), CSng(Val(words(3))))))
            Case "set"
                Dim entity = Find(words(1))
                Dim [property] = entity.GetType().GetProperty(words(2), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                [property].SetValue(entity, Convert.ChangeType(words(3), [property].PropertyType, CultureInfo.InvariantCulture))
            Case "hit"
                Find(words(1)).LastDamager = World.Player.Character
            Case "weapon"
                World.Player.Character.Weapons.Current = CType([Enum].Parse(GetType(Weapon), words(1), True), Weapon)
            Case "show"
                Console.WriteLine(String.Format(CultureInfo.InvariantCulture, "time scale {0}, model {1}, never tired {2}, weapon {3}",
                    Game.TimeScale, World.Player.Model.Name, World.Player.NeverGetsTired, World.Player.Character.Weapons.Current))
                For Each entity In World.Entities
                    Console.WriteLine(entity.ToString() & ": " & String.Join(", ",
                        From p In entity.GetType().GetProperties() Where p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String)
                        Select String.Format(CultureInfo.InvariantCulture, "{0} {1}", p.Name, p.GetValue(entity))))
                Next
            Case Else
                Console.WriteLine("unknown command: " & words(0))
        End Select
    End Sub

    ''' <summary>
    ''' Holds or lets go of a key, then raises KeyDown or KeyUp on every script.
    ''' </summary>
    Private Sub Key(name As String, down As Boolean)
        Dim pressed = CType([Enum].Parse(GetType(Keys), name, True), Keys)
        If down Then Game.HeldKeys.Add(pressed) Else Game.HeldKeys.Remove(pressed)
        For Each script In Scripts
            script.RaiseKey(pressed, down)
        Next
    End Sub

    ''' <summary>
    ''' An entity by its number, or the player's ped by the word player.
    ''' </summary>
    Private Function Find(name As String) As Entity
        Return World.Entities(If(name.ToLowerInvariant() = "player", 0, CInt(name)))
    End Function
End Module
