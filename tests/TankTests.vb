Imports System.Text.RegularExpressions

''' <summary>
''' The player's tank, through the host. A tank put first is #2 beside the player (#1), at (5, 0) facing
''' north; taken over, its turret is #3, its cannon #4 and its rocket #5.
''' </summary>
Public Class TankTests
    <Fact>
    Public Sub TakesOverAFreeTankAndHandsItToTheIdleTanksOnLeaving()
        Dim game As Host = Start()
        Dim shown As String = game.Run(TakeOver & "show")

        ' Numbers follow creation order: the tank is #2, and the turret, cannon and rocket made on
        ' taking over get #3, #4 and #5.
        Assert.Contains("vehicle #2 tank at (5.0, 0.0, 1.2) heading 0 health 1000, proof to bullets fire explosions collisions melee,", shown)
        Assert.Contains("ped #1 player at (5.0, 0.0, 1.2) heading 0 health 100, proof to bullets, the player, in #2 as Driver, can't be dragged out", shown)
        Assert.Matches("object #3 tank_turret .*, attached to #2 ", shown)
        Assert.Matches("object #4 tank_cannon .*, attached to #2 ", shown)
        Assert.Matches("object #5 cj_rpg_rocket .*, hidden, attached to #4 ", shown)

        shown = game.Run("leave
player 30 0
wait 1700
show")
        ' Once the tank is left, its line goes on to a speed, and the player's line ends right
        ' after "the player" with no proof and no seat.
        Assert.Contains("vehicle #2 tank at (5.0, 0.0, 1.2) heading 0 health 1000, proof to bullets fire explosions collisions melee, speed", shown)
        Assert.Contains("ped #1 player at (30.0, 0.0, 1.0) heading 0 health 100, the player" & Environment.NewLine, shown)

        ' Taken again, hit and left, the tank keeps in the idle tanks the damage it got.
        shown = game.Run("enter 2
wait 1300
explode 5 0
wait 1500
leave
player 30 0
wait 1500
show")
        ' The pattern takes health 800 to 849 or exactly 850, so the explosion's damage has to
        ' carry over after the tank is handed back.
        Assert.Matches("vehicle #2 tank at \(5.0, 0.0, 1.2\) heading 0 health (8[0-4]\d|850),", shown)
    End Sub

    <Fact>
    Public Sub LeavesATankWithAnotherDriver()
        Dim shown As String = Start().Run("vehicle tank
ped m_y_swat in 2
enter
wait 300
show")

        ' The swat ped already holds the driver's seat, so the player takes RightFront and no
        ' turret is made.
        Assert.Contains("in #2 as RightFront", shown)
        Assert.DoesNotContain("tank_turret", shown)
    End Sub

    <Fact>
    Public Sub AimsTurretAndCrosshairWhereTheCameraLooks()
        Dim game As Host = Start()
        Dim shown As String = game.Run(TakeOver & "mouse -300 0
wait 100
show")
        ' Standing still with the camera turned 30 degrees from the turret rocks the hull.
        Assert.Contains("relative force (0.0, 0.033, 0.0)", shown)

        shown = game.Run("wait 1000
show")
        ' After 1000 ms more, turret and cannon have turned to heading 30, the angle the camera
        ' was turned to, and the rocking force is gone.
        Assert.Contains("tank_turret at (5.0, 0.0, 2.6) heading 30 health 1000, attached to #2 at (0.0, 0.0, 1.4) turned (0.0, 0.0, 0.5)", shown)
        Assert.Contains("tank_cannon at (5.0, 0.0, 2.1) heading 30 health 1000, attached to #2 at (0.0, 0.0, 0.9) turned (0.3, 0.0, 0.5)", shown)
        Assert.Contains("drawn: sprite (141 bytes) 85.7x85.7 at 640,162.1", shown)
        Assert.DoesNotContain("relative force", shown)

        shown = game.Run("gamekey Aim down
wait 100
show")
        ' Holding the game's Aim key takes the crosshair sprite away.
        Assert.DoesNotContain("drawn: sprite", shown)
    End Sub

    <Fact>
    Public Sub SwitchesTurretChaseAndForwardCameras()
        Dim game As Host = Start()
        Dim shown As String = game.Run(TakeOver & "submode 4
wait 700
mouse 100 0
wait 100
show")
        ' In sub-mode 4 a mouse move of 100 leaves the camera at -10 about z.
        Assert.Matches("script camera at .* rotation \(0.0, 0.0, -10.0\), sub-mode 4", shown)
        Dim crosshair As Match = Regex.Match(shown, "drawn: sprite .* at (-?[\d.]+),(-?[\d.]+)")
        ' Single.Parse uses the invariant culture so "640.5" reads the same on any machine; the
        ' bounds are the 1280x720 screen also used for the message bar.
        Assert.InRange(Single.Parse(crosshair.Groups(1).Value, Globalization.CultureInfo.InvariantCulture), 0, 1280)
        Assert.InRange(Single.Parse(crosshair.Groups(2).Value, Globalization.CultureInfo.InvariantCulture), 0, 720)

        shown = game.Run("pad on
stick 0 -100
wait 100
show")
        ' With the pad on, stick input alone has to give the camera a positive first rotation
        ' component.
        Assert.Matches("script camera at .* rotation \([1-9]", shown)

        shown = game.Run("pad off
submode 0
mouse 0 -300
wait 700
show")
        ' In sub-mode 0 the z angle reads 350 where sub-mode 4 read -10.
        Assert.Matches("script camera at .* rotation \(9.0, 0.0, 350.0\)", shown)

        shown = game.Run("cinematic on
wait 1000
show")
        ' Cinematic mode hands control back to the game camera, levels the cannon to heading 0 and
        ' hides the crosshair.
        Assert.Contains("game camera at", shown)
        Assert.Contains("tank_cannon at (5.0, 0.0, 2.3) heading 0 health 1000, attached to #2 at (0.0, 0.0, 1.1) turned (0.1, 0.0, 0.0)", shown)
        Assert.DoesNotContain("drawn: sprite", shown)
    End Sub

    <Fact>
    Public Sub FiresARocketThatExplodesWhereItHits()
        Dim game As Host = Start()
        Dim shown As String = game.Run(TakeOver & "ped m_y_gangelite 5 35
vehicle admiral 11 35
key E down
wait 1900
show
natives")
        ' One press of E has to give the firing sound, one blast near the gang ped at y 35, the
        ' ped dead and fleeing, the car beside it with its doors broken, and one each of the
        ' trail, muzzle flash and shake natives.
        Assert.Contains("sound shoot.wav playing", shown)
        Assert.Matches("explosion at \(5.0, 3\d.\d, 1.\d\) power 100", shown)
        Assert.Matches("ped #6 m_y_gangelite at \(5.0, 35.0, 1.0\) heading 0 health -100, task flee from \(5.0, 3", shown)
        Assert.Contains("vehicle #7 admiral at (11.0, 35.0, 0.7) heading 0 health 1000, speed 0.0, extras on , doors broken 0 1 2 3", shown)
        Assert.Contains("native START_PTFX_ON_OBJ x1, last START_PTFX_ON_OBJ(weap_rocket_player, #5,", shown)
        Assert.Contains("native TRIGGER_PTFX_ON_OBJ x1, last TRIGGER_PTFX_ON_OBJ(muz_pistol_large, #4,", shown)
        Assert.Contains("native SET_CAM_SHAKE x1", shown)

        ' Held on, the key fires no second rocket within 2 s; a tank near the hit draws the blast to
        ' itself, and the pad's shoot button fires when a pad is in use.
        shown = game.Run("wait 1500
key E up
vehicle tank 5 20
pad on
button 7 down
wait 600")
        ' Only one blast may appear in this run; its z of 1.2 is the height of a tank, the one at
        ' (5, 20), rather than of the ground.
        Assert.Equal(1, Regex.Matches(shown, "explosion at").Count)
        Assert.Matches("explosion at \([0-9.]+, [0-9.]+, 1.2\) power 100", shown)
    End Sub

    <Fact>
    Public Sub CountsKillsFlashesAndRaisesTheWantedLevel()
        Dim game As Host = Start()
        Dim shown As String = game.Run(TakeOver & "ped m_y_gangelite 5 35
key E down
wait 3000
natives DRAW_RECT")
        ' The kill is marked by nine white full-screen DRAW_RECT calls, one of them at alpha 10.
        Assert.Equal(9, Regex.Matches(shown, "native DRAW_RECT\(0.5, 0.5, 1, 1, 255, 255, 255, ").Count)
        Assert.Contains("DRAW_RECT(0.5, 0.5, 1, 1, 255, 255, 255, 10)", shown)

        ' E is still held from before, and each wait of 2050 ms outlasts the 2 s between rockets,
        ' so each new ped is shot; with the first kill that makes ten.
        For kill As Integer = 2 To 10
            game.Run("ped m_y_gangelite 5 35
wait 2050")
        Next
        Assert.Contains("wanted level 3", game.Run("wait 600
show"))
    End Sub

    <Fact>
    Public Sub LosesHealthOnlyToExplosionsAndIsDestroyedOnTheThirdHitAtZero()
        Dim game As Host = Start()
        Dim shown As String = game.Run(TakeOver & "wait 1000
explode 5 0
wait 300
explode 5 0
wait 300
show")
        ' Same range as after the other hit test: 800 to 850 for the two blasts 300 ms apart.
        Assert.Matches("vehicle #2 tank at \(5.0, 0.0, 1.2\) heading 0 health (8[0-4]\d|850),", shown)

        ' An explosion stays in the area for a second, so the one 300 ms later is charged then; the
        ' five further, 1.2 s apart, make seven hits of 150 or more: at or below zero.
        For hit As Integer = 3 To 7
            shown = game.Run("wait 1100
explode 5 0
wait 100
show")
        Next
        ' By the seventh hit health is at or below zero, which brings the damage alert sound.
        Assert.Contains("sound damage_alert.wav playing", shown)

        ' Two more blasts at the tank, 1100 ms apart so neither falls in the previous one's
        ' second, finish it off.
        shown = game.Run("wait 1000
explode 5 0
wait 1100
explode 5 0
wait 100
show")
        ' The final blast is at the tank's own spot; it leaves it wrecked, kills the player inside
        ' and hides the turret.
        Assert.Contains("explosion at (5.0, 0.0, 1.2) power 100", shown)
        Assert.Contains("wrecked", shown)
        Assert.Matches("ped #1 player at \(5.0, 0.0, 1.2\) heading 0 health -100", shown)
        Assert.Matches("object #3 tank_turret .*, hidden, ", shown)
    End Sub

    ''' <summary>The extras turned on, in order, in the natives shown.</summary>
    Private Shared Function TrackFrames(ByVal shown As String) As List(Of Integer)
        ' Reads the extra number from each TURN_OFF_VEHICLE_EXTRA(#2, n, False) call, in output
        ' order.
        Return Regex.Matches(shown, "TURN_OFF_VEHICLE_EXTRA\(#2, (\d), False\)").Cast(Of Match)().Select(Function(m) CInt(m.Groups(1).Value)).ToList()
    End Function

    <Fact>
    Public Sub RollsTracksRaisesDustHelpsSpeedAndIdles()
        Dim game As Host = Start()
        Dim forward As List(Of Integer) = TrackFrames(game.Run(TakeOver & "natives
speed 3
wait 500
natives TURN_OFF_VEHICLE_EXTRA"))
        ' More than five frames in 500 ms at speed 3 shows the tracks are animating.
        Assert.True(forward.Count > 5)
        ' Each frame must be the one before plus one, wrapping 8 to 3, so 6, 7, 8, 3, 4 passes;
        ' the range starts at 2, leaving the first pair unchecked.
        Assert.All(Enumerable.Range(2, forward.Count - 2), Sub(i) Assert.Equal(If(forward(i - 1) = 8, 3, forward(i - 1) + 1), forward(i)))

        Dim backward As List(Of Integer) = TrackFrames(game.Run("speed -3
wait 500
natives TURN_OFF_VEHICLE_EXTRA"))
        ' Going backwards the count runs down and wraps 3 to 8, so 4, 3, 8, 7 passes.
        Assert.All(Enumerable.Range(2, backward.Count - 2), Sub(i) Assert.Equal(If(backward(i - 1) = 3, 8, backward(i - 1) - 1), backward(i)))

        Dim shown As String = game.Run("speed 2
gamekey MoveForward down
wait 300
show
natives
wait 200
show
wait 1700
show")
        ' One forward force is taken from each of the three show blocks; they must grow, so the
        ' push builds while MoveForward is held.
        Dim pushes As Single() = Regex.Matches(shown, ", force \(0.0, (0\.\d+), 0.0\)").Cast(Of Match)().Select(Function(m) Single.Parse(m.Groups(1).Value, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Assert.Equal(3, pushes.Length)
        Assert.True(pushes(0) < pushes(1) AndAlso pushes(1) < pushes(2))
        Assert.Contains("native TRIGGER_PTFX x", shown)
        Assert.Contains("last TRIGGER_PTFX(imp_bullet_concrete,", shown)
        ' The text after the last "wanted level" is the final show block, and it must report the
        ' idle sound twice.
        Assert.Equal(2, Regex.Matches(shown.Substring(shown.LastIndexOf("wanted level")), "sound idle.wav playing").Count)
    End Sub

    <Fact>
    Public Sub CrushesTouchedCarsAndSendsDriversNearbyAway()
        Dim shown As String = Start().Run("vehicle tank
vehicle admiral 4 2
ped m_m_business_02 in 3
vehicle bati 6 2
vehicle admiral 5 20
ped m_m_business_02 in 6
vehicle police -5 20
ped m_y_cop in 8
enter 2
speed 1.5
wait 1500
show")

        ' The admiral touched at (4, 2) keeps its place but gets its doors broken and tyres 0, 1,
        ' 4 and 5 burst.
        Assert.Contains("vehicle #3 admiral at (4.0, 2.0, 0.7) heading 0 health 1000, speed 0.0, extras on , doors broken 0 1 2 3, tyres burst 0 1 4 5", shown)
        ' Its driver #4 flees from the player, and the line ends there.
        Assert.Matches("ped #4 m_m_business_02 at \([^)]*\) heading 0 health 100, task flee from #1" & Environment.NewLine, shown)
        ' The bike beside the tank gets doors broken, tyres 0 and 1 burst and a force.
        Assert.Contains("vehicle #5 bati at (6.0, 2.0, 0.7) heading 0 health 1000, speed 0.0, extras on , doors broken 0 1 2 3, tyres burst 0 1, force", shown)
        ' The driver of the admiral at (5, 20), not touched but nearby, is sent cruising at 80.
        Assert.Contains("in #6 as Driver, task cruise at 80 in #6", shown)
        ' The cop in the police car gets no task: his line ends after the seat.
        Assert.Contains("in #8 as Driver" & Environment.NewLine, shown)
    End Sub
End Class
