' Stand-in of the game's script host API: the world and what lives in it. Nothing is simulated:
' the player stands at the origin facing +Y, the game camera looks from there along +Y, a push
' moves what it pushes by the force, and every animation plays for AnimationLength ms of game time.
' The host program in stubs/Host fills the world through the Public Shared fields of World.
Namespace GTA

    Public NotInheritable Class World
        Public Const AnimationLength As Integer = 1000
        Public Shared Time As Integer
        Public Shared Player As Player
        Public Shared Peds As List(Of Ped)
        Public Shared Vehicles As List(Of Vehicle)
        Public Shared Objects As List(Of [Object])
        Public Shared Lights As List(Of Light)
        Public Shared HeldKeys As HashSet(Of GameKey)
        Public Shared Natives As Dictionary(Of String, Integer)
        Public Shared Collide As Boolean
        Public Shared DefaultCamera As Camera
        Public Shared ActiveCamera As Camera
        Public Shared Resolution As New Size(1920, 1080)

        Public Shared Sub Reset()
            Time = 0
            Player = New Player
            Peds = New List(Of Ped)
            Vehicles = New List(Of Vehicle)
            Objects = New List(Of [Object])
            Lights = New List(Of Light)
            HeldKeys = New HashSet(Of GameKey)
            Natives = New Dictionary(Of String, Integer)
            Collide = False
            DefaultCamera = New Camera With {.Direction = New Vector3(0, 1, 0)}
            ActiveCamera = Nothing
        End Sub

        Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
            Dim all As New List(Of Ped)(Peds)
            all.Insert(0, Player.Character)
            Return all.FindAll(Function(p) p.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Vehicles.FindAll(Function(v) v.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function CreateObject(model As Model, position As Vector3) As [Object]
            Dim obj As New [Object](model) With {.Position = position}
            Objects.Add(obj)
            Return obj
        End Function
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Return World.DefaultCamera
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(World.ActiveCamera, World.DefaultCamera)
            End Get
        End Property

        Public Shared ReadOnly Property Resolution As Size
            Get
                Return World.Resolution
            End Get
        End Property

        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return World.HeldKeys.Contains(key)
        End Function
    End Class

    Public Class Player
        Public ReadOnly Property Character As New Ped
    End Class

    Public Class Model
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Property Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Ped
        Public Property Position As Vector3
        Public Property Heading As Single
        Public Property Health As Integer = 100
        Public Property Velocity As Vector3
        Public Property BlockPermanentEvents As Boolean
        ''' <summary>
        ''' Fixed here: isRagdoll is always False and isOnScreen always True, whereas the game
        ''' reports the ped's real state.
        ''' </summary>
        Public ReadOnly Property isRagdoll As Boolean = False
        Public ReadOnly Property isOnScreen As Boolean = True
        ''' <summary>
        ''' Always Nothing in this stub, even for a ped that the game would have seated in a
        ''' vehicle.
        ''' </summary>
        Public ReadOnly Property CurrentVehicle As Vehicle = Nothing
        Public ReadOnly Property Animation As New PedAnimation
        Public ReadOnly Property Task As New PedTasks(Me)
        Public ReadOnly Property Euphoria As New Euphoria
        Public ReadOnly Property Weapons As New PedWeapons
        Public AnimSpeed As Single = 1
        Public Pushes As Integer

        Public ReadOnly Property isInjured As Boolean
            Get
                Return Health <= 0
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.HeadingToDirection(Heading)
            End Get
        End Property

        Public Sub ApplyForce(force As Vector3)
            Position += force
            Pushes += 1
        End Sub

        Public Function GetBonePosition(bone As Bone) As Vector3
            If bone = Bone.Head Then Return Position + Vector3.WorldUp * 0.6F
            Return Position
        End Function

        ''' <summary>An offset in the ped's own frame (X right, Y front) turned into a world place.</summary>
        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Return Position + Helper.HeadingToDirection(Heading - 90) * offset.X + Direction * offset.Y + Vector3.WorldUp * offset.Z
        End Function

        Public Shared Operator =(a As Ped, b As Ped) As Boolean
            Return ReferenceEquals(a, b)
        End Operator

        Public Shared Operator <>(a As Ped, b As Ped) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
    End Class

    Public Class PedAnimation
        Public SetName As String = ""
        Public Name As String = ""
        Private started As Integer

        ''' <summary>
        ''' Speed and flags are ignored, and every clip lasts World.AnimationLength, whereas the
        ''' game plays the clip at the given speed with those flags.
        ''' </summary>
        Public Sub Play(animSet As AnimationSet, name As String, speed As Single, Optional flags As AnimationFlags = 0)
            SetName = animSet.Name
            Me.Name = name
            started = World.Time
        End Sub

        Public Function isPlaying(animSet As AnimationSet, name As String) As Boolean
            Return Me.Name <> "" AndAlso Me.Name = name AndAlso SetName = animSet.Name AndAlso World.Time - started < World.AnimationLength
        End Function

        Public Function GetCurrentAnimationTime(animSet As AnimationSet, name As String) As Single
            If Not isPlaying(animSet, name) Then Return 0
            Return CSng((World.Time - started) / World.AnimationLength)
        End Function

        Public Sub [Stop]()
            Name = ""
        End Sub
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped

        Public Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub ClearAll()
            ped.Animation.Stop()
        End Sub

        ''' <summary>
        ''' The same as ClearAll here, whereas in the game this clear stops the ped at once instead
        ''' of letting it finish.
        ''' </summary>
        Public Sub ClearAllImmediately()
            ped.Animation.Stop()
        End Sub
    End Class

    Public Class Euphoria
        Public ReadOnly Property BodyBalance As New EuphoriaBehaviour
    End Class

    ''' <summary>Ragdoll behaviour: the stand-in has no physics, so starting it changes nothing.</summary>
    Public Class EuphoriaBehaviour
        Public Sub Start(duration As Integer)
        End Sub
    End Class

    Public Class PedWeapons
        Public Property Current As Weapon = Weapon.Unarmed

        Public ReadOnly Property Unarmed As PedWeapon
            Get
                Return New PedWeapon(Me, Weapon.Unarmed)
            End Get
        End Property
    End Class

    Public Class PedWeapon
        Private ReadOnly owner As PedWeapons
        Private ReadOnly kind As Weapon

        Public Sub New(owner As PedWeapons, kind As Weapon)
            Me.owner = owner
            Me.kind = kind
        End Sub

        Public Sub [Select]()
            owner.Current = kind
        End Sub
    End Class

    Public Class Vehicle
        Public Property Position As Vector3
        ''' <summary>
        ''' All four vehicle states are fixed here, whereas the game reports the vehicle's real
        ''' wheels, speed and tank.
        ''' </summary>
        Public ReadOnly Property isOnScreen As Boolean = True
        Public ReadOnly Property isOnAllWheels As Boolean = True
        Public ReadOnly Property Speed As Single = 0
        Public ReadOnly Property PetrolTankHealth As Single = 1000
        Public Pushes As Integer

        ''' <summary>The stand-in moves the vehicle by the force; the turn is not simulated.</summary>
        Public Sub ApplyForce(force As Vector3, Optional rotation As Vector3 = Nothing)
            Position += force
            Pushes += 1
        End Sub

        Public Shared Operator =(a As Vehicle, b As Vehicle) As Boolean
            Return ReferenceEquals(a, b)
        End Operator

        Public Shared Operator <>(a As Vehicle, b As Vehicle) As Boolean
            Return Not ReferenceEquals(a, b)
        End Operator
    End Class

    Public Class [Object]
        Public ReadOnly Property Model As Model
        Public Property Visible As Boolean = True
        Public Property Collision As Boolean = True
        ''' <summary>
        ''' Always +Y, whatever the object is attached to, whereas the game reports the object's
        ''' real facing.
        ''' </summary>
        Public ReadOnly Property Direction As New Vector3(0, 1, 0)
        Public AttachedPed As Ped
        Public AttachedBone As Bone
        Public AttachedObject As [Object]
        Private offset As Vector3
        Private place As Vector3

        Public Sub New(model As Model)
            Me.Model = model
        End Sub

        ''' <summary>An attached object follows what it is attached to.</summary>
        Public Property Position As Vector3
            Get
                If AttachedPed IsNot Nothing Then Return AttachedPed.GetOffsetPosition(offset)
                If AttachedObject IsNot Nothing Then Return AttachedObject.Position + offset
                Return place
            End Get
            Set(value As Vector3)
                place = value
            End Set
        End Property

        ''' <summary>
        ''' The bone and rotation are kept or ignored, and the place is offset from the ped's
        ''' position, whereas the game places and turns the object relative to the bone.
        ''' </summary>
        Public Sub AttachToPed(ped As Ped, bone As Bone, offset As Vector3, rotation As Vector3)
            Detach()
            AttachedPed = ped
            AttachedBone = bone
            Me.offset = offset
        End Sub

        Public Sub AttachTo(obj As [Object], offset As Vector3)
            Detach()
            AttachedObject = obj
            Me.offset = offset
        End Sub

        Public Sub Detach()
            place = Position
            AttachedPed = Nothing
            AttachedObject = Nothing
        End Sub

        Public Sub ApplyForce(force As Vector3)
            If AttachedPed Is Nothing AndAlso AttachedObject Is Nothing Then place += force
        End Sub
    End Class

    Public Class Light
        Public Property Color As Color
        Public Property Range As Single
        Public Property Intensity As Single
        Public Property Position As Vector3
        Public Property Enabled As Boolean

        Public Sub New()
            World.Lights.Add(Me)
        End Sub

        Public Sub New(color As Color, range As Single, intensity As Single)
            Me.New()
            Me.Color = color
            Me.Range = range
            Me.Intensity = intensity
        End Sub
    End Class

    ''' <summary>A script camera; the one activated last is the game's current camera.</summary>
    Public Class Camera
        Public Property Position As Vector3
        Public Property Direction As Vector3

        Public ReadOnly Property Heading As Single
            Get
                Return Helper.DirectionToHeading(Direction)
            End Get
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                Return World.ActiveCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            World.ActiveCamera = Me
        End Sub

        Public Sub Deactivate()
            If isActive Then World.ActiveCamera = Nothing
        End Sub
    End Class

End Namespace
