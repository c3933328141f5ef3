' Stand-in for ScriptHookDotNet's peds, vehicles and objects of GTA IV (the game cannot run here). Each
' keeps the state it was given and answers from it; World.Advance moves them as time passes.
Namespace GTA
    Public MustInherit Class HandleObject
        Private Shared lastHandle As Integer
        Public ReadOnly Handle As Integer
        Public ReadOnly Model As Model
        Public Property Health As Integer
        Public Property Visible As Boolean = True
        Public Property isRequiredForMission As Boolean
        Friend removed, released As Boolean
        Friend pos, rot, velocity As Vector3
        Friend attachedTo As HandleObject
        Friend attachOffset, attachRotation As Vector3
        Friend proofs As String = ""

        Friend Sub New(ByVal m As Model, ByVal position As Vector3, ByVal health As Integer)
            lastHandle += 1
            Handle = lastHandle
            Model = m
            pos = position
            Me.Health = health
        End Sub

        Public Overridable Property Position As Vector3
            Get
                If attachedTo IsNot Nothing Then Return attachedTo.GetOffsetPosition(attachOffset)
                Return pos
            End Get
            Set(ByVal value As Vector3)
                pos = value
            End Set
        End Property

        ''' <summary>Attached, the parent's rotation plus the attachment's (given in radians).</summary>
        Public Property Rotation As Vector3
            Get
                If attachedTo IsNot Nothing Then Return attachedTo.Rotation + attachRotation * CSng(180 / Math.PI)
                Return rot
            End Get
            Set(ByVal value As Vector3)
                rot = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Dim h As Single = Rotation.Z Mod 360
                Return If(h < 0, h + 360, h)
            End Get
            Set(ByVal value As Single)
                rot.Z = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property

        ''' <summary>offset is right (X), front (Y) and up (Z) of the entity.</summary>
        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Dim h As Double = Helper.DegreeToRadian(Heading)
            Return Position + New Vector3(CSng(offset.X * Math.Cos(h) - offset.Y * Math.Sin(h)), CSng(offset.X * Math.Sin(h) + offset.Y * Math.Cos(h)), offset.Z)
        End Function

        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal collisions As Boolean, ByVal melee As Boolean)
            proofs = If(bullets, "bullets ", "") & If(fire, "fire ", "") & If(explosions, "explosions ", "") & If(collisions, "collisions ", "") & If(melee, "melee", "")
        End Sub

        Public Sub NoLongerNeeded()
            released = True
            isRequiredForMission = False
        End Sub

        ''' <summary>In front of the game camera and within 150 m of it.</summary>
        Public ReadOnly Property isOnScreen As Boolean
            Get
                Dim cam As Camera = World.GameCamera
                ' Only the camera's facing and the 150 m reach decide here, so something behind a
                ' wall or past the edge of the screen still counts. The game uses its own
                ' on-screen test for the entity.
                Return Vector3.Dot(Position - cam.Position, cam.Direction) > 0 AndAlso Position.DistanceTo(cam.Position) < 150
            End Get
        End Property

        Public Function isTouching(ByVal other As HandleObject) As Boolean
            ' Any two entities closer than 5 m count as touching here, whatever their size. The
            ' game tests for actual contact.
            Return Position.DistanceTo(other.Position) < 5
        End Function

        Public Shared Operator =(ByVal a As HandleObject, ByVal b As HandleObject) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As HandleObject, ByVal b As HandleObject) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Return "#" & Handle
        End Function
    End Class

    Public Class Vehicle
        Inherits HandleObject
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000
        Public Property CanBeVisiblyDamaged As Boolean = True
        Public Property CanTiresBurst As Boolean = True
        Friend wrecked As Boolean
        Friend ReadOnly extrasOn As New SortedSet(Of Integer)
        Friend ReadOnly brokenDoors As New SortedSet(Of Integer)
        Friend ReadOnly burstTyres As New SortedSet(Of Integer)
        ''' <summary>The forces applied since the world last moved on.</summary>
        Friend ReadOnly forces As New List(Of String)

        Friend Sub New(ByVal m As Model, ByVal position As Vector3)
            MyBase.New(m, position, 1000)
        End Sub

        ''' <summary>How fast it moves, forwards or backwards.</summary>
        Public Property Speed As Single
            Get
                Return velocity.Length()
            End Get
            Set(ByVal value As Single)
                velocity = Direction * value
            End Set
        End Property

        Public Function GetPedOnSeat(ByVal seat As VehicleSeat) As Ped
            Return World.Peds.Find(Function(p) p.vehicle Is Me AndAlso p.seat = seat)
        End Function

        Public Sub Repair()
            Health = 1000
            EngineHealth = 1000
            wrecked = False
        End Sub

        Public Sub Explode()
            ' Only the state changes here: nothing explodes and nothing nearby is hurt, whereas
            ' the game blows the vehicle up.
            wrecked = True
            Health = 0
            EngineHealth = -1
        End Sub

        Public Sub PlaceOnGroundProperly()
            pos.Z = World.GroundHeight(Model)
        End Sub

        Public Sub ApplyForce(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            ' The force is only written down for Show, and the vehicle's velocity and position
            ' stay as they are. In the game the force moves the vehicle.
            forces.Add("force " & direction.ToString("0.0##"))
        End Sub

        Public Sub ApplyForceRelative(ByVal direction As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            forces.Add("relative force " & direction.ToString("0.0##") & " turning " & rotation.ToString("0.0##"))
        End Sub
    End Class

    Public Class Ped
        Inherits HandleObject
        Public Property WillFlyThroughWindscreen As Boolean = True
        Public Property CanBeDraggedOutOfVehicle As Boolean = True
        Public Property WillUseCarsInCombat As Boolean
        Public ReadOnly Task As PedTasks
        Public ReadOnly Weapons As WeaponCollection
        Public ReadOnly Animation As PedAnimation
        Friend vehicle As Vehicle
        Friend seat As VehicleSeat
        Friend currentTask As String = ""
        Friend weapon As String = ""
        Friend ReadOnly ammo As New SortedDictionary(Of String, Integer)

        Friend Sub New(ByVal m As Model, ByVal position As Vector3)
            MyBase.New(m, position, 100)
            Task = New PedTasks(Me, Nothing)
            Weapons = New WeaponCollection(Me)
            Animation = New PedAnimation()
        End Sub

        Public Overrides Property Position As Vector3
            Get
                If vehicle IsNot Nothing Then Return vehicle.Position
                Return pos
            End Get
            Set(ByVal value As Vector3)
                vehicle = Nothing
                pos = value
            End Set
        End Property

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return vehicle
            End Get
        End Property

        Public Function isSittingInVehicle() As Boolean
            Return vehicle IsNot Nothing
        End Function

        ''' <summary>Cops from a short list of the game's police models.</summary>
        Public ReadOnly Property PedType As PedType
            Get
                ' Any model not in this list is a male civilian here, while the game gives each
                ' ped its own type, female ones included.
                If Array.IndexOf({"m_y_cop", "m_m_fatcop_01", "m_y_strafficcop", "m_y_swat", "m_m_fbi", "m_y_nhelipilot"}, Model.Name) >= 0 Then Return PedType.Cop
                Return PedType.CivMale
            End Get
        End Property

        Public Sub Die()
            ' Only the health changes here, whereas the game also makes the ped die.
            Health = -100
        End Sub

        Public Function GetControllingPlayer() As Player
            If Me Is Game.LocalPlayer.Character Then Return Game.LocalPlayer
            Return Nothing
        End Function

        Public Function AttachBlip() As Blip
            Dim b As New Blip(Vector3.Zero)
            b.entity = Me
            Return b
        End Function

        Friend Sub SitIn(ByVal v As Vehicle, ByVal s As VehicleSeat)
            Dim other As Ped = v.GetPedOnSeat(s)
            If other IsNot Nothing AndAlso other IsNot Me Then other.LeaveVehicle()
            vehicle = v
            seat = s
        End Sub

        Friend Sub LeaveVehicle()
            If vehicle Is Nothing Then Exit Sub
            pos = vehicle.GetOffsetPosition(Vector3.RelativeLeft * 3)
            pos.Z = World.GroundHeight(Model)
            vehicle = Nothing
        End Sub
    End Class

    Public Class [Object]
        Inherits HandleObject
        Public Property Collision As Boolean = True
        Friend recordsCollisions, collided As Boolean

        Friend Sub New(ByVal m As Model, ByVal position As Vector3)
            MyBase.New(m, position, 1000)
        End Sub

        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return attachedTo IsNot Nothing
            End Get
        End Property

        ''' <summary>rotation is in radians, added to the vehicle's.</summary>
        Public Sub AttachToVehicle(ByVal veh As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            AttachTo(veh, offset, rotation)
        End Sub

        Friend Sub AttachTo(ByVal parent As HandleObject, ByVal offset As Vector3, ByVal rotation As Vector3)
            attachedTo = parent
            attachOffset = offset
            attachRotation = rotation
            velocity = Vector3.Zero
        End Sub

        ''' <summary>Leaves the object where it is, loose.</summary>
        Public Sub Detach()
            pos = Position
            rot = Rotation
            attachedTo = Nothing
        End Sub
    End Class

    ''' <summary>A ped's tasks; inside a TaskSequence, they are kept for PerformSequence.</summary>
    Public Class PedTasks
        Private ReadOnly ped As Ped
        Private ReadOnly sequence As TaskSequence

        Friend Sub New(ByVal p As Ped, ByVal s As TaskSequence)
            ped = p
            sequence = s
        End Sub

        Private Sub Run(ByVal task As Action(Of Ped))
            If sequence IsNot Nothing Then sequence.tasks.Add(task) Else task(ped)
        End Sub

        Public Sub WarpIntoVehicle(ByVal v As Vehicle, ByVal seat As VehicleSeat)
            Run(Sub(p) p.SitIn(v, seat))
        End Sub

        Public Sub LeaveVehicleImmediately(ByVal v As Vehicle)
            Run(Sub(p) p.LeaveVehicle())
        End Sub

        Public Sub FleeFromChar(ByVal other As Ped)
            ' Fleeing, like cruising and waiting below, only records a text for Show. The ped does
            ' not move, whereas in the game it carries the task out.
            Run(Sub(p) p.currentTask = "flee from " & other.ToString())
        End Sub

        Public Sub CruiseWithVehicle(ByVal v As Vehicle, ByVal speed As Single, ByVal obeyTrafficLaws As Boolean)
            Run(Sub(p) p.currentTask = "cruise at " & speed & " in " & v.ToString())
        End Sub

        Public Sub Wait(ByVal ms As Integer)
            Run(Sub(p) p.currentTask = "wait " & ms & " ms")
        End Sub

        Public Sub ClearAll()
            Run(Sub(p) p.currentTask = "")
        End Sub

        Public Sub ClearAllImmediately()
            Run(Sub(p) p.currentTask = "")
        End Sub

        Public Sub PerformSequence(ByVal seq As TaskSequence)
            Run(Sub(p) seq.tasks.ForEach(Sub(t) t(p)))
        End Sub
    End Class

    Public Class TaskSequence
        Friend ReadOnly tasks As New List(Of Action(Of Ped))
        Public ReadOnly AddTask As PedTasks

        Public Sub New()
            AddTask = New PedTasks(Nothing, Me)
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly ped As Ped

        Friend Sub New(ByVal p As Ped)
            ped = p
        End Sub

        Public Sub RemoveAll()
            ped.ammo.Clear()
            ped.weapon = ""
        End Sub

        Public ReadOnly Property RocketLauncher As Weapon
            Get
                Return New Weapon(ped, "RocketLauncher")
            End Get
        End Property

        Public ReadOnly Property AssaultRifle_M4 As Weapon
            Get
                Return New Weapon(ped, "AssaultRifle_M4")
            End Get
        End Property
    End Class

    Public Class Weapon
        Private ReadOnly ped As Ped
        Private ReadOnly name As String

        Friend Sub New(ByVal p As Ped, ByVal n As String)
            ped = p
            name = n
        End Sub

        Public Property Ammo As Integer
            Get
                Return If(ped.ammo.ContainsKey(name), ped.ammo(name), 0)
            End Get
            Set(ByVal value As Integer)
                ped.ammo(name) = value
            End Set
        End Property

        Public Sub [Select]()
            ped.weapon = name
        End Sub
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class PedAnimation
        Friend setName, name As String
        Friend time As Single

        Public Function isPlaying(ByVal animSet As AnimationSet, ByVal animName As String) As Boolean
            Return setName = animSet.Name AndAlso name = animName
        End Function

        ''' <summary>Plays only an animation whose set is loaded (REQUEST_ANIMS).</summary>
        Public Sub Play(ByVal animSet As AnimationSet, ByVal animName As String, ByVal speed As Single, ByVal flags As AnimationFlags)
            If Not World.loadedAnims.Contains(animSet.Name) Then Exit Sub
            ' speed and flags are ignored here, while the game uses them for the rate of play and
            ' for behaviour such as looping.
            setName = animSet.Name
            name = animName
            time = 0
        End Sub
    End Class
End Namespace
