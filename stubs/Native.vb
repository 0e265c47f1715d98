' Stand-in for the script hook's native calls. Not the game: each call is printed as one
' line, and only the natives whose outcome a script reads back act on the world.

Namespace Native
    Public Class [Function]
        Private Shared soundIDs As Integer

        Public Shared Sub [Call](name As String, ParamArray args As Object())
            Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Object()) As T
            Dim result = Run(name, args)
            ' Any native this stub does not act on gives Nothing, so a typed call returns that
            ' type's default, such as False or 0, where the game would return its own result.
            If result Is Nothing Then Return Nothing
            Return CType(result, T)
        End Function

        Private Shared Function Run(name As String, args As Object()) As Object
            Console.WriteLine(name & "(" & String.Join(", ", args.Select(AddressOf Show)) & ")")
            Select Case name.ToUpperInvariant()
                Case "SET_CHAR_VELOCITY"
                    CType(args(0), Ped).Velocity = New Vector3(CSng(args(1)), CSng(args(2)), CSng(args(3)))
                Case "DAMAGE_CHAR"
                    CType(args(0), Ped).Health -= CInt(args(1))
                Case "IS_CHAR_DEAD"
                    Return Not CType(args(0), Ped).isAlive
                Case "HAS_CHAR_BEEN_DAMAGED_BY_CHAR", "HAS_CAR_BEEN_DAMAGED_BY_CHAR"
                    Return CType(args(0), Entity).LastDamager Is args(1)
                Case "CLEAR_CHAR_LAST_DAMAGE_ENTITY", "CLEAR_CAR_LAST_DAMAGE_ENTITY"
                    CType(args(0), Entity).LastDamager = Nothing
                Case "GET_SOUND_ID"
                    soundIDs += 1
                    Return soundIDs
            End Select
            Return Nothing
        End Function

        Private Shared Function Show(arg As Object) As String
            If TypeOf arg Is String Then Return """" & CStr(arg) & """"
            If TypeOf arg Is Single OrElse TypeOf arg Is Double Then Return CDbl(arg).ToString("0.###", CultureInfo.InvariantCulture)
            Return String.Format(CultureInfo.InvariantCulture, "{0}", arg)
        End Function
    End Class
End Namespace
