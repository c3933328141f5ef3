''' <summary>
''' The script's wrappers of game calls, and its sound players.
''' </summary>
Public Class SomeNativeCalls
    ''' <summary>
    ''' Plays one sound file. Positions and lenght are in milliseconds.
    ''' </summary>
    Public Class NIBSoundPlayer
        Private reader As NAudio.Wave.WaveFileReader
        Private player As New NAudio.Wave.WaveOutEvent
        Public lenght As Double

        Public Sub New(ByVal file As String)
            reader = New NAudio.Wave.WaveFileReader(file)
            player.Init(reader)
            lenght = reader.TotalTime.TotalMilliseconds
        End Sub

        ''' <summary>
        ''' Plays from the beginning, or from where seek put it.
        ''' </summary>
        Public Sub play(ByVal fromStart As Boolean)
            If fromStart Then seek(0)
            player.Play()
        End Sub

        Public Function getPosition() As Double
            Return reader.CurrentTime.TotalMilliseconds
        End Function

        Public Sub seek(ByVal ms As Double)
            reader.CurrentTime = TimeSpan.FromMilliseconds(ms)
        End Sub
    End Class

    ''' <summary>
    ''' Two players of one file, so that one can start as the other ends.
    ''' </summary>
    Public Class TSmoothSoundChange
        Private player1, player2 As NIBSoundPlayer
        Public actualPlayer As NIBSoundPlayer

        Public Sub New(ByVal file As String)
            player1 = New NIBSoundPlayer(file)
            player2 = New NIBSoundPlayer(file)
            actualPlayer = player1
        End Sub

        Public Sub switchPlayer()
            actualPlayer = If(actualPlayer Is player1, player2, player1)
        End Sub
    End Class

    ''' <summary>
    ''' Releases a ped, vehicle or object to the game when it still exists; never throws.
    ''' </summary>
    Public Sub NoLongerNeededSafely(ByVal entity As Object)
        Try
            If Script.Exists(entity) Then entity.NoLongerNeeded()
        Catch
        End Try
    End Sub

    Public Function attachBlipToCoord(ByVal pos As Vector3) As Blip
        Return Blip.AddBlip(pos)
    End Function

    Public Function getWantedLevel() As Short
        Return Game.LocalPlayer.WantedLevel
    End Function

    Public Sub changeWantedLevel(ByVal level As Short, ByVal applyNow As Boolean)
        Native.Function.Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, CInt(level))
        If applyNow Then Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub

    ''' <summary>
    ''' The game's own camera, not the script's active one.
    ''' </summary>
    Public Function game_camera() As Camera
        Dim cam As New GTA.Native.Pointer(GetType(Camera))
        Native.Function.Call("GET_GAME_CAM", cam)
        Return cam.Value
    End Function

    ''' <summary>
    ''' The screen position of a world point, in pixels.
    ''' </summary>
    Public Function CoordToScreen(ByVal pos As Vector3) As Vector2
        Dim x As New GTA.Native.Pointer(GetType(Single))
        Dim y As New GTA.Native.Pointer(GetType(Single))
        Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", pos.X, pos.Y, pos.Z, 2, x, y)
        Return New Vector2(x.Value, y.Value)
    End Function

    Public Function getSoundID() As Integer
        Return Native.Function.Call(Of Integer)("GET_SOUND_ID")
    End Function

    Public Sub playSoundFromPos(ByVal name As String, ByVal pos As Vector3, ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_POSITION", soundID, name, pos.X, pos.Y, pos.Z)
    End Sub

    Public Sub playSoundFromVehicle(ByVal name As String, ByVal veh As Vehicle, ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", soundID, name, veh)
    End Sub

    Public Sub stopSound(ByVal soundID As Integer)
        Native.Function.Call("STOP_SOUND", soundID)
    End Sub

    ''' <summary>
    ''' Starts a looped effect on an object and returns its id.
    ''' </summary>
    Public Function startPTFXOnObject(ByVal name As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Double) As Integer
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", name, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale))
    End Function

    Public Sub stopPTFX(ByVal id As Integer)
        Native.Function.Call("STOP_PTFX", id)
    End Sub

    Public Sub triggerPTFX(ByVal name As String, ByVal pos As Vector3, ByVal rot As Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX", name, pos.X, pos.Y, pos.Z, rot.X, rot.Y, rot.Z, CSng(scale))
    End Sub

    Public Sub triggerPTFXOnObject(ByVal name As String, ByVal obj As GTA.Object, ByVal offset As Vector3, ByVal rot As Vector3, ByVal scale As Double)
        Native.Function.Call("TRIGGER_PTFX_ON_OBJ", name, obj, offset.X, offset.Y, offset.Z, rot.X, rot.Y, rot.Z, CSng(scale))
    End Sub

    ''' <summary>
    ''' Makes up to count peds within radius of pos, not the player, flee from it.
    ''' </summary>
    Public Sub scarePeds(ByVal pos As Vector3, ByVal radius As Double, ByVal count As Integer)
        For Each p As Ped In World.GetPeds(pos, radius)
            If count <= 0 Then Exit For

            If Script.Exists(p) AndAlso p <> Game.LocalPlayer.Character Then
                Native.Function.Call("TASK_SMART_FLEE_POINT", p, pos.X, pos.Y, pos.Z, CSng(radius), -1)
                count -= 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the animation set when it is not, then plays the animation.
    ''' </summary>
    Public Sub securePlayAnim(ByVal ped As Ped, ByVal animSet As AnimationSet, ByVal name As String, ByVal speed As Double, ByVal flags As AnimationFlags)
        Native.Function.Call("REQUEST_ANIMS", animSet.Name)

        Do While Not Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", animSet.Name)
            Game.WaitInCurrentScript(0)
        Loop

        ped.Animation.Play(animSet, name, speed, flags)
    End Sub

    ''' <summary>
    ''' Sets the playing animation's current time, 0 to 1.
    ''' </summary>
    Public Sub setAnimPercent(ByVal ped As Ped, ByVal setName As String, ByVal name As String, ByVal percent As Double)
        Native.Function.Call("SET_CHAR_ANIM_CURRENT_TIME", ped, setName, name, CSng(percent))
    End Sub
End Class
