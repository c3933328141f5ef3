' Stand-in for ScriptHookDotNet's GTA.Native: the game's native calls, by name and case-insensitive (GTA IV
' cannot run here). Each call is logged in World.NativeLog; those that a job's result rests on answer
' from the world's state, the rest only log.
Namespace GTA.Native
    Public Class Pointer
        Public ReadOnly Type As Type
        Private valueSet As Object

        Public Sub New(ByVal type As Type)
            Me.Type = type
            If type.IsValueType Then valueSet = Activator.CreateInstance(type)
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return valueSet
            End Get
        End Property

        Public Sub SetValue(ByVal value As Object)
            valueSet = If(value Is Nothing OrElse Not Type.IsValueType, value, Convert.ChangeType(value, Type))
        End Sub
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args As Object())
            Natives.Call(name, args)
        End Sub

        Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args As Object()) As T
            Dim result As Object = Natives.Call(name, args)
            If result Is Nothing Then Return Nothing
            Return CType(result, T)
        End Function
    End Class

    Friend Module Natives
        Private Function V(ByVal args As Object(), ByVal i As Integer) As Vector3
            Return New Vector3(CSng(args(i)), CSng(args(i + 1)), CSng(args(i + 2)))
        End Function

        ''' <summary>Explosions added in about the last second.</summary>
        Private Function RecentExplosions() As IEnumerable(Of Explosion)
            Return World.Explosions.Where(Function(e) Now.Subtract(e.Time).TotalMilliseconds < 1000)
        End Function

        Public Function [Call](ByVal name As String, ByVal args As Object()) As Object
            World.NativeLog.Add(name.ToUpperInvariant() & "(" & String.Join(", ", args.Select(Function(a) If(TypeOf a Is Single OrElse TypeOf a Is Double, CSng(a).ToString("0.###", Globalization.CultureInfo.InvariantCulture), If(a, "Nothing").ToString()))) & ")")
            Select Case name.ToUpperInvariant()
                Case "IS_VEH_DRIVEABLE"
                    Return Script.Exists(args(0)) AndAlso Not DirectCast(args(0), Vehicle).wrecked
                Case "IS_EXPLOSION_IN_SPHERE"
                    Return RecentExplosions().Any(Function(e) e.Position.DistanceTo(V(args, 1)) < CSng(args(4)))
                Case "IS_EXPLOSION_IN_AREA"
                    Dim a As Vector3 = V(args, 1), b As Vector3 = V(args, 4)
                    Return RecentExplosions().Any(Function(e) e.Position.X >= Math.Min(a.X, b.X) AndAlso e.Position.X <= Math.Max(a.X, b.X) AndAlso e.Position.Y >= Math.Min(a.Y, b.Y) AndAlso e.Position.Y <= Math.Max(a.Y, b.Y) AndAlso e.Position.Z >= Math.Min(a.Z, b.Z) AndAlso e.Position.Z <= Math.Max(a.Z, b.Z))
                Case "HAS_CHAR_SPOTTED_CHAR"
                    ' Distance alone decides here, under 150 m apart; the game's check also
                    ' depends on whether one ped can actually see the other.
                    Return DirectCast(args(0), Ped).Position.DistanceTo(DirectCast(args(1), Ped).Position) < 150
                Case "HAS_CHAR_BEEN_ARRESTED"
                    Return args(0) Is Game.LocalPlayer.Character AndAlso Game.LocalPlayer.Arrested
                Case "ATTACH_OBJECT_TO_OBJECT"
                    DirectCast(args(0), [Object]).AttachTo(DirectCast(args(1), HandleObject), V(args, 3), V(args, 6))
                Case "GET_CAR_OBJECT_IS_ATTACHED_TO"
                    Return TryCast(DirectCast(args(0), [Object]).attachedTo, Vehicle)
                Case "SET_OBJECT_INITIAL_VELOCITY"
                    DirectCast(args(0), [Object]).velocity = V(args, 1)
                Case "SET_OBJECT_RECORDS_COLLISIONS"
                    DirectCast(args(0), [Object]).recordsCollisions = CBool(args(1))
                    DirectCast(args(0), [Object]).collided = False
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Return DirectCast(args(0), [Object]).collided
                Case "GET_FOLLOW_VEHICLE_CAM_SUBMODE"
                    DirectCast(args(0), Pointer).SetValue(World.CameraSubMode)
                Case "GET_CINEMATIC_CAM"
                    DirectCast(args(0), Pointer).SetValue(If(World.Cinematic, World.GameCamera, Nothing))
                Case "GET_GAME_CAM"
                    DirectCast(args(0), Pointer).SetValue(World.GameCamera)
                Case "ATTACH_CAM_TO_OBJECT"
                    DirectCast(args(0), Camera).attachedTo = DirectCast(args(1), HandleObject)
                Case "SET_CAM_ATTACH_OFFSET"
                    DirectCast(args(0), Camera).attachOffset = V(args, 1)
                Case "SET_CAM_ATTACH_OFFSET_IS_RELATIVE"
                    DirectCast(args(0), Camera).attachRelative = CBool(args(1))
                Case "TURN_OFF_VEHICLE_EXTRA"
                    Dim veh As Vehicle = DirectCast(args(0), Vehicle)
                    If CBool(args(2)) Then veh.extrasOn.Remove(CInt(args(1))) Else veh.extrasOn.Add(CInt(args(1)))
                Case "BREAK_CAR_DOOR"
                    DirectCast(args(0), Vehicle).brokenDoors.Add(CInt(args(1)))
                Case "BURST_CAR_TYRE"
                    DirectCast(args(0), Vehicle).burstTyres.Add(CInt(args(1)))
                Case "IS_USING_CONTROLLER"
                    Return Game.UsingController
                Case "GET_POSITION_OF_ANALOGUE_STICKS"
                    ' Only the right stick is written; the left stick's pointers in args(1) and
                    ' args(2) keep the 0 set when they were made, while the game fills all four.
                    DirectCast(args(3), Pointer).SetValue(CInt(Game.RightStick.X))
                    DirectCast(args(4), Pointer).SetValue(CInt(Game.RightStick.Y))
                Case "IS_BUTTON_PRESSED"
                    ' The pad number in args(0) is ignored, so a held button counts for every pad.
                    Return Game.ButtonsHeld.Contains(CInt(args(1)))
                Case "ALTER_WANTED_LEVEL"
                    Game.LocalPlayer.pendingWantedLevel = CInt(args(1))
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW"
                    Game.LocalPlayer.WantedLevel = Game.LocalPlayer.pendingWantedLevel
                Case "GET_SOUND_ID"
                    World.lastId += 1
                    Return World.lastId
                Case "PLAY_SOUND_FROM_POSITION"
                    If CInt(args(0)) = -1 Then World.Shown.Add("sound " & CStr(args(1)) & " at " & V(args, 2).ToString()) Else World.Sounds(CInt(args(0))) = CStr(args(1)) & " at " & V(args, 2).ToString()
                Case "PLAY_SOUND_FROM_VEHICLE"
                    World.Sounds(CInt(args(0))) = CStr(args(1)) & " from " & args(2).ToString()
                Case "STOP_SOUND"
                    World.Sounds.Remove(CInt(args(0)))
                Case "START_PTFX_ON_OBJ"
                    World.lastId += 1
                    World.Effects(World.lastId) = CStr(args(0)) & " on " & args(1).ToString()
                    Return World.lastId
                Case "STOP_PTFX"
                    World.Effects.Remove(CInt(args(0)))
                Case "GET_VIEWPORT_POSITION_OF_COORD"
                    Dim screen As Vector2 = ToScreen(V(args, 0))
                    DirectCast(args(4), Pointer).SetValue(screen.X)
                    DirectCast(args(5), Pointer).SetValue(screen.Y)
                Case "TASK_SMART_FLEE_POINT"
                    DirectCast(args(0), Ped).currentTask = "flee from " & V(args, 1).ToString()
                Case "TASK_CAR_MISSION_PED_TARGET"
                    DirectCast(args(0), Ped).currentTask = "chase " & args(2).ToString() & " in " & args(1).ToString()
                Case "REQUEST_ANIMS"
                    World.loadedAnims.Add(CStr(args(0)))
                Case "HAVE_ANIMS_LOADED"
                    Return World.loadedAnims.Contains(CStr(args(0)))
                Case "SET_CHAR_ANIM_CURRENT_TIME"
                    DirectCast(args(0), Ped).Animation.time = CSng(args(3))
                Case "DRAW_RECT"
                    World.Frame.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "screen rectangle {2}x{3} centred at {0},{1} colour {4},{5},{6} alpha {7}", args))
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    World.Shown.Add("message: " & CStr(args(1)))
            End Select
            Return Nothing
        End Function

        ''' <summary>A plain perspective projection through the camera that renders, in pixels.</summary>
        Private Function ToScreen(ByVal pos As Vector3) As Vector2
            Dim cam As Camera = Game.CurrentCamera, front As Vector3 = cam.Direction
            Dim h As Double = Helper.DegreeToRadian(cam.Rotation.Z)
            Dim right As New Vector3(CSng(Math.Cos(h)), CSng(Math.Sin(h)), 0)
            Dim up As New Vector3(right.Y * front.Z - right.Z * front.Y, right.Z * front.X - right.X * front.Z, right.X * front.Y - right.Y * front.X)
            Dim d As Vector3 = pos - cam.Position
            Dim focal As Double = Game.Resolution.Height / 2 / Math.Tan(Helper.DegreeToRadian(cam.FOV) / 2)
            Dim z As Single = Math.Max(0.01F, Vector3.Dot(d, front))
            Return New Vector2(CSng(Game.Resolution.Width / 2 + Vector3.Dot(d, right) / z * focal), CSng(Game.Resolution.Height / 2 - Vector3.Dot(d, up) / z * focal))
        End Function
    End Module
End Namespace
