' The host: stands in for ScriptHookDotNet's loader, which makes each GTA.Script class of a script assembly
' and raises its events, and for the game at the keyboard, in text (GTA IV cannot run here). Each line
' read is a command of the game (see Help) or, as in the game's console, a console command for the scripts.
Public Class Host
    Inherits MarshalByRefObject

    Private Const Help As String = "player X Y [HEADING] | vehicle MODEL [X Y [HEADING]] | ped MODEL [X Y | in VEHICLE [SEAT]] | enter [VEHICLE] | leave" & vbLf &
        "key KEY down|up | gamekey MoveForward|MoveBackward|Attack|Aim down|up | mouse DX DY | pad on|off | stick X Y | button N down|up" & vbLf &
        "wanted N | submode N | cinematic on|off | speed S | arrest | kill | respawn | explode X Y | wait MS | show | natives [NAME]: calls since the last natives" & vbLf &
        "any other line is a console command for the scripts"
    Private ReadOnly scripts As New List(Of Script)
    Private ReadOnly lastTicks As New Dictionary(Of Script, Date)
    Private ReadOnly out As New IO.StringWriter()
    Private lastFrame As New List(Of String)
    Private nativesShown As Integer

    ''' <summary>Loads each assembly and makes each GTA.Script class in it.</summary>
    Public Sub Start(ByVal ParamArray assemblies As String())
        For Each path As String In assemblies
            Dim types As Type() = {}
            Try
                types = Reflection.Assembly.LoadFrom(path).GetTypes()
            Catch ex As Exception
                out.WriteLine("can't load " & path & ": " & ex.Message)
            End Try
            For Each t As Type In types.Where(Function(c) c.IsSubclassOf(GetType(Script)) AndAlso Not c.IsAbstract)
                Guard(Sub() scripts.Add(CType(Activator.CreateInstance(t), Script)))
                out.WriteLine("loaded script " & t.Name)
            Next
        Next
        out.WriteLine("type help for the commands")
    End Sub

    ''' <summary>Runs each line and returns what the game showed.</summary>
    Public Function Run(ByVal lines As String) As String
        For Each line As String In lines.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
            Try
                Execute(line.Trim(), line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries))
            Catch ex As Exception
                out.WriteLine("can't do """ & line.Trim() & """: " & ex.Message)
            End Try
            ShowEvents()
        Next
        Dim text As String = out.ToString()
        out.GetStringBuilder().Clear()
        Return text
    End Function

    Private Sub Guard(ByVal action As Action)
        Try
            action()
        Catch ex As Exception
            out.WriteLine("script error: " & ex.ToString().Split({vbLf}, StringSplitOptions.None)(0))
        End Try
    End Sub

    Private Shared Function F(ByVal w As String()) As Single()
        Return w.Skip(1).Select(Function(s)
                                    Dim value As Single
                                    Single.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value)
                                    Return value
                                End Function).ToArray()
    End Function

    Private Shared Function FindVehicle(ByVal id As String) As Vehicle
        Return World.Vehicles.First(Function(v) v.ToString() = "#" & id.TrimStart("#"c))
    End Function

    Private Sub Execute(ByVal line As String, ByVal w As String())
        If w.Length = 0 Then Exit Sub
        Dim n As Single() = F(w)
        Dim player As Ped = Game.LocalPlayer.Character
        Select Case w(0).ToLowerInvariant()
            Case "help"
                out.WriteLine(Help)
            Case "player"
                player.Position = New Vector3(n(0), n(1), 1)
                If n.Length > 2 Then player.Heading = n(2)
            Case "vehicle"
                Dim v As Vehicle = World.CreateVehicle(w(1), If(w.Length > 3, New Vector3(n(1), n(2), 0), player.GetOffsetPosition(Vector3.RelativeRight * 5)))
                v.Heading = If(w.Length > 4, n(3), player.Heading)
                v.PlaceOnGroundProperly()
                out.WriteLine("vehicle " & v.ToString() & " " & w(1) & " at " & v.Position.ToString())
            Case "ped"
                Dim inside As Boolean = w.Length > 3 AndAlso w(2) = "in"
                Dim p As Ped = World.CreatePed(w(1), If(w.Length > 3 AndAlso Not inside, New Vector3(n(1), n(2), 1), player.GetOffsetPosition(Vector3.RelativeFront * 3)))
                If inside Then p.Task.WarpIntoVehicle(FindVehicle(w(3)), If(w.Length > 4, [Enum].Parse(GetType(VehicleSeat), w(4), True), VehicleSeat.Driver))
                out.WriteLine("ped " & p.ToString() & " " & w(1) & " at " & p.Position.ToString())
            Case "enter"
                Dim v As Vehicle = If(w.Length > 1, FindVehicle(w(1)), World.GetVehicles(player.Position, 10).OrderBy(Function(c) c.Position.DistanceTo(player.Position)).First())
                Dim seat As VehicleSeat = {VehicleSeat.Driver, VehicleSeat.RightFront, VehicleSeat.LeftRear, VehicleSeat.RightRear}.First(Function(s) v.GetPedOnSeat(s) Is Nothing)
                player.Task.WarpIntoVehicle(v, seat)
                out.WriteLine("in " & v.ToString() & " as " & seat.ToString())
            Case "leave"
                player.Task.LeaveVehicleImmediately(player.CurrentVehicle)
            Case "key", "gamekey"
                Dim down As Boolean = w(2) = "down"
                If w(0) = "gamekey" Then
                    Dim k As GameKey = [Enum].Parse(GetType(GameKey), w(1), True)
                    If down Then Game.GameKeysHeld.Add(k) Else Game.GameKeysHeld.Remove(k)
                Else
                    Dim k As Keys = [Enum].Parse(GetType(Keys), w(1), True)
                    If down Then Game.KeysHeld.Add(k) Else Game.KeysHeld.Remove(k)
                    scripts.ForEach(Sub(s) Guard(Sub() s.RaiseKey(k, down)))
                End If
            Case "mouse"
                Game.Mouse.MovementPixel = New Vector2(n(0), n(1))
                World.CameraTurn -= n(0) * 0.1F
                World.CameraPitch -= n(1) * 0.08F
            Case "pad"
                Game.UsingController = w(1) = "on"
            Case "stick"
                Game.RightStick = New Vector2(n(0), n(1))
            Case "button"
                If w(2) = "down" Then Game.ButtonsHeld.Add(CInt(n(0))) Else Game.ButtonsHeld.Remove(CInt(n(0)))
            Case "wanted"
                Game.LocalPlayer.WantedLevel = CInt(n(0))
            Case "submode"
                World.CameraSubMode = CInt(n(0))
            Case "cinematic"
                World.Cinematic = w(1) = "on"
            Case "speed"
                player.CurrentVehicle.Speed = n(0)
            Case "arrest"
                Game.LocalPlayer.Arrested = True
            Case "kill"
                player.Die()
            Case "respawn"
                player.Task.LeaveVehicleImmediately(player.CurrentVehicle)
                player.Health = 100
                Game.LocalPlayer.Arrested = False
            Case "explode"
                World.AddExplosion(New Vector3(n(0), n(1), 1), ExplosionType.Rocket)
            Case "wait"
                Dim clock As Stopwatch = Stopwatch.StartNew()
                Dim last As Double = 0
                Do
                    Threading.Thread.Sleep(20)
                    Dim time As Double = clock.Elapsed.TotalMilliseconds
                    Frame(CSng((time - last) / 1000))
                    last = time
                Loop While last < n(0)
            Case "show"
                Show()
            Case "natives"
                Dim calls As IEnumerable(Of String) = World.NativeLog.Skip(nativesShown)
                If w.Length > 1 Then
                    calls.Where(Function(c) c.StartsWith(w(1).ToUpperInvariant() & "(")).ToList().ForEach(Sub(c) out.WriteLine("native " & c))
                Else
                    For Each g In calls.GroupBy(Function(c) c.Substring(0, c.IndexOf("(")))
                        out.WriteLine("native " & g.Key & " x" & g.Count() & ", last " & g.Last())
                    Next
                End If
                nativesShown = World.NativeLog.Count
            Case Else
                scripts.ForEach(Sub(s) Guard(Sub() s.RaiseConsoleCommand(New ConsoleEventArgs(line))))
        End Select
    End Sub

    ''' <summary>One frame: the world moves on, each script ticks when its Interval has passed, then draws.</summary>
    Private Sub Frame(ByVal seconds As Single)
        World.Advance(seconds)
        For Each s As Script In scripts
            If Not lastTicks.ContainsKey(s) OrElse Now.Subtract(lastTicks(s)).TotalMilliseconds >= s.Interval Then
                lastTicks(s) = Now
                Guard(AddressOf s.RaiseTick)
            End If
        Next
        Dim e As New GraphicsEventArgs()
        scripts.ForEach(Sub(s) Guard(Sub() s.RaisePerFrameDrawing(e)))
        lastFrame = World.Frame
        World.Frame = New List(Of String)
        Game.Mouse.MovementPixel = New Vector2(0, 0)
        ShowEvents()
    End Sub

    Private Sub ShowEvents()
        World.Shown.ForEach(AddressOf out.WriteLine)
        World.Shown.Clear()
    End Sub

    Private Shared Function Describe(ByVal e As HandleObject) As String
        Dim s As String = e.ToString() & " " & e.Model.Name & " at " & e.Position.ToString() & " heading " & CInt(e.Heading) & " health " & e.Health
        If Not e.Visible Then s &= ", hidden"
        If e.proofs <> "" Then s &= ", proof to " & e.proofs.Trim()
        If e.isRequiredForMission Then s &= ", kept"
        If e.released Then s &= ", released"
        Return s
    End Function

    ''' <summary>What the game would show: the world's state, the camera, sounds and the last frame.</summary>
    Private Sub Show()
        Dim p As Player = Game.LocalPlayer
        out.WriteLine("wanted level " & p.WantedLevel & If(p.Arrested, ", arrested", ""))
        For Each v As Vehicle In World.Vehicles
            out.WriteLine("vehicle " & Describe(v) & ", speed " & v.Speed.ToString("0.0") & If(v.wrecked, ", wrecked", "") & ", extras on " & String.Join(" ", v.extrasOn) &
                If(v.brokenDoors.Count > 0, ", doors broken " & String.Join(" ", v.brokenDoors), "") & If(v.burstTyres.Count > 0, ", tyres burst " & String.Join(" ", v.burstTyres), "") &
                String.Concat(v.forces.Distinct().Select(Function(f) ", " & f)))
        Next
        For Each c As Ped In World.Peds
            out.WriteLine("ped " & Describe(c) & If(c Is p.Character, ", the player", "") & If(c.vehicle IsNot Nothing, ", in " & c.vehicle.ToString() & " as " & c.seat.ToString(), "") &
                If(c.currentTask <> "", ", task " & c.currentTask, "") & If(c.weapon <> "", ", weapon " & c.weapon & " ammo " & c.ammo(c.weapon), "") &
                If(Not c.CanBeDraggedOutOfVehicle, ", can't be dragged out", "") & If(c.Animation.name IsNot Nothing, ", animation " & c.Animation.name & " at " & c.Animation.time, ""))
        Next
        For Each o As GTA.Object In World.Objects
            out.WriteLine("object " & Describe(o) & If(o.attachedTo IsNot Nothing, ", attached to " & o.attachedTo.ToString() & " at " & o.attachOffset.ToString() & " turned " & o.attachRotation.ToString(), ""))
        Next
        For Each b As Blip In World.Blips
            out.WriteLine("blip """ & b.Name & """ colour " & b.Color & " " & b.Display.ToString() & If(b.entity IsNot Nothing, " on " & b.entity.ToString(), " at " & b.Position.ToString()))
        Next
        For Each c As Checkpoint In World.Checkpoints
            out.WriteLine("checkpoint at " & c.Position.ToString() & " diameter " & c.Diameter)
        Next
        Dim cam As Camera = Game.CurrentCamera
        out.WriteLine(If(cam Is World.GameCamera, "game camera", "script camera") & " at " & cam.Position.ToString() & " rotation " & cam.Rotation.ToString() & If(World.CameraSubMode <> 0, ", sub-mode " & World.CameraSubMode, ""))
        SyncLock NAudio.Wave.WaveOutEvent.Playing
            For Each w As NAudio.Wave.WaveOutEvent In NAudio.Wave.WaveOutEvent.Playing
                Dim reader As NAudio.Wave.WaveStream = w.Source
                Dim file As IO.FileStream = GetType(NAudio.Wave.WaveFileReader).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Select(Function(f) TryCast(f.GetValue(reader), IO.FileStream)).FirstOrDefault(Function(s) s IsNot Nothing)
                out.WriteLine("sound " & If(file Is Nothing, "", IO.Path.GetFileName(file.Name)) & " playing at " & CInt(reader.CurrentTime.TotalMilliseconds) & " ms")
            Next
        End SyncLock
        For Each s In World.Sounds
            out.WriteLine("game sound " & s.Value)
        Next
        For Each s In World.Effects
            out.WriteLine("effect " & s.Value)
        Next
        lastFrame.ForEach(Sub(d) out.WriteLine("drawn: " & d))
    End Sub
End Class

Module Program
    ''' <summary>Loads the scripts named, or every assembly beside the host, then reads commands.</summary>
    Sub Main(ByVal args As String())
        Dim host As New Host()
        ' Scripts are loaded from the paths given, or from every dll beside the host;
        ' ScriptHookDotNet instead loads them from the game's scripts folder.
        host.Start(If(args.Length > 0, args, IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")))
        Console.Write(host.Run(""))
        Do
            Dim line As String = Console.ReadLine()
            If line Is Nothing Then Exit Do
            If Console.IsInputRedirected Then Console.WriteLine("> " & line)
            Console.Write(host.Run(line))
        Loop
    End Sub
End Module
