Imports System.Text.RegularExpressions

''' <summary>
''' The world around the tank, through the host.
''' </summary>
Public Class WorldTests
    <Fact>
    Public Sub SendsAnEnemyTankFromTheFarthestCopCarAndCleansItUpWhenThePlayerDies()
        Dim game As Host = Start()
        Dim shown As String = game.Run("vehicle police 300 0
ped m_y_cop in 2
vehicle tank
enter 4
wanted 4
wait 300
show")
        ' The police car is #2, its cop #3, the player's tank #4 with its three parts #5 to #7, so
        ' the enemy tank is #8 and its pilot #9, both at the police car's spot.
        Assert.Contains("vehicle #8 tank at (300.0, 0.0, 1.2) heading 0 health 1000, proof to bullets fire explosions collisions melee, kept", shown)
        Assert.Contains("ped #9 m_y_nhelipilot at (300.0, 0.0, 1.2) heading 0 health 100, proof to bullets, kept, in #8 as Driver", shown)
        Assert.Contains("blip ""Tank"" colour 1 ArrowAndMap on #9", shown)

        shown = game.Run("kill
wait 1100
show")
        ' Once the player is dead, the tank is released and its blip removed.
        Assert.Contains("vehicle #8 tank at (300.0, 0.0, 1.2) heading 0 health 1000, proof to bullets fire explosions collisions melee, released", shown)
        Assert.DoesNotContain("blip ""Tank""", shown)
    End Sub

    <Fact>
    Public Sub SendsOneEnemyTankAtFiveStarsOnFoot()
        Dim game As Host = Start()
        ' Four stars on foot bring no tank pilot, while five bring exactly one after 2100 ms.
        Assert.DoesNotContain("m_y_nhelipilot", game.Run("wanted 4
wait 300
show"))
        Assert.Equal(1, Regex.Matches(game.Run("wanted 5
wait 2100
show"), "ped #\d+ m_y_nhelipilot").Count)
    End Sub

    <Fact>
    Public Sub EnemyTankCommandMakesTanksThatFireAtThePlayer()
        Dim game As Host = Start()
        Dim shown As String = game.Run("enemytank 3
enemytank x
wait 4500")
        ' The two commands write "Creating" once each and "created" four times between them; the
        ' power 10 blast shows the tanks firing.
        Assert.Equal(2, Regex.Matches(shown, "console: Creating enemy tank").Count)
        Assert.Equal(4, Regex.Matches(shown, "console: Enemy tank created...").Count)
        Assert.Matches("explosion at .* power 10" & Environment.NewLine, shown)
    End Sub

    <Fact>
    Public Sub ArmsTwoSwatOfficersWithRocketsWhileThePlayerDrivesATank()
        Dim game As Host = Start()
        Dim shown As String = game.Run("ped m_y_swat 10 10
ped m_y_swat 12 10
ped m_y_swat 14 10
vehicle tank
enter 5
wanted 3
wait 300
show")
        ' Of the three swats, #2 to #4, only two get rocket launchers; the one at (14, 10) gets no
        ' weapon.
        Assert.Equal(2, Regex.Matches(shown, "m_y_swat .* weapon RocketLauncher ammo 100").Count)
        Assert.DoesNotContain("ped #4 m_y_swat at (14.0, 10.0, 1.0) heading 0 health 100, weapon", shown)

        ' On leaving the tank the same two are given M4 rifles.
        Assert.Equal(2, Regex.Matches(game.Run("leave
wait 100
show"), "m_y_swat .* weapon AssaultRifle_M4 ammo 100").Count)
    End Sub

    <Fact>
    Public Sub HoldsTheWantedLevelInATankUntilArrested()
        Dim game As Host = Start()
        ' In a tank, wanted level 1 is raised to 3 and setting it to 0 does not lower it.
        Assert.Contains("wanted level 3", game.Run("vehicle tank
enter
wanted 1
wait 300
wanted 0
wait 2100
show"))

        ' After an arrest, setting 0 sticks.
        Assert.Contains("wanted level 0", game.Run("arrest
wanted 0
wait 2100
show"))
    End Sub

    <Fact>
    Public Sub SpawnsATankAtTheSpawnPointUnlessOneIsThere()
        ' With the player near (-1200, 240) a tank appears at (-1235.1, 242.6) facing 234 when
        ' none is there.
        Assert.Contains("vehicle #2 tank at (-1235.1, 242.6, 1.2) heading 234 health 1000, proof to bullets fire explosions collisions melee", Start().Run("player -1200 240
wait 100
show"))

        Dim shown As String = Start().Run("vehicle tank -1230 240
player -1200 240
wait 100
show")
        ' A tank already near the spawn point is kept, and no #3 is made.
        Assert.Contains("vehicle #2 tank at (-1230.0, 240.0, 1.2) heading 0 health 1000, proof to bullets fire explosions collisions melee", shown)
        Assert.DoesNotContain("vehicle #3", shown)
    End Sub

    <Fact>
    Public Sub SavesATankLeftAtAHideoutAndBringsItBackAfterARestart()
        ' Installed once and started twice, so the second game reads the ini the first one wrote.
        Dim folder As String = Install()
        Dim shown As String = StartIn(folder).Run("player -400 1360
vehicle tank -405 1366
enter 2
wait 300
show
leave
wait 2100
show")
        ' Entering near the hideout shows a checkpoint and blip; leaving the tank there hides that
        ' blip, adds a "Saved tank" one and writes a [savedTank_0] section to the ini.
        Assert.Contains("checkpoint at (-408.3, 1366.2, -2.0)", shown)
        Assert.Contains("blip ""Tank hideout"" colour 8 ArrowAndMap at (-408.3, 1366.2, 2.5)", shown)
        Assert.Contains("blip ""Tank hideout"" colour 8 Hidden at (-408.3, 1366.2, 2.5)", shown)
        Assert.Contains("blip ""Saved tank"" colour 0 ArrowAndMap at (-408.3, 1366.2, 2.5)", shown)
        Assert.Contains("[savedTank_0]" & Environment.NewLine & "createTank=1", IO.File.ReadAllText(IO.Path.Combine(folder, "TankVStyle.ini")))

        ' On restart the tank is brought back at the hideout point facing 180.
        Assert.Contains("vehicle #2 tank at (-408.3, 1366.2, 1.2) heading 180", StartIn(folder).Run("player -400 1360
wait 100
show"))
    End Sub

    <Fact>
    Public Sub CleansUpTanksThatNoListHolds()
        Dim shown As String = Start().Run("vehicle tank
enter
vehicle tank 30 0
wait 1700
show")
        ' A tank that no list holds is released, and its position is no longer (30, 0); the
        ' player's tank keeps turret #4.
        Assert.Matches("vehicle #3 tank at \(-?\d+.\d, -?\d+.\d, 1.2\) heading 0 health 1000, released", shown)
        Assert.DoesNotContain("vehicle #3 tank at (30.0, 0.0, 1.2) heading", shown)
        Assert.Matches("object #4 tank_turret .*, attached to #2 ", shown)
    End Sub

    <Fact>
    Public Sub TaxiFixOnlyReplacesFarTaxisFromTheFourth()
        Dim shown As String = Start("bUseTaxiBugFix=True", "bTaxiBugFixOnly=True").Run("vehicle tank
enter
vehicle taxi 150 0
vehicle taxi 150 10
vehicle taxi 150 20
vehicle taxi 150 30
vehicle taxi 150 40
wait 300
show
enemytank")
        ' Of five taxis, two are released, a vehicle of some model stands at the fourth one's spot
        ' (150, 30), and two drivers cruise at 20.
        Assert.Equal(2, Regex.Matches(shown, "vehicle #\d+ taxi .*, released").Count)
        Assert.Matches("vehicle #\d+ \w+ at \(150.0, 30.0, 0.7\) heading 0", shown)
        Assert.Equal(2, Regex.Matches(shown, "task cruise at 20 in #").Count)
        ' With these settings no turret is made and the enemytank command writes nothing to the
        ' console.
        Assert.DoesNotContain("tank_turret", shown)
        Assert.DoesNotContain("console:", shown)
    End Sub

    ''' <summary>
    ''' Shared, so DoCallBack carries no instance into the game's AppDomain; it runs there against
    ''' the script loaded in that domain.
    ''' </summary>
    Private Shared Sub ShowMessages()
        TankVStyle.msg("Tank lost", 1000)
        TankVStyle.msg("Tank ready", 1000)
    End Sub

    <Fact>
    Public Sub ShowsTheLastMessageCentredNearTheBottom()
        Dim game As Host = Start()
        LastGame.DoCallBack(AddressOf ShowMessages)
        Dim shown As String = game.Run("wait 100
show")
        ' Only the last message is drawn: a full-width 19.9-high bar near the bottom and the
        ' padded text twice, black and then in colour, at slightly different points.
        Assert.Contains("drawn: rectangle 1280x19.9 centred at 640,659 64000000", shown)
        Assert.Contains("drawn: text ""Tank ready    "" at 603.4,652.8 Black", shown)
        Assert.Contains("drawn: text ""Tank ready    "" at 601.9,651.4 ff", shown)
        Assert.DoesNotContain("Tank lost", shown)

        ' A further 1000 ms, the message's given time, removes it.
        Assert.DoesNotContain("Tank ready", game.Run("wait 1000
show"))
    End Sub
End Class
