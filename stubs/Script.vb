' Stand-in for the game's script hook: the Script base class, its settings file and event
' arguments. Not the game; the host loop in Host.vb raises the events.

''' <summary>
''' A script the host creates and drives: Tick every Interval ms, KeyDown and KeyUp.
''' </summary>
Public Class Script
    Public Property Interval As Integer
    Public ReadOnly Property Settings As SettingsFile

    Public Event Tick As EventHandler
    Public Event KeyDown(sender As Object, e As KeyEventArgs)
    Public Event KeyUp(sender As Object, e As KeyEventArgs)
    Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)
    Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)

    Public Sub New()
        Settings = New SettingsFile(Path.ChangeExtension(Me.GetType().Assembly.Location, ".ini"))
    End Sub

    Public ReadOnly Property Player As Player
        Get
            Return World.Player
        End Get
    End Property

    ''' <summary>
    ''' Game time stands still while a script waits, so the stand-in returns at once.
    ''' </summary>
    Public Sub Wait(ms As Integer)
    End Sub

    ''' <summary>
    ''' An entity that is still in the world, or any other thing that is not Nothing.
    ''' </summary>
    Public Function Exists(thing As Object) As Boolean
        If TypeOf thing Is Entity Then Return CType(thing, Entity).Exists
        Return thing IsNot Nothing
    End Function

    Friend Sub RaiseTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub

    Friend Sub RaiseKey(key As Keys, down As Boolean)
        If down Then
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        Else
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End If
    End Sub
End Class

Public Class KeyEventArgs : Inherits EventArgs
    Public ReadOnly Property Key As Keys

    Public Sub New(key As Keys)
        Me.Key = key
    End Sub
End Class

Public Class ConsoleEventArgs : Inherits EventArgs
End Class

Public Class GraphicsEventArgs : Inherits EventArgs
End Class

''' <summary>
''' The script's ini file: [Section] lines, then Name=Value lines.
''' </summary>
Public Class SettingsFile
    Private ReadOnly file As String
    Private ReadOnly sections As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(file As String)
        Me.file = file
        If Not IO.File.Exists(file) Then Return
        Dim section = ""
        For Each line In IO.File.ReadAllLines(file).Select(Function(l) l.Trim())
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                section = line.Substring(1, line.Length - 2)
            ElseIf line.Contains("=") Then
                SetValue(line.Substring(0, line.IndexOf("="c)).Trim(), section, line.Substring(line.IndexOf("="c) + 1).Trim())
            End If
        Next
    End Sub

    Public Function GetValueString(name As String, section As String, Optional [default] As String = "") As String
        Dim values As Dictionary(Of String, String) = Nothing
        Dim value As String = Nothing
        If sections.TryGetValue(section, values) AndAlso values.TryGetValue(name, value) Then Return value
        Return [default]
    End Function

    ''' <summary>
    ''' Reads a key name such as M, or a number such as 6, as a key.
    ''' </summary>
    Public Function GetValueKey(name As String, section As String, [default] As Keys) As Keys
        Dim key As Keys
        If [Enum].TryParse(GetValueString(name, section), True, key) Then Return key
        Return [default]
    End Function

    Public Sub SetValue(name As String, section As String, value As Object)
        If Not sections.ContainsKey(section) Then sections(section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        sections(section)(name) = value.ToString()
    End Sub

    Public Sub Save()
        IO.File.WriteAllLines(file, sections.SelectMany(Function(s) {"[" & s.Key & "]"}.Concat(s.Value.Select(Function(v) v.Key & "=" & v.Value))))
    End Sub
End Class
