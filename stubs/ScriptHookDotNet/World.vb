' Stand-in for ScriptHookDotNet's GTA.World, GTA.Game, GTA.Player, GTA.Camera, GTA.Blip and GTA.Checkpoint
' (GTA IV cannot run here). The world is lists of what was put in it; the host moves it on with Advance.
Namespace GTA
    Public NotInheritable Class World
        Public Shared ReadOnly Peds As New List(Of Ped)
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Objects As New List(Of [Object])
        Public Shared ReadOnly Blips As New List(Of Blip)
        Public Shared ReadOnly Checkpoints As New List(Of Checkpoint)
        Public Shared ReadOnly Cameras As New List(Of Camera)
        Public Shared ReadOnly Explosions As New List(Of Explosion)
        ''' <summary>What the game shows as it happens: console output, messages, explosions.</summary>
        Public Shared ReadOnly Shown As New List(Of String)
        ''' <summary>The draw calls of the frame being made.</summary>
        Public Shared Frame As New List(Of String)
        Public Shared ReadOnly NativeLog As New List(Of String)
        ''' <summary>Game sounds and looped particle effects by id.</summary>
        Public Shared ReadOnly Sounds As New SortedDictionary(Of Integer, String)
        Public Shared ReadOnly Effects As New SortedDictionary(Of Integer, String)
        Public Shared ReadOnly GameCamera As New Camera(True)
        Public Shared ActiveCamera As Camera
        ''' <summary>The game camera's turn from the player's heading, and its pitch, as the mouse sets them.</summary>
        Public Shared CameraTurn As Single
        Public Shared CameraPitch As Single = -15
        Public Shared CameraSubMode As Integer
        Public Shared Cinematic As Boolean
        Friend Shared ReadOnly loadedAnims As New HashSet(Of String)
        Friend Shared lastId As Integer

        Public Shared Function GroundHeight(ByVal m As Model) As Single
            Return If(m.Name = "tank", 1.2F, 0.7F)
        End Function

        Private Shared Function Near(Of T As HandleObject)(ByVal l As List(Of T), ByVal pos As Vector3, ByVal radius As Single, ByVal m As Model) As T()
            Return l.Where(Function(e) e.Position.DistanceTo(pos) < radius AndAlso (m.Name Is Nothing OrElse e.Model.Hash = m.Hash)).ToArray()
        End Function

        Public Shared Function GetAllPeds(ByVal m As Model) As Ped()
            Return Near(Peds, Vector3.Zero, Single.MaxValue, m)
        End Function

        Public Shared Function GetAllVehicles(ByVal m As Model) As Vehicle()
            Return Near(Vehicles, Vector3.Zero, Single.MaxValue, m)
        End Function

        Public Shared Function GetAllObjects(ByVal m As Model) As [Object]()
            Return Near(Objects, Vector3.Zero, Single.MaxValue, m)
        End Function

        Public Shared Function GetPeds(ByVal pos As Vector3, ByVal radius As Single) As Ped()
            Return Near(Peds, pos, radius, Nothing)
        End Function

        Public Shared Function GetVehicles(ByVal pos As Vector3, ByVal radius As Single, Optional ByVal m As Model = Nothing) As Vehicle()
            Return Near(Vehicles, pos, radius, m)
        End Function

        Public Shared Function CreatePed(ByVal m As Model, ByVal pos As Vector3) As Ped
            Dim p As New Ped(m, pos)
            Peds.Add(p)
            Return p
        End Function

        Public Shared Function CreateVehicle(ByVal m As Model, ByVal pos As Vector3) As Vehicle
            Dim v As New Vehicle(m, pos)
            Vehicles.Add(v)
            Return v
        End Function

        Public Shared Function CreateObject(ByVal m As Model, ByVal pos As Vector3) As [Object]
            Dim o As New [Object](m, pos)
            Objects.Add(o)
            Return o
        End Function

        ''' <summary>Peds on foot within 5 m that are not proof to explosions die.</summary>
        Public Shared Sub AddExplosion(ByVal pos As Vector3, ByVal type As ExplosionType, Optional ByVal power As Single = 1, Optional ByVal playSound As Boolean = True, Optional ByVal noVisual As Boolean = False, Optional ByVal cameraShake As Single = 1)
            ' Only the position and power are kept; type, playSound, noVisual and cameraShake have
            ' no effect here, while the game uses all of them.
            Explosions.Add(New Explosion With {.Position = pos, .Power = power, .Time = Now})
            Shown.Add("explosion at " & pos.ToString() & " power " & power)
            For Each p As Ped In GetPeds(pos, 5)
                If p.vehicle Is Nothing AndAlso Not p.proofs.Contains("explosions") AndAlso p.Health > 0 Then p.Die()
            Next
        End Sub

        ''' <summary>
        ''' Keeps the same X and Y and only drops to height 0, rather than moving to the nearest
        ''' street point as the game does; the pavement and ground lookups below do the same.
        ''' </summary>
        Public Shared Function GetNextPositionOnStreet(ByVal pos As Vector3) As Vector3
            Return pos.ToGround()
        End Function

        Public Shared Function GetNextPositionOnPavement(ByVal pos As Vector3) As Vector3
            Return pos.ToGround()
        End Function

        Public Shared Function GetGroundPosition(ByVal pos As Vector3, ByVal type As GroundType) As Vector3
            Return pos.ToGround()
        End Function

        ''' <summary>
        ''' Lets time pass: vehicles move with their speed and, with peds on foot, stand on the ground; a
        ''' loose object moves with its velocity and, while recording collisions, stops where its path
        ''' comes within 2 m of a ped or vehicle or reaches the ground.
        ''' </summary>
        Public Shared Sub Advance(ByVal seconds As Single)
            For Each v As Vehicle In Vehicles
                v.forces.Clear()
                v.pos += v.velocity * seconds
                v.pos.Z = GroundHeight(v.Model)
            Next
            For Each p As Ped In Peds
                If p.vehicle Is Nothing Then p.pos.Z = 1
            Next
            For Each o As [Object] In Objects
                If o.attachedTo IsNot Nothing OrElse o.velocity = Vector3.Zero Then Continue For
                Dim a As Vector3 = o.pos, path As Vector3 = o.velocity * seconds
                o.pos = a + path
                If Not o.recordsCollisions OrElse o.collided Then Continue For
                Dim hit As Single = If(o.pos.Z <= 0, a.Z / (a.Z - o.pos.Z), 2)
                For Each e As HandleObject In Peds.Where(Function(p) p.vehicle Is Nothing).Cast(Of HandleObject)().Concat(Vehicles)
                    Dim t As Single = Math.Max(0, Math.Min(1, Vector3.Dot(e.Position - a, path) / Vector3.Dot(path, path)))
                    If t < hit AndAlso (a + path * t).DistanceTo(e.Position) < 2 Then hit = t
                Next
                If hit <= 1 Then
                    o.collided = True
                    o.pos = a + path * hit
                    o.velocity = Vector3.Zero
                End If
            Next
        End Sub
    End Class

    Public Class Explosion
        Public Position As Vector3
        Public Power As Single
        Public Time As Date
    End Class

    Public NotInheritable Class Game
        Private Shared ReadOnly player As New Player()
        Public Shared ReadOnly Console As New GameConsole()
        Public Shared ReadOnly Mouse As New Mouse()
        ''' <summary>
        ''' Fixed here; the game reports the size it actually renders at, so screen positions from
        ''' ToScreen assume 1280x720.
        ''' </summary>
        Public Shared ReadOnly Resolution As New Size(1280, 720)
        ''' <summary>What the person at the host holds down, and the pad.</summary>
        Public Shared ReadOnly KeysHeld As New HashSet(Of Keys)
        Public Shared ReadOnly GameKeysHeld As New HashSet(Of GameKey)
        Public Shared ReadOnly ButtonsHeld As New HashSet(Of Integer)
        Public Shared UsingController As Boolean
        Public Shared RightStick As Vector2

        Public Shared ReadOnly Property LocalPlayer As Player
            Get
                Return player
            End Get
        End Property

        ''' <summary>The active script camera, else the game camera.</summary>
        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(World.ActiveCamera, World.GameCamera)
            End Get
        End Property

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            Return GameKeysHeld.Contains(key)
        End Function

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return KeysHeld.Contains(key)
        End Function

        Public Shared Sub WaitInCurrentScript(ByVal ms As Integer)
            ' Like Script.Wait, this only sleeps the thread and lets no game time pass.
            Threading.Thread.Sleep(ms)
        End Sub
    End Class

    Public Class GameConsole
        Public Sub Print(ByVal text As String)
            World.Shown.Add("console: " & text)
        End Sub
    End Class

    Public Class Mouse
        ''' <summary>The movement since the last frame.</summary>
        Public Property MovementPixel As Vector2
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Public Property WantedLevel As Integer
        Public Property Arrested As Boolean
        Friend pendingWantedLevel As Integer

        Friend Sub New()
            Character = World.CreatePed("player", New Vector3(0, 0, 1))
        End Sub
    End Class

    Public Class Camera
        Public Property FOV As Single = 45
        Friend rot, fixedPos, attachOffset As Vector3
        Friend attachedTo As HandleObject
        Friend attachRelative As Boolean
        Private ReadOnly isGameCamera As Boolean

        Public Sub New()
            World.Cameras.Add(Me)
        End Sub

        Friend Sub New(ByVal game As Boolean)
            isGameCamera = game
        End Sub

        ''' <summary>The game camera is 6 m behind and 2 m above the player, looking along Rotation.</summary>
        Public Property Position As Vector3
            Get
                If isGameCamera Then Return Game.LocalPlayer.Character.Position - Direction * 6 + Vector3.WorldUp * 2
                If attachedTo Is Nothing Then Return fixedPos
                Return If(attachRelative, attachedTo.GetOffsetPosition(attachOffset), attachedTo.Position + attachOffset)
            End Get
            Set(ByVal value As Vector3)
                fixedPos = value
            End Set
        End Property

        ''' <summary>The game camera looks the player's way (his vehicle's when in one), turned by the mouse.</summary>
        Public Property Rotation As Vector3
            Get
                If Not isGameCamera Then Return rot
                Dim c As Ped = Game.LocalPlayer.Character
                Dim heading As Single = If(c.vehicle IsNot Nothing, c.vehicle.Heading, c.Heading) + World.CameraTurn
                Return New Vector3(World.CameraPitch, 0, ((heading Mod 360) + 360) Mod 360)
            End Get
            Set(ByVal value As Vector3)
                rot = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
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

    Public Class Blip
        Public Property Scale As Single = 1
        Public Property Name As String = ""
        Public Property Color As Integer
        Public Property Display As BlipDisplay = BlipDisplay.ArrowAndMap
        Friend entity As HandleObject
        Private ReadOnly pos As Vector3

        Friend Sub New(ByVal position As Vector3)
            pos = position
            World.Blips.Add(Me)
        End Sub

        Public Shared Function AddBlip(ByVal position As Vector3) As Blip
            Return New Blip(position)
        End Function

        Public ReadOnly Property Position As Vector3
            Get
                Return If(entity Is Nothing, pos, entity.Position)
            End Get
        End Property

        Public Sub Delete()
            World.Blips.Remove(Me)
        End Sub
    End Class

    Public Class Checkpoint
        Public ReadOnly Position As Vector3
        Public ReadOnly Color As Color
        Public ReadOnly Diameter As Single

        Public Sub New(ByVal position As Vector3, ByVal color As Color, ByVal diameter As Single)
            Me.Position = position
            Me.Color = color
            Me.Diameter = diameter
            World.Checkpoints.Add(Me)
        End Sub
    End Class
End Namespace
