' Stand-in for the game's world: the player, peds, vehicles and objects with the values a
' script reads and sets, the keys held down and the time scale. Not the game: there is no
' physics, so a force only adds to the velocity and nothing moves on its own.

Public Structure Vector3
    Public X, Y, Z As Single

    Public Shared ReadOnly RelativeFront As New Vector3(0, 1, 0)
    Public Shared ReadOnly RelativeBack As New Vector3(0, -1, 0)
    Public Shared ReadOnly RelativeLeft As New Vector3(-1, 0, 0)
    Public Shared ReadOnly RelativeRight As New Vector3(1, 0, 0)
    Public Shared ReadOnly RelativeTop As New Vector3(0, 0, 1)

    Public Sub New(x As Single, y As Single, z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator

    Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Operator

    Public Shared Operator *(a As Vector3, scale As Single) As Vector3
        Return New Vector3(a.X * scale, a.Y * scale, a.Z * scale)
    End Operator

    Public Shared Function Multiply(a As Vector3, scale As Single) As Vector3
        Return a * scale
    End Function

    Public Function DistanceTo(other As Vector3) As Single
        Dim d = other - Me
        Return CSng(Math.Sqrt(d.X * d.X + d.Y * d.Y + d.Z * d.Z))
    End Function

    Public Overrides Function ToString() As String
        Return String.Format(CultureInfo.InvariantCulture, "({0:0.###}, {1:0.###}, {2:0.###})", X, Y, Z)
    End Function
End Structure

Public Class Model
    Public ReadOnly Property Name As String

    Public Sub New(name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' Width, length and height of a plain car.
    ''' </summary>
    Public Function GetDimensions() As Vector3
        ' Every model gives these same dimensions in this stub, whatever its name, while the game
        ' gives each model its own size.
        Return New Vector3(2, 5, 1.5F)
    End Function
End Class

Public MustInherit Class Entity
    Friend Name As String
    Friend LastDamager As Entity
    Public Property Exists As Boolean = True
    Public Property Position As Vector3
    ''' <summary>
    ''' Degrees counter-clockwise from the X axis.
    ''' </summary>
    Public Property Heading As Single
    Public Property Velocity As Vector3
    Public Property isOnFire As Boolean

    Public ReadOnly Property Direction As Vector3
        Get
            Dim radians = Heading * Math.PI / 180
            Return New Vector3(CSng(Math.Cos(radians)), CSng(Math.Sin(radians)), 0)
        End Get
    End Property

    Public Sub ApplyForce(force As Vector3)
        Velocity += force
    End Sub

    Public Shared Operator =(a As Entity, b As Entity) As Boolean
        Return a Is b
    End Operator

    Public Shared Operator <>(a As Entity, b As Entity) As Boolean
        Return a IsNot b
    End Operator

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class

Public Class Ped : Inherits Entity
    Public Property Health As Integer = 100
    Public Property Armor As Integer
    Public Property isInAir As Boolean
    Public Property isInWater As Boolean
    Public Property isSwimming As Boolean
    Public Property isInMeleeCombat As Boolean
    Public Property isRagdoll As Boolean
    Public Property RagdollTime As Integer
    Public Property Visible As Boolean = True
    Public Property Invincible As Boolean
    Public Property Proofs As String = "False/False/False/False/False"
    Public Property CurrentVehicle As Vehicle
    Public ReadOnly Property Weapons As New WeaponSet()
    Public ReadOnly Property Task As New PedTasks()

    Public ReadOnly Property isAlive As Boolean
        Get
            Return Health > 0
        End Get
    End Property

    ''' <summary>
    ''' The flag is ignored and the ped is only marked as ragdolling with the time kept, while in
    ''' the game the ped goes limp and falls.
    ''' </summary>
    Public Sub ForceRagdoll(ms As Integer, flag As Boolean)
        isRagdoll = True
        RagdollTime = ms
    End Sub

    Public Sub MakeProofTo(bullets As Boolean, fire As Boolean, explosions As Boolean, falls As Boolean, melee As Boolean)
        Proofs = String.Join("/", bullets, fire, explosions, falls, melee)
    End Sub
End Class

Public Class PedTasks
    ''' <summary>
    ''' This stub only prints the call and leaves the ped's tasks as they were, while the game stops
    ''' them at once.
    ''' </summary>
    Public Sub ClearAllImmediately()
        Console.WriteLine("ClearAllImmediately()")
    End Sub
End Class

Public Class WeaponSet
    Public Property Current As Weapon = Weapon.Unarmed
End Class

Public Class Vehicle : Inherits Entity
    Public ReadOnly Property Model As New Model("car")
    ''' <summary>
    ''' Every vehicle stays on screen in this stub, while the game reports whether the vehicle is in
    ''' view.
    ''' </summary>
    Public Property isOnScreen As Boolean = True

    ''' <summary>
    ''' Turns an offset given along the vehicle's right, front and top into a world position.
    ''' </summary>
    Public Function GetOffsetPosition(offset As Vector3) As Vector3
        Dim front = Direction
        Return Position + New Vector3(front.Y, -front.X, 0) * offset.X + front * offset.Y + Vector3.RelativeTop * offset.Z
    End Function
End Class

Public Class [Object] : Inherits Entity
    Public Property Attached As Boolean

    Public Sub Detach()
        Attached = False
    End Sub
End Class

Public Class Player
    Public Property Model As New Model("player")
    Public Property NeverGetsTired As Boolean
    Public ReadOnly Property Character As New Ped() With {.Name = "player"}
End Class

Public Class World
    Friend Shared Player As Player
    ''' <summary>
    ''' Every entity, numbered by its place here; the player's ped is 0.
    ''' </summary>
    Friend Shared ReadOnly Entities As New List(Of Entity)

    Friend Shared Sub Reset()
        Player = New Player()
        Entities.Clear()
        Entities.Add(Player.Character)
        Game.TimeScale = 1
        Game.HeldKeys.Clear()
    End Sub

    Friend Shared Function Add(kind As String, position As Vector3) As Entity
        Dim entity As Entity = If(kind = "ped", New Ped(), If(kind = "vehicle", CType(New Vehicle(), Entity), New [Object]()))
        entity.Name = kind & " " & Entities.Count
        entity.Position = position
        Entities.Add(entity)
        Return entity
    End Function

    Public Shared Function GetAllPeds() As Ped()
        Return Entities.OfType(Of Ped)().ToArray()
    End Function

    Public Shared Function GetAllVehicles() As Vehicle()
        Return Entities.OfType(Of Vehicle)().ToArray()
    End Function

    Public Shared Function GetAllObjects() As [Object]()
        Return Entities.OfType(Of [Object])().ToArray()
    End Function

    Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
        Return GetAllVehicles().Where(Function(v) v.Position.DistanceTo(position) <= radius).ToArray()
    End Function
End Class

Public Class Game
    Public Shared Property TimeScale As Single = 1
    Public Shared Property LastFrameTime As Single
    Friend Shared ReadOnly HeldKeys As New HashSet(Of Keys)

    Public Shared Function isKeyPressed(key As Keys) As Boolean
        Return HeldKeys.Contains(key)
    End Function

    Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
        Return isKeyPressed(CType(key, Keys))
    End Function
End Class

''' <summary>
''' Game controls, each standing for the key that works it.
''' </summary>
Public Enum GameKey
    Sprint = Keys.ShiftKey
    Jump = Keys.Space
    MoveForward = Keys.W
    MoveLeft = Keys.A
    MoveRight = Keys.D
End Enum

Public Enum Weapon
    Unarmed
    Melee_Knife
End Enum

Public Enum Bone
    SKEL_L_UpperArm
    SKEL_L_Hand
    SKEL_L_Finger00
    SKEL_L_Finger01
    SKEL_L_Finger02
    SKEL_L_Finger10
    SKEL_L_Finger11
    SKEL_R_UpperArm
    SKEL_R_Hand
    SKEL_R_Finger01
    SKEL_R_Finger10
    SKEL_R_Finger11
End Enum
