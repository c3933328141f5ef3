' Runs a tank gameplay layer on the script host. general_tick fires every 10 ms and notices when
' the player sits in a tank model. It wraps that tank in a TTank with turret and cannon props and
' a reusable TRocket shell, then drives aiming, cameras, firing, track animation, car crushing and
' scripted health. Tanks left idle, auto-spawned or restored at hideouts sit in idleTankList, and
' TAttackingTank hunters are sent once the wanted level is high enough. Shared lists hold claimed
' rockets, fleeing peds and crushed cars, and each is emptied when it grows past its cap; with
' bTaxiBugFixOnly set, only taxiBugFixTick runs.
Imports System
Imports GTA
Imports System.Windows.Forms
Imports GTA.Native
Imports System.Drawing
Imports System.Media
Imports NAudio
Imports Microsoft.VisualBasic

Public Class TankVStyle
    Inherits GTA.Script

    ''' <summary>
    ''' A tank hideout with a fixed position and heading. It holds a flag that a tank was left
    ''' there, which is loaded from and written back to settings, plus the tank found or spawned for
    ''' it, a checkpoint and two blips. checkSavePointTick fills all of these lazily.
    ''' </summary>
    Private Class TSavePoint
        Public pos As Vector3
        Public heading As Double
        Public savedTank As Vehicle = Nothing
        Public createTank As Boolean = False
        ''' <summary>
        ''' Starts one hour, one minute and one second in the past, so the five-minute respawn wait
        ''' in checkSavePointTick has already run out when the script starts.
        ''' </summary>
        Public timeWaitRecreateTank As Date = Now.Subtract(New TimeSpan(1, 1, 1))
        Public cp As Checkpoint = Nothing
        Public b As Blip = Nothing
        Public blipTankSaved As Blip = Nothing

        ''' <summary>
        ''' pos is a structure field holding a zero vector by default, so its three components can
        ''' be assigned one at a time.
        ''' </summary>
        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal pHeading As Double)
            pos.X = x
            pos.Y = y
            pos.Z = z
            heading = pHeading
        End Sub
    End Class
    ''' <summary>
    ''' Set only as the constructor's last statement. Every handler returns at once while it is
    ''' False, so an exception while reading settings, sounds or the crosshair image leaves the
    ''' whole script idle.
    ''' </summary>
    Private bModOK As Boolean
    Private Shared bAnimateTracksAndWheels As Boolean = True

    ''' <summary>
    ''' Base damage for each explosion damageTick detects, plus a random 0 to 49 because Random.Next
    ''' excludes its upper bound. A player tank loses 150–199 health per hit and any other tank
    ''' 250–299.
    ''' </summary>
    Private Shared playerTankExplosionDamage As Short = 150
    Private Shared otherTankExplosionDamage As Short = 250

    Private hkShoot As Keys
    Private hkShootXBoxControl As Short
    ''' <summary>
    ''' Caps on attackingTankList checked by checkWantedLevelTick: two hunters while the player
    ''' drives a tank, one while they don't.
    ''' </summary>
    Private Shared maxEnemyTankVsPlayerOnTank As Short = 2

    Private Shared maxEnemyTankVsPlayer As Short = 1

    'objects
    Private Shared cannonModel As Model
    Private Shared turretModel As Model

    Private Shared TRandom As New Random(Now.Millisecond)
    Private Shared myNative As SomeNativeCalls
    Private Shared OH As ObjectsHandler
    Private Shared myControl As XControls
    Private bUseCustomRes As Boolean
    Private custom_height As Short
    Private custom_width As Short
    ''' <summary>
    ''' Ratios of the real or configured screen size to the 1680×1050 layout in which every drawing
    ''' coordinate is written; drawTextWithEffect and the crosshair multiply by them.
    ''' </summary>
    Private Shared width_Coef As Double
    Private Shared height_Coef As Double
    ''' <summary>
    ''' Wanted-level thresholds from which checkWantedLevelTick starts sending enemy tanks: 4 stars
    ''' while the player is in a tank, 5 otherwise.
    ''' </summary>
    Private Shared starsToSendTankWhenPlayerInTank As Short = 4
    Private Shared starsToSendTankPlayerNotInTank As Short = 5
    ''' <summary>
    ''' Fixed spot where autoSpawnTick keeps a tank parked whenever the player comes within 200
    ''' units.
    ''' </summary>
    Private spawnPoint As Vector3
    Private autoCreatedTank As Vehicle
    Private timeCheckAutoSpawn As Date
    Private timeWaitCreateTankAgain As Date
    ''' <summary>
    ''' Tanks the player isn't driving that still get scripted damage every tick. Entries are added
    ''' on auto-spawn, save-point restore and exit from the player tank, and checkDamage removes one
    ''' when it explodes.
    ''' </summary>
    Private Shared idleTankList As New List(Of TTank)
    ''' <summary>
    ''' TTank of each hunter made by createEnemyTank. clearTankObjectsTick checks this list so it
    ''' doesn't remove hunting tanks.
    ''' </summary>
    Private Shared attackingTanks As New List(Of TTank)

    ''' <summary>
    ''' Caption drawn near the bottom of the screen. Display arms it, and Tick, called from the
    ''' per-frame drawing handler, draws it and adds 20 per call. The default time of 3000 therefore
    ''' lasts 150 draw calls, however long those frames take.
    ''' </summary>
    Private Class TDisplayMsg
        Private sMsg As String = ""
        Private time As Double = 3000
        Private timeCount As Double = 0
        Private bDisplay As Boolean = False
        Private x As Short

        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four spaces pad the drawn text. The emptiness test and the centring use Trim, so the
            ' padding counts for neither, and a blank message disables display.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0

            ' Centres on x = 840, half the 1680 layout width, allowing 10 units per character: a
            ' 20-character message starts at 840 - 20/2*10 = 740.
            x = 840 - (sMsg.Trim.Length / 2 * 10)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                timeCount += 20
                drawTextWithEffect(e, sMsg, x, 950)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A tank shell made from a cj_rpg_rocket object. Between shots it is hidden and attached to
    ''' the cannon. release detaches it and sends it along a direction, tick explodes it on impact
    ''' or after 1.1 s, and 200 ms later tick hangs it back on the cannon for reuse.
    ''' </summary>
    Private Class TRocket
        Public rocket As GTA.Object = Nothing
        Public PTFXID As Integer = -1
        Public target As Ped = Nothing
        Private dir As Vector3
        Private launched As Boolean = False
        Public offSet As Vector3
        Private timeLaunched As Date
        Private reset As Boolean = True
        Private timeOut As Date
        Private cannon As GTA.Object
        Private waitReAttach As Boolean = False
        Private timeWaitReattach As Date
        Private coefTarget As Double = 0
        ''' <summary>
        ''' Starts at construction time, so release refuses for a fresh shell's first two seconds,
        ''' just as it does after each launch.
        ''' </summary>
        Private timeWaitLaunchAgain As Date = Now
        Public veh As Vehicle
        Public bPlayerRocket As Boolean = False

        Public Sub New(ByVal pCannon As GTA.Object, ByVal pVeh As Vehicle, ByVal pOffset As Vector3)
            If rocket Is Nothing Then
                ' Reuses a rocket already in the world when no other TRocket has claimed it in
                ' scriptRocketsList and it is either loose or attached within 5 units of this
                ' vehicle, as the rocket left on this tank's cannon would be. It is detached
                ' before use.
                For Each o As GTA.Object In World.GetAllObjects("cj_rpg_rocket")
                    If o IsNot Nothing AndAlso Not scriptRocketsList.Contains(o) AndAlso (Not o.isAttachedSomewhere OrElse (o.isAttachedSomewhere AndAlso o.Position.DistanceTo(pVeh.Position) < 5)) Then
                        o.Detach()
                        rocket = o
                        Exit For
                    End If
                Next
            End If

            ' If none qualifies, a new rocket is created 50 units below the player and attached
            ' straight away.
            If rocket Is Nothing Then rocket = World.CreateObject("cj_rpg_rocket", Game.LocalPlayer.Character.Position + Vector3.WorldDown * 50)

            veh = pVeh
            cannon = pCannon
            offSet = pOffset

            If rocket IsNot Nothing Then
                If Not scriptRocketsList.Contains(rocket) Then
                    ' The claim list is emptied once it passes 30 entries. That also makes rockets
                    ' claimed earlier reusable by the search above.
                    If scriptRocketsList.Count > 30 Then scriptRocketsList.Clear()
                    scriptRocketsList.Add(rocket)
                End If

                ' Attaches the rocket at pOffset with no rotation; tanks pass 5 units forward
                ' along the cannon.
                Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", rocket, cannon, False, pOffset.X, pOffset.Y, pOffset.Z, 0, 0, 0)
                rocket.Visible = False
            End If

            launched = False
        End Sub

        ''' <summary>
        ''' Returns True only for an actual launch. It returns False while a shell is in flight or
        ''' waiting to reattach, and for 2 s after the previous launch; general_tick shakes the
        ''' camera only on True.
        ''' </summary>
        Public Function release(ByVal pDir As Vector3, ByVal pTarget As Ped) As Boolean
            If launched OrElse waitReAttach Then Return False
            If Now.Subtract(timeWaitLaunchAgain).TotalMilliseconds < 2000 Then Return False

            dir = pDir
            target = pTarget

            Try
                ' Only the vehicle the player is in plays the loaded shoot sound; other tanks use
                ' a game sound placed at their position.
                If veh = Game.LocalPlayer.Character.CurrentVehicle Then
                    soundShoot.play(True)
                Else
                    myNative.playSoundFromPos("b4_trespass_large_explosion", veh.Position, -1)
                End If

                ' Collision recording is left on here because tick ends the flight through
                ' has_object_collided_with_anything; the reattach step switches it off again.
                rocket.Collision = True
                rocket.Detach()
                rocket.Visible = True
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, False)
                Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, True)

                PTFXID = myNative.startPTFXOnObject("weap_rocket_player", rocket, Vector3.Zero, Vector3.Zero, 0.25)
                coefTarget = 0
                ' timeOut starts the 1100 ms flight limit that tick checks.
                timeOut = Now
                timeLaunched = Now
                launched = True
                reset = True
                timeWaitLaunchAgain = Now

                ' Recoil pushes the tank downward and against the firing direction.
                veh.ApplyForce(Vector3.WorldDown + dir * -1)
                ' Muzzle flash effect placed 4.5 units in front of the cannon prop.
                myNative.triggerPTFXOnObject("muz_pistol_large", cannon, Vector3.RelativeFront * 4.5F, New Vector3(0, 0, 90), 10)

                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Called every script tick for the player's shell and for each hunter's. During flight it
        ''' resets the rotation and sets a velocity of dir × 300 on every tick, so the shell keeps a
        ''' straight line with no drop until it ends.
        ''' </summary>
        Public Sub tick()
            If launched Then
                Try
                    rocket.Rotation = Helper.DirectionToRotation(dir, 0)
                    Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", rocket, dir.X * 300, dir.Y * 300, dir.Z * 300)

                    ' The flight ends at the first recorded collision or 1100 ms after launch,
                    ' whichever comes first. The rocket is then hidden and queued for
                    ' reattachment.
                    If Now.Subtract(timeOut).TotalMilliseconds > 1100 OrElse Native.Function.Call(Of Boolean)("has_object_collided_with_anything", rocket) Then
                        Dim hitPos As Vector3 = rocket.Position
                        Dim explosionPos As Vector3 = hitPos

                        myNative.stopPTFX(PTFXID)
                        launched = False
                        rocket.Visible = False
                        waitReAttach = True
                        timeWaitReattach = Now

                        ' For player shells, peds alive within 30 units are recorded before the
                        ' blast, and the kill check is armed after it. checkDeadPedsTick then
                        ' compares them 500 ms later.
                        If bPlayerRocket Then checkDeadPeds(hitPos, True, 30)

                        For Each v As Vehicle In World.GetVehicles(hitPos, 10)
                            Try
                                If v IsNot Nothing AndAlso Not v.Model.isBike AndAlso Not v.Model.isBoat Then
                                    ' Within 10 units of the impact, cars that are not tanks,
                                    ' bikes or boats lose doors 0–3. If a tank is nearby, the
                                    ' explosion point moves to a random spot within 3 units of
                                    ' that tank, inside the 6-unit sphere that enemy tanks'
                                    ' damageTick watches; with several tanks, the last one found
                                    ' wins.
                                    If v.Model.Hash <> tankModel.Hash Then
                                        For i As Short = 0 To 3
                                            Native.Function.Call("break_car_door", v, CInt(i), False)
                                        Next
                                    Else
                                        explosionPos = v.Position.Around(3)
                                    End If
                                End If
                            Catch
                            End Try
                        Next

                        ' Enemy shells explode with a power argument of 10 and player shells with
                        ' 100. Player shells also scare peds within 50 units of the hit.
                        If Not bPlayerRocket Then
                            World.AddExplosion(explosionPos, ExplosionType.Rocket, 10, True, False, 1)
                        Else
                            World.AddExplosion(explosionPos, ExplosionType.Rocket, 100, True, False, 1)
                            myNative.scarePeds(hitPos, 50, 2)
                        End If

                        myNative.triggerPTFX("exp_fireball", hitPos, Vector3.Zero, 1)

                        If bPlayerRocket Then checkDeadPeds(hitPos, False, 30)
                    End If
                Catch ex As Exception
                    myNative.stopPTFX(PTFXID)
                    launched = False
                    rocket = Nothing
                    waitReAttach = False
                End Try
            ElseIf waitReAttach Then
                ' 200 ms after impact the hidden rocket goes back onto the cannon at the stored
                ' offset, with collision recording off. Any failure drops the rocket the same way
                ' as above.
                If Now.Subtract(timeWaitReattach).TotalMilliseconds > 200 Then
                    Try
                        waitReAttach = False
                        Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, False)
                        Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", rocket, cannon, False, offSet.X, offSet.Y, offSet.Z, 0, 0, 0)
                        rocket.Visible = False
                    Catch
                        launched = False
                        rocket = Nothing
                        waitReAttach = False
                    End Try
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Wraps one tank vehicle together with its turret and cannon props, its shell and its scripted
    ''' health. damageTick repairs the vehicle and keeps it proof, so only explosions detected near
    ''' it lower lastKnowHealth. checkDamage destroys the tank on the third call at zero health or
    ''' below.
    ''' </summary>
    Private Class TTank
        Public tank As Vehicle = Nothing
        Public cannonBall As TRocket = Nothing
        Public turret As GTA.Object = Nothing
        Public cannon As GTA.Object = Nothing
        Private cannonAttachBase As Vector3
        Private cannonAttach As Vector3
        Public turretAttach As Vector3
        Public bPlayerTank As Boolean = False
        Public bReadyForUse As Boolean = False
        Public criticalHitCount As Short = 0
        Private timeWaitCheckDamageAgain As Date = Now
        ''' <summary>
        ''' Scripted health kept apart from the game's own repairs. It starts at 1000, and
        ''' initialize copies it from the vehicle.
        ''' </summary>
        Public lastKnowHealth As Short = 1000
        Private lastTankPos As Vector3 = Vector3.Zero
        ''' <summary>
        ''' Index of the vehicle extra currently shown as the track frame; moveTracksTick cycles it
        ''' from 3 to 8.
        ''' </summary>
        Private actualExtra As Short = 3
        Private timeWaitMoveTracks As Date = Now
        Private timeSearchSmashCars As Date = Now
        Private smashCarsList As New List(Of Vehicle)
        Private tmpSmashCar As TSmashCars
        ''' <summary>
        ''' Cars already crushed, shared by all tanks so each car is crushed only once. The list is
        ''' emptied past 30 entries.
        ''' </summary>
        Private Shared smashedCarsList As New List(Of Vehicle)
        ''' <summary>
        ''' Crush episodes in progress for all tanks, emptied past 50 entries. Every smashCarsTick
        ''' call ticks the whole list.
        ''' </summary>
        Private Shared toSmashCarsList As New List(Of TSmashCars)
        ''' <summary>
        ''' A 200 ms crush episode for one car a tank touched. The constructor files it in
        ''' toSmashCarsList, and tick removes it when the window ends or the car fails.
        ''' </summary>
        Private Class TSmashCars
            Public smashTank As Vehicle = Nothing
            Public car As Vehicle
            Private time As Date
            Private bSmashed As Boolean = False

            Public Sub New(ByVal pCar As Vehicle, ByVal pTank As Vehicle)
                car = pCar
                smashTank = pTank
                time = Now

                If Not toSmashCarsList.Contains(Me) Then
                    If toSmashCarsList.Count > 50 Then toSmashCarsList.Clear()
                    toSmashCarsList.Add(Me)
                End If
            End Sub

            Public Sub tick()
                Try
                    Dim i As Short
                    ' During the first 200 ms the car is pressed down and, while lower than the
                    ' tank, slowed by 10% per tick. If it is also within 3 units of the tank
                    ' horizontally, it is stopped and marked smashed, and the tank gets a small
                    ' downward push that grows with its speed.
                    If Now.Subtract(time).TotalMilliseconds < 200 Then
                        car.ApplyForce(Vector3.WorldDown * 0.5F)

                        If car.Position.Z < smashTank.Position.Z Then
                            car.Speed *= 0.9
                        End If

                        If Not smashedCarsList.Contains(car) AndAlso car.Position.DistanceTo2D(smashTank.Position) < 3 AndAlso car.Position.Z < smashTank.Position.Z Then
                            car.ApplyForce(Vector3.WorldDown * 100)
                            car.Speed = 0
                            bSmashed = True
                            smashTank.ApplyForce(Vector3.WorldDown * smashTank.Speed * 0.01F)
                        End If
                    Else
                        toSmashCarsList.Remove(Me)
                        ' After the window, a car smashed in this episode and not crushed before
                        ' loses doors 0–3 and tyres 0 and 1, plus tyres 4 and 5 unless it is a
                        ' bike.
                        If bSmashed Then
                            If Not smashedCarsList.Contains(car) Then
                                If smashedCarsList.Count > 30 Then smashedCarsList.Clear()
                                smashedCarsList.Add(car)

                                For i = 0 To 3
                                    Native.Function.Call("break_car_door", car, CInt(i), False)
                                Next

                                If car.Model.isBike Then
                                    Native.Function.Call("BURST_CAR_TYRE", car, 0)
                                    Native.Function.Call("BURST_CAR_TYRE", car, 1)
                                Else
                                    Native.Function.Call("BURST_CAR_TYRE", car, 0)
                                    Native.Function.Call("BURST_CAR_TYRE", car, 1)
                                    Native.Function.Call("BURST_CAR_TYRE", car, 4)
                                    Native.Function.Call("BURST_CAR_TYRE", car, 5)
                                End If
                            End If
                        End If
                    End If
                Catch
                    ' A car that throws, for example because it was deleted, just ends its
                    ' episode.
                    toSmashCarsList.Remove(Me)
                End Try
            End Sub
        End Class

        ''' <summary>
        ''' Imitates moving tracks by showing one extra at a time in the range 3–8. It runs only
        ''' when animation is enabled, the tank is within 50 units of the camera and its speed is at
        ''' least 0.5.
        ''' </summary>
        Public Sub moveTracksTick()
            If Not bAnimateTracksAndWheels Then Exit Sub

            If tank.Position.DistanceTo(Game.CurrentCamera.Position) >= 50 Then Exit Sub

            Dim speed As Double = tank.Speed
            Dim i As Short
            Dim lastTrackExtra As Short = 8
            Dim firstTrackExtra As Short = 3
            Dim dir As Short = 1

            If speed < 0.5 Then Exit Sub
            ' On first use lastTankPos is seeded one unit ahead of the tank, so the first
            ' direction test reads as forward.
            If lastTankPos = Vector3.Zero Then lastTankPos = tank.Position + tank.Direction
            ' If last call's position is nearer the point one unit ahead than the point one unit
            ' behind, the tank has moved backwards, and the frames cycle downward.
            If lastTankPos.DistanceTo2D(tank.Position + tank.Direction) < lastTankPos.DistanceTo2D(tank.Position - tank.Direction) Then dir = -1

            lastTankPos = tank.Position

            If bPlayerTank Then
                ' A player tank crawling below speed 3 with a move key held raises dust at six
                ' points along each side. A point gets dust only where it is within 0.25 of the
                ' ground.
                If speed < 3 AndAlso (bMoveForwardDown OrElse bMoveBackwardDown) Then
                    Dim dustPos As Vector3

                    For i = -3 To 2
                        dustPos = tank.GetOffsetPosition(Vector3.RelativeLeft * 1.6F + Vector3.RelativeBottom + Vector3.RelativeFront * i)
                        If Math.Abs(dustPos.Z - dustPos.ToGround.Z) < 0.25 Then myNative.triggerPTFX("imp_bullet_concrete", dustPos, Vector3.Zero, 1)

                        dustPos = tank.GetOffsetPosition(Vector3.RelativeRight * 1.6F + Vector3.RelativeBottom + Vector3.RelativeFront * i)
                        If Math.Abs(dustPos.Z - dustPos.ToGround.Z) < 0.25 Then myNative.triggerPTFX("imp_bullet_concrete", dustPos, Vector3.Zero, 1)
                    Next
                End If
            End If

            ' Frames step once 40 minus speed milliseconds have passed: at speed 10 every 30 ms,
            ' and at speed 40 or more on every call.
            If Now.Subtract(timeWaitMoveTracks).TotalMilliseconds > 40 - speed Then
                timeWaitMoveTracks = Now

                ' Hides the current extra, advances by dir, wraps 8→3 going forward or 3→8 going
                ' back, then shows the new one.
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, CInt(actualExtra), True)

                actualExtra += dir

                If dir > 0 Then
                    If actualExtra > lastTrackExtra Then actualExtra = firstTrackExtra
                Else
                    If actualExtra < firstTrackExtra Then actualExtra = lastTrackExtra
                End If

                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, CInt(actualExtra), False)
            End If
        End Sub

        ''' <summary>
        ''' Returns False once an explosion hit brings lastKnowHealth to zero or below, and callers
        ''' skip the rest of that tank's work for the tick. Any exception is swallowed and counts as
        ''' still alive.
        ''' </summary>
        Public Function damageTick() As Boolean
            Try
                ' The game's own damage is undone by Repair, so only the explosion rule below
                ' lowers health.
                If tank.Health < lastKnowHealth Then
                    tank.Repair()
                    tank.Health = lastKnowHealth
                End If

                tank.EngineHealth = 1000
                tank.PetrolTankHealth = 1000

                ' timeWaitCheckDamageAgain moves only on a hit. A tank hit in the last second is
                ' spared, and any other tank is checked on every call.
                If Now.Subtract(timeWaitCheckDamageAgain).TotalMilliseconds > 1000 Then
                    ' The player tank watches a box between two hull-relative corners: 6 ahead, 5
                    ' left and 1 down, and 6 behind, 5 right and 4 up. Other tanks watch a 6-unit
                    ' sphere round their centre.
                    Dim p1 As Vector3 = tank.GetOffsetPosition(Vector3.RelativeFront * 6 + Vector3.RelativeLeft * 5 + Vector3.RelativeBottom)
                    Dim p2 As Vector3 = tank.GetOffsetPosition(Vector3.RelativeBack * 6 + Vector3.RelativeRight * 5 + Vector3.RelativeTop * 4)

                    Dim bNear As Boolean = False
                    If bPlayerTank Then
                        bNear = Native.Function.Call(Of Boolean)("IS_EXPLOSION_IN_AREA", -1, p1.X, p1.Y, p1.Z, p2.X, p2.Y, p2.Z)
                    Else
                        bNear = Native.Function.Call(Of Boolean)("IS_EXPLOSION_IN_SPHERE", -1, tank.Position.X, tank.Position.Y, tank.Position.Z, 6.0)
                    End If

                    If bNear Then
                        timeWaitCheckDamageAgain = Now
                        Dim explosionDamage As Short

                        If bPlayerTank Then
                            explosionDamage = TRandom.Next(playerTankExplosionDamage, playerTankExplosionDamage + 50)
                        Else
                            explosionDamage = TRandom.Next(otherTankExplosionDamage, otherTankExplosionDamage + 50)
                        End If

                        ' Example: a player tank at 1000 that takes six hits of 170 ends at 1000 -
                        ' 1020 = -20. From the sixth hit on, checkDamage starts counting critical
                        ' hits.
                        lastKnowHealth -= explosionDamage
                        tank.Health = lastKnowHealth
                        checkDamage()

                        If lastKnowHealth <= 0 Then Return False
                    End If
                End If
            Catch

            End Try

            Return True
        End Function

        ''' <summary>
        ''' Fires with no homing target. The result is release's, so it is False during the 2 s
        ''' cooldown or while the shell is busy.
        ''' </summary>
        Public Function shoot(ByVal dir As Vector3) As Boolean
            Return cannonBall.release(dir, Nothing)
        End Function

        ''' <summary>
        ''' Each call made with health at zero or below adds one critical hit, and the third
        ''' destroys the tank. Peds inside are killed, the proofs that initialize set are lifted, an
        ''' explosion is added, the vehicle explodes, the props and tank are released and the entry
        ''' leaves idleTankList.
        ''' </summary>
        Public Sub checkDamage()
            If tank Is Nothing OrElse lastKnowHealth > 0 Then Exit Sub

            criticalHitCount += 1

            If criticalHitCount > 2 Then
                Dim p As Ped

                criticalHitCount = 0
                bReadyForUse = False

                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 2, False)
                cannon.Visible = False
                turret.Visible = False
                Game.WaitInCurrentScript(50)
                ' Proofs must come off before Explode, since initialize made the tank proof to
                ' everything.
                tank.MakeProofTo(False, False, False, False, False)

                For Each p In World.GetPeds(tank.Position, 10)
                    If p IsNot Nothing AndAlso p.CurrentVehicle = tank Then p.Die()
                Next
                World.AddExplosion(tank.Position, ExplosionType.Rocket, 100)

                tank.Explode()

                myNative.NoLongerNeededSafely(cannon)
                myNative.NoLongerNeededSafely(turret)
                myNative.NoLongerNeededSafely(tank)

                If idleTankList.Contains(Me) Then idleTankList.Remove(Me)
            End If
        End Sub

        ''' <summary>
        ''' Eases the turret's yaw and the cannon's pitch toward pos, then reattaches both props.
        ''' DirectionToRotation gives degrees, and the attach rotations hold radians, hence the
        ''' conversions.
        ''' </summary>
        Public Sub aimAt(ByVal pos As Vector3)
            If turret Is Nothing OrElse cannon Is Nothing Then Exit Sub

            Dim v As Vector3 = Vector3.Normalize(pos - tank.Position)
            v = Helper.DirectionToRotation(v, 0)
            ' Target yaw relative to the hull, in degrees.
            Dim angle As Double = v.Z - tank.Rotation.Z

            Dim refAngle As Double = Helper.DegreeToRadian(angle) - turretAttach.Z

            ' A gap of more than 50 degrees snaps the turret straight to the target yaw. Smaller
            ' gaps close by a quarter per call: a 20° gap closes 5° now, then 3.75° on the next
            ' call.
            If Math.Abs(angle - Helper.RadianToDegree(turretAttach.Z)) > 50 Then
                turretAttach.Z = Helper.DegreeToRadian(angle)
            Else
                turretAttach.Z += refAngle * 0.25
            End If

            ' Cannon yaw always follows the turret.
            cannonAttach.Z = turretAttach.Z

            ' Pitch target is the aim pitch relative to the hull plus 10°, floored at 0.07 rad.
            ' The cannon moves a quarter of the remaining difference per call.
            refAngle = Helper.DegreeToRadian(v.X - tank.Rotation.X + 10)
            If refAngle < 0.07 Then refAngle = 0.07
            cannonAttach.X += (refAngle - cannonAttach.X) * 0.25
            ' The cannon's mount height drops as it pitches: at pitch 0.2 it sits at 1.3 - 0.2 ×
            ' 1.532 ≈ 0.994.
            cannonAttachBase.Z = 1.3 - (cannonAttach.X * 1.532)

            turret.AttachToVehicle(tank, New Vector3(0, 0, 1.4), turretAttach)
            cannon.AttachToVehicle(tank, cannonAttachBase, cannonAttach)
        End Sub

        ''' <summary>
        ''' Makes sure the turret, cannon and shell exist. Returns True only when all three do, and
        ''' every caller skips the tank's work otherwise.
        ''' </summary>
        Public Function checkObjects() As Boolean
            If turret Is Nothing Then
                ' Takes a turret prop that is loose or already attached to this tank before
                ' creating one 50 units behind the camera. The cannon follows the same pattern, so
                ' props left on a tank are found again when it is reused.
                For Each o As GTA.Object In World.GetAllObjects(turretModel)
                    If o IsNot Nothing Then
                        If Not o.isAttachedSomewhere OrElse Native.Function.Call(Of Vehicle)("GET_CAR_OBJECT_IS_ATTACHED_TO", o) = tank Then
                            turret = o
                            Exit For
                        End If
                    End If
                Next

                If turret Is Nothing Then turret = World.CreateObject(turretModel, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 50)

                If turret IsNot Nothing Then
                    turret.Visible = True
                    turret.AttachToVehicle(tank, New Vector3(0, 0, 1.4), turretAttach)
                End If
            End If

            If cannon Is Nothing Then
                For Each o As GTA.Object In World.GetAllObjects(cannonModel)
                    If o IsNot Nothing Then
                        If Not o.isAttachedSomewhere OrElse Native.Function.Call(Of Vehicle)("GET_CAR_OBJECT_IS_ATTACHED_TO", o) = tank Then
                            cannon = o
                            Exit For
                        End If
                    End If
                Next

                If cannon Is Nothing Then cannon = World.CreateObject(cannonModel, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 50)

                If cannon IsNot Nothing Then
                    cannon.Visible = True
                    cannon.AttachToVehicle(tank, New Vector3(0, 0, 1.5), cannonAttach)
                End If
            End If

            ' A new shell is built when the cannon exists without one, or when the current shell
            ' has lost its rocket.
            If (cannon IsNot Nothing AndAlso cannonBall Is Nothing) OrElse cannonBall.rocket Is Nothing Then
                cannonBall = New TRocket(cannon, tank, Vector3.RelativeFront * 5)
            End If

            ' Keeps the shell's vehicle in step with this tank. That vehicle receives the recoil
            ' and decides which firing sound release plays.
            If cannonBall IsNot Nothing Then cannonBall.veh = tank

            Return (cannon IsNot Nothing AndAlso turret IsNot Nothing AndAlso cannonBall IsNot Nothing AndAlso cannonBall.rocket IsNot Nothing)
        End Function

        ''' <summary>
        ''' Prepares a tank for scripted handling: props and shell, full proofs, no visible damage
        ''' or tyre bursts, extra 3 alone of extras 1–8 set with False, and lastKnowHealth copied
        ''' from the vehicle with the critical count reset. It runs for every tank the script
        ''' adopts, both idle and player tanks.
        ''' </summary>
        Public Sub initialize()
            checkObjects()
            tank.MakeProofTo(True, True, True, True, True)
            tank.CanBeVisiblyDamaged = False
            tank.CanTiresBurst = False
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 1, True)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 2, True)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 3, False)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 4, True)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 5, True)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 6, True)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 7, True)
            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", tank, 8, True)

            Native.Function.Call("SET_CAR_ONLY_DAMAGED_BY_RELATIONSHIP_GROUP", tank, 1)

            Native.Function.Call("SET_CAR_STRONG", tank, 1)
            criticalHitCount = 0
            lastKnowHealth = tank.Health
        End Sub

        ''' <summary>
        ''' Once a second, rebuilds the list of vehicles within 30 units that are neither this tank
        ''' nor a tank model. While the tank moves faster than 1, contact starts crush episodes and
        ''' frightens nearby drivers. At the end, all pending episodes across all tanks are ticked.
        ''' </summary>
        Public Sub smashCarsTick()
            If Now.Subtract(timeSearchSmashCars).TotalMilliseconds > 1000 Then
                smashCarsList.Clear()
                For Each c As Vehicle In World.GetVehicles(tank.Position, 30)
                    Try
                        If c IsNot Nothing AndAlso c <> tank AndAlso c.Model.Hash <> tankModel.Hash Then smashCarsList.Add(c)
                    Catch

                    End Try
                Next

                ' A ped in fleePedsList is never given orders again, so emptying the list past 50
                ' lets peds be ordered afresh.
                If fleePedsList.Count > 50 Then fleePedsList.Clear()
            End If

            If tank.Speed > 1 Then
                Dim tankDriver As Ped = tank.GetPedOnSeat(VehicleSeat.Driver)

                For Each v As Vehicle In smashCarsList
                    If v IsNot Nothing AndAlso v.Position.DistanceTo(tank.Position) < 30 Then
                        Try
                            If v.isTouching(tank) Then
                                ' Every tick of contact creates a new episode, which files itself
                                ' in the shared list, so long contact fills that list quickly up
                                ' to its 50-entry clear.
                                tmpSmashCar = New TSmashCars(v, tank)

                                ' With the hull pitched under 10° and the car within 2 units of a
                                ' point 4 ahead of the tank, a downward force is applied just in
                                ' front of the tank's centre.
                                If tank.Rotation.X < 10 AndAlso v.Position.DistanceTo(tank.GetOffsetPosition(Vector3.RelativeFront * 4)) < 2 Then
                                    tank.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldDown * 30)
                                End If

                                If tankDriver IsNot Nothing Then
                                    For Each p As Ped In World.GetPeds(v.Position, 5)
                                        ' Needs a driver on the tank. Each non-player occupant of
                                        ' the touched car is ordered once to leave at once and
                                        ' flee from that driver.
                                        If p IsNot Nothing AndAlso Not fleePedsList.Contains(p) AndAlso p.CurrentVehicle = v AndAlso p.GetControllingPlayer Is Nothing Then
                                            p.Task.LeaveVehicleImmediately(v)
                                            p.Task.FleeFromChar(tankDriver)
                                            fleePedsList.Add(p)
                                        End If
                                    Next
                                End If
                            Else
                                Dim p As Ped = v.GetPedOnSeat(VehicleSeat.Driver)

                                ' Drivers of nearby cars the tank isn't touching are told once to
                                ' cruise at 80, unless they are players or cops.
                                If p IsNot Nothing AndAlso Not fleePedsList.Contains(p) AndAlso p.GetControllingPlayer Is Nothing AndAlso p.PedType <> PedType.Cop Then
                                    p.Task.CruiseWithVehicle(v, 80, False)
                                    fleePedsList.Add(p)
                                End If
                            End If
                        Catch
                        End Try
                    End If
                Next
            End If


            ' Runs backwards because tick can remove its own entry. Every tank that calls this
            ' ticks all tanks' episodes, so with several active tanks an episode advances more
            ' than once per script tick.
            For i As Short = toSmashCarsList.Count - 1 To 0 Step -1
                toSmashCarsList.Item(i).tick()
            Next
        End Sub
    End Class

    Private Shared DisplayMessage As New TDisplayMsg
    ''' <summary>
    ''' Shared so that TRocket.release can play it for the player's vehicle.
    ''' </summary>
    Private Shared soundShoot As SomeNativeCalls.NIBSoundPlayer
    Private soundDamageAlert As SomeNativeCalls.NIBSoundPlayer
    Private soundIdle As SomeNativeCalls.TSmoothSoundChange
    ''' <summary>
    ''' One wrapper reused for whatever tank the player takes over; bReadyForUse tells whether it is
    ''' live.
    ''' </summary>
    Private Shared playerTank As New TTank
    Private Shared attackingTankList As New List(Of TAttackingTank)
    ''' <summary>
    ''' Rockets already claimed by a TRocket, so that the rocket search in the constructor doesn't
    ''' take one twice.
    ''' </summary>
    Private Shared scriptRocketsList As New List(Of GTA.Object)
    ''' <summary>
    ''' Peds alive near the player's last impact, waiting for checkDeadPedsTick to compare them.
    ''' </summary>
    Private Shared possibleDeadPedsList As New List(Of Ped)
    ''' <summary>
    ''' Alpha of the white screen flash after a kill. It is set to 100 and drops 10 per tick.
    ''' </summary>
    Private Shared screenFragEffect As Short = 0
    Private Shared timeCheckForFrag As Date = Now
    Private Shared bCheckForFrag As Boolean = False
    ''' <summary>
    ''' Player impacts that killed at least one ped, capped at 100. The count drives the
    ''' wanted-level steps in checkDeadPedsTick and is zeroed on respawn or arrest.
    ''' </summary>
    Private targetsKilled As Integer
    Private cannonAttachBase As Vector3
    ''' <summary>
    ''' Strength of the low-speed push in speedHelperTick; it grows while a move key is held.
    ''' </summary>
    Private speedHelperAmount As Double
    Private bStartDamageSound As Boolean
    Private camAux As Camera
    Private Shared tankModel As Model
    Private Shared tankDriverModel As Model
    Private bResetPlayerProofs As Boolean
    ''' <summary>
    ''' Highest wanted level seen while in a tank. checkWantedLevelTick restores it whenever the
    ''' level drops, until respawn or arrest zero it.
    ''' </summary>
    Private KeepWantedLevelValue As Short
    Private bWasAlive As Boolean
    Private animSetShoot As AnimationSet
    Private timeCleanTankObjects As Date
    ''' <summary>
    ''' The tank the player last took over; saveTank uses it when they step out.
    ''' </summary>
    Private lastOwnedTank As Vehicle
    Private timerCheckCamSubMode As Date
    Private timeSpawnCopsWithRPG As Date
    Private copsWithRPGList As List(Of Ped)
    Private internalCamRot As Vector3
    Private bDebugOn As Boolean
    Private timeCheckWantedLevel As Date
    ''' <summary>
    ''' Starts in the past so the first enemy tank can come without waiting. createEnemyTank
    ''' requires 30 s between unforced tanks.
    ''' </summary>
    Private Shared timeWaitCreateEnemyTank As Date = Now.Subtract(New TimeSpan(1, 1, 1))
    Private timeCheckIdleSound As Date
    ''' <summary>
    ''' The two hideouts set up in the constructor. The index of each becomes its settings section
    ''' suffix, so the order must stay stable.
    ''' </summary>
    Private savePointList As List(Of TSavePoint)
    ''' <summary>
    ''' Move-key states sampled each tick while the player sits in the tank and read by
    ''' moveTracksTick and speedHelperTick. They keep their last value after the player leaves.
    ''' </summary>
    Private Shared bMoveForwardDown As Boolean = False
    Private Shared bMoveBackwardDown As Boolean = False
    Private Shared fleePedsList As New List(Of Ped)

    ''' <summary>
    ''' An enemy tank and its pilot hunting the player. tick keeps tank and props alive, aims and
    ''' fires at the player when spotted, and every second re-tasks the driver to evade, chase or
    ''' wait. Its Catch tears everything down when the player, tank or driver dies or the tank gets
    ''' over 500 units away.
    ''' </summary>
    Private Class TAttackingTank
        Public attacker As TTank = Nothing
        Public driver As Ped = Nothing
        Private timeReTask As Date = Now
        Private timeSinceLastShoot As Date = Now
        Private b As Blip

        Private evadePos As Vector3
        Private lastTaskPos As Vector3
        Private lastPositionCheck As Vector3

        Public Sub tick()
            Dim distance As Double
            Dim distance2D As Double
            Dim bCanSeePlayer As Boolean
            Dim bPlayerInOtherVehicle As Boolean

            Try
                ' Without props, or with the tank destroyed on this tick's damage check, nothing
                ' else runs until the next tick.
                If Not attacker.checkObjects Then Exit Sub
                If Not attacker.damageTick Then Exit Sub

                distance = attacker.tank.Position.DistanceTo(Game.LocalPlayer.Character.Position)

                ' Within 100 units it crushes cars and keeps the turret on a point 5 units below
                ' the player.
                If distance < 100 Then
                    attacker.smashCarsTick()
                    attacker.aimAt(Game.LocalPlayer.Character.Position + Vector3.WorldDown * 5)
                End If

                If attacker.cannonBall IsNot Nothing AndAlso attacker.cannonBall.rocket IsNot Nothing Then attacker.cannonBall.tick()
                attacker.moveTracksTick()

                If Now.Subtract(timeReTask).TotalMilliseconds > 1000 Then
                    timeReTask = Now

                    attacker.tank.MakeProofTo(True, True, True, True, True)

                    ' Deaths raise exceptions so that the Catch below handles every kind of end in
                    ' one place.
                    If Game.LocalPlayer.Character.Health < 0 OrElse attacker.lastKnowHealth < 0 OrElse driver.Health < 0 Then Throw New Exception("victim death")

                    distance2D = attacker.tank.Position.DistanceTo2D(Game.LocalPlayer.Character.Position)

                    Dim playerVehicle As Vehicle = Game.LocalPlayer.Character.CurrentVehicle

                    Try
                        ' Tanks and helicopters are left out here, so bPlayerInOtherVehicle is true
                        ' only for any other vehicle the player occupies.
                        If playerVehicle IsNot Nothing AndAlso (playerVehicle.Model.Hash = tankModel.Hash OrElse playerVehicle.Model.isHelicopter) Then
                            playerVehicle = Nothing
                        End If
                    Catch

                    End Try

                    bPlayerInOtherVehicle = playerVehicle IsNot Nothing

                    bCanSeePlayer = Native.Function.Call(Of Boolean)("HAS_CHAR_SPOTTED_CHAR", driver, Game.LocalPlayer.Character)

                    If bCanSeePlayer Then
                        ' At most one shot per 4 s. It aims at a random point around the player
                        ' within the tank's speed clamped to 0–4, 2 or 3 units low, moved back
                        ' against the player's vehicle by 0.15 × its speed: 3 units behind a car
                        ' doing 20.
                        If Now.Subtract(timeSinceLastShoot).TotalMilliseconds > 4000 Then
                            Dim speed As Double = attacker.tank.Speed()
                            Dim offset As Vector3
                            If speed > 4 Then speed = 4
                            If speed < 0 Then speed = 0

                            Dim targetVehicle As Vehicle = Game.LocalPlayer.Character.CurrentVehicle
                            If targetVehicle IsNot Nothing Then
                                offset = targetVehicle.Speed * targetVehicle.Direction * -0.15F
                            Else
                                offset = Vector3.Zero
                            End If

                            Dim dir As Vector3 = Vector3.Normalize((offset + Game.LocalPlayer.Character.Position.Around(speed) + Vector3.WorldDown * TRandom.Next(2, 4)) - attacker.tank.Position)
                            Dim rot As Vector3
                            rot = Helper.DirectionToRotation(dir, 0)

                            ' Fires only at a pitch under 60°. The 4 s clock restarts even if
                            ' release then refuses during its own 2 s cooldown.
                            If rot.X < 60 Then
                                timeSinceLastShoot = Now
                                attacker.shoot(dir)
                            End If
                        End If
                    End If

                    ' Within 30 units, with the player on foot, in a tank or in a helicopter, an
                    ' evade point is picked on pavement 35 units straight away from the player. It
                    ' is renewed once the tank comes within 5 units of it, and the driver is
                    ' re-tasked to cruise at 80 whenever the point moves more than 5.
                    If distance2D < 30 AndAlso Not bPlayerInOtherVehicle Then
                        If evadePos = Vector3.Zero OrElse attacker.tank.Position.DistanceTo2D(evadePos) < 5 Then
                            Dim v As Vector3 = Vector3.Normalize(Game.LocalPlayer.Character.Position - attacker.tank.Position)
                            evadePos = World.GetNextPositionOnPavement(attacker.tank.Position - v * 35)
                        End If

                        If lastTaskPos.DistanceTo2D(evadePos) > 5 Then
                            lastTaskPos = evadePos
                            driver.Task.ClearAll()
                            driver.Task.CruiseWithVehicle(attacker.tank, 80, False)
                        End If
                    ElseIf bPlayerInOtherVehicle OrElse distance2D > 50 OrElse Not bCanSeePlayer Then
                        Dim dest As Vector3

                        If bPlayerInOtherVehicle Then
                            dest = Game.LocalPlayer.Character.CurrentVehicle.Position
                        Else
                            dest = World.GetNextPositionOnPavement(Game.LocalPlayer.Character.Position)
                        End If

                        If lastTaskPos.DistanceTo2D(dest) > 5 Then
                            lastTaskPos = dest
                            driver.Task.ClearAll()
                            Native.Function.Call("TASK_CAR_MISSION_PED_TARGET", driver, attacker.tank, Game.LocalPlayer.Character, 4, 80.0, 3, 0, 10)
                        End If

                        evadePos = Vector3.Zero
                    Else
                        ' The remaining case, in sight between 30 and 50 units, makes the driver
                        ' wait 2 s. lastTaskPos is reset near the origin so that the next chase or
                        ' evade comparison re-issues its order.
                        If distance2D < 50 Then
                            driver.Task.ClearAll()
                            driver.Task.Wait(2000)
                            evadePos = Vector3.Zero
                            lastTaskPos = Vector3.Zero.Around(1)
                        End If
                    End If

                    ' A driver thrown out is warped back into the driver's seat.
                    If driver IsNot Nothing AndAlso Not driver.isSittingInVehicle Then driver.Task.WarpIntoVehicle(attacker.tank, VehicleSeat.Driver)
                    ' A tank more than 500 units from the player is dismissed through the Catch
                    ' path.
                    If distance > 500 Then Throw New Exception("tank away")
                End If
            Catch ex As Exception
                ' Teardown first removes this hunter from the list. If the tank's health ran out,
                ' it is exploded with proofs and damage limits undone, and the next enemy tank is
                ' allowed 20 s later instead of 30 by moving timeWaitCreateEnemyTank back 10 s.
                attackingTankList.Remove(Me)

                If attacker.lastKnowHealth <= 0 Then
                    Try
                        Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", attacker.tank, 2, False)
                        attacker.cannon.Visible = False
                        attacker.turret.Visible = False
                        Game.WaitInCurrentScript(50)
                        attacker.tank.MakeProofTo(False, False, False, False, False)
                        attacker.tank.CanBeVisiblyDamaged = True

                        Native.Function.Call("SET_CAR_ONLY_DAMAGED_BY_RELATIONSHIP_GROUP", attacker.tank, 0)
                        Native.Function.Call("SET_CAR_STRONG", attacker.tank, 0)

                        attacker.tank.Explode()
                        World.AddExplosion(attacker.tank.Position, ExplosionType.Rocket, 10)

                        myNative.NoLongerNeededSafely(attacker.cannon)
                        myNative.NoLongerNeededSafely(attacker.turret)
                        myNative.NoLongerNeededSafely(attacker.tank)

                        If Now.Subtract(timeWaitCreateEnemyTank).TotalMilliseconds < 10000 Then timeWaitCreateEnemyTank = Now.Subtract(New TimeSpan(0, 0, 10))
                    Catch

                    End Try
                End If

                ' The shell's rocket is detached and hidden whether the tank died or only drove
                ' away.
                Try
                    attacker.cannonBall.rocket.Detach()
                    attacker.cannonBall.rocket.Visible = False
                Catch

                End Try

                Try
                    myNative.NoLongerNeededSafely(attacker.tank)
                    myNative.NoLongerNeededSafely(driver)
                Catch

                End Try

                attacker = Nothing

                If Not b Is Nothing Then b.Delete()
            End Try
        End Sub

        ''' <summary>
        ''' Creates the tank 50 units behind the camera and moves it to pos, then sets it up as
        ''' initialize does and adds a pilot with a map blip. The instance joins attackingTankList
        ''' only when both spawns work, and attacker stays Nothing otherwise.
        ''' </summary>
        Public Sub New(ByVal pos As Vector3)
            Dim v As Vehicle = World.CreateVehicle(tankModel, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 50)
            Dim p As Ped = Nothing

            If Not v Is Nothing Then
                v.isRequiredForMission = True
                v.Position = pos
                v.MakeProofTo(True, True, True, True, True)
                v.CanBeVisiblyDamaged = False
                v.CanTiresBurst = False

                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 1, True)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 2, True)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 3, False)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 4, True)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 5, True)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 6, True)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 7, True)
                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", v, 8, True)

                p = World.CreatePed(tankDriverModel, Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 50)

                If Not p Is Nothing Then
                    p.isRequiredForMission = True
                    p.Task.WarpIntoVehicle(v, VehicleSeat.Driver)
                    p.WillUseCarsInCombat = True

                    attacker = New TTank
                    attacker.tank = v
                    driver = p
                    driver.MakeProofTo(True, False, False, False, False)
                    attacker.initialize()
                    b = driver.AttachBlip

                    If b IsNot Nothing Then
                        b.Scale = 0.8
                        b.Name = "Tank"
                        b.Color = 1
                        b.Display = BlipDisplay.ArrowAndMap
                    End If

                    attackingTankList.Add(Me)
                Else
                    ' Without a pilot, the new tank is moved near the world origin and released.
                    v.Position = Vector3.Zero.Around(100)
                    v.NoLongerNeeded()
                End If
            End If
        End Sub
    End Class

    Private Class TClearList
        Public car As Vehicle
        Public driver As Ped
        Public timeAlive As Date
        Public reTast As Boolean = False
        Public Sub New(ByVal pCar As Vehicle, ByVal pDriver As Ped)
            car = pCar
            driver = pDriver
            timeAlive = Now
        End Sub
    End Class

    Private turnSoundPlaying As Boolean
    Private turnSoundID As Integer
    Private bStopTurnEffect As Boolean
    Private turnEffect As Double
    Private crossHairVisible As Boolean
    ''' <summary>
    ''' Refreshed every 500 ms by checkCamSubModeTick. 5 also covers any active cinematic camera,
    ''' and 4 selects the script camera attached to the turret in general_tick.
    ''' </summary>
    Private cameraSubMode As Short
    Private lastCamSubMode As Short
    ''' <summary>
    ''' Screen position of aimingPos, eased a quarter of the way per tick by crossHairTick.
    ''' </summary>
    Private crossHairPos2D As Vector2
    Private bSetCrosshair As Boolean
    ''' <summary>
    ''' World point the crosshair marks and the player's shots head for.
    ''' </summary>
    Private aimingPos As Vector3
    Private bUseTextures As Boolean
    Private texCrosshair As Texture
    Private bTaxiBugFixOnly As Boolean
    Private bUseTaxiBugFix As Boolean
    Private timeCheckTaxiBugFix As Date
    Private taxiModel_1, taxiModel_2, taxiModel_3 As Model
    Private randomCarModelList As List(Of Model)
    Private randomDriverModelList As List(Of Model)
    Private clearListItems As List(Of TClearList)

    ''' <summary>
    ''' Registers the handlers and loads models, save points and settings. It then sizes drawing to
    ''' the screen and loads sounds and the crosshair from a TankVStyle folder next to the assembly.
    ''' </summary>
    Public Sub New()
        Interval = 10
        AddHandler Tick, AddressOf general_tick
        AddHandler MyBase.KeyDown, AddressOf keyDown
        AddHandler MyBase.KeyUp, AddressOf keyUp
        AddHandler ConsoleCommand, AddressOf console_CMD
        AddHandler PerFrameDrawing, AddressOf GraphicsEventHandler

        myNative = New SomeNativeCalls
        myControl = New XControls
        tankModel = New Model("tank")
        tankDriverModel = New Model("m_y_nhelipilot")
        cannonModel = New Model("tank_cannon")
        turretModel = New Model("tank_turret")
        taxiModel_1 = New Model("taxi")
        taxiModel_2 = New Model("taxi2")
        taxiModel_3 = New Model("cabby")
        animSetShoot = New AnimationSet("veh@std")

        copsWithRPGList = New List(Of Ped)
        savePointList = New List(Of TSavePoint)
        randomCarModelList = New List(Of Model)
        randomDriverModelList = New List(Of Model)
        clearListItems = New List(Of TClearList)
        turnSoundID = -1

        spawnPoint = New Vector3(-1235.1, 242.6, 3.1)
        savePointList.Add(New TSavePoint(-408.3, 1366.2, 2.5, 180))
        savePointList.Add(New TSavePoint(1215.7, -712.4, 3.1, 90))

        For Each sp As TSavePoint In savePointList
            ' Each save point's flag lives under key createTank in section savedTank_0,
            ' savedTank_1 and so on. The stored "0" or "1" converts implicitly to False or True.
            sp.createTank = settingsGetString("createTank", "savedTank_" & savePointList.IndexOf(sp), "0")
        Next

        ' Key names parse case-insensitively into Keys, and numbers and booleans convert
        ' implicitly from the stored strings. A value that doesn't convert throws here, before
        ' bModOK is set.
        hkShoot = [Enum].Parse(GetType(Keys), settingsGetString("hkShoot", "SETTINGS", "E"), True)
        hkShootXBoxControl = settingsGetString("hkShootXBoxControl", "SETTINGS", "7")
        bUseCustomRes = settingsGetString("bUseCustomRes", "SETTINGS", "False")
        custom_width = settingsGetString("custom_width", "SETTINGS", "1680")
        custom_height = settingsGetString("custom_height", "SETTINGS", "1050")
        bUseTextures = settingsGetString("bUseTextures", "SETTINGS", "True")
        bUseTaxiBugFix = settingsGetString("bUseTaxiBugFix", "SETTINGS", "False")
        bTaxiBugFixOnly = settingsGetString("bTaxiBugFixOnly", "SETTINGS", "False")

        ' Example: on a 1920×1080 screen the coefficients are 1920/1680 ≈ 1.143 and 1080/1050 ≈
        ' 1.029.
        If bUseCustomRes Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050
        Else
            width_Coef = Game.Resolution.Width / 1680
            height_Coef = Game.Resolution.Height / 1050
        End If

        ' Sound and image files sit in a TankVStyle folder next to the script's assembly; a
        ' missing crosshair.png throws and leaves bModOK False.
        Dim folder As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(TankVStyle).Assembly.Location), "TankVStyle")
        soundShoot = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(folder, "shoot.wav"))
        soundDamageAlert = New SomeNativeCalls.NIBSoundPlayer(IO.Path.Combine(folder, "damage_alert.wav"))
        soundIdle = New SomeNativeCalls.TSmoothSoundChange(IO.Path.Combine(folder, "idle.wav"))
        texCrosshair = New Texture(IO.File.ReadAllBytes(IO.Path.Combine(folder, "crosshair.png")))

        bModOK = True
    End Sub

    ''' <summary>
    ''' Every 2 s, and only when the last creation was over 4 minutes ago, a player within 200 units
    ''' of the spawn point gets a tank there: an existing drivable one is adopted, otherwise one is
    ''' created, and it goes into idleTankList. The Date field starts at its default, so the first
    ''' check passes. Save points are checked on the same 2 s beat.
    ''' </summary>
    Private Sub autoSpawnTick()
        If Now.Subtract(timeCheckAutoSpawn).TotalMilliseconds > 2000 Then
            timeCheckAutoSpawn = Now

            If Now.Subtract(timeWaitCreateTankAgain).TotalMinutes > 4 Then
                If Player.Character.Position.DistanceTo2D(spawnPoint) < 200 Then
                    Dim bCreate As Boolean = True

                    ' Tanks within 10 units that can no longer drive are released as the loop
                    ' goes, and the first drivable one is kept.
                    For Each v As Vehicle In World.GetVehicles(spawnPoint, 10, tankModel)
                        If Exists(v) Then
                            If Native.Function.Call(Of Boolean)("is_veh_driveable", v) Then
                                autoCreatedTank = v
                                bCreate = False
                                Exit For
                            End If

                            myNative.NoLongerNeededSafely(v)
                        End If
                    Next

                    If bCreate Then
                        autoCreatedTank = World.CreateVehicle(tankModel, spawnPoint)

                        If Exists(autoCreatedTank) Then
                            timeWaitCreateTankAgain = Now
                            autoCreatedTank.CanBeVisiblyDamaged = False
                            autoCreatedTank.CanTiresBurst = False
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 1, True)
                            ' Extras 2 and 3 are both given False here. When initialize runs below
                            ' for a newly tracked tank, it switches extra 2 back to True.
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 2, False)
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 3, False)
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 4, True)
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 5, True)
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 6, True)
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 7, True)
                            Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", autoCreatedTank, 8, True)
                            Native.Function.Call("SET_CAR_STRONG", autoCreatedTank, 1)
                            autoCreatedTank.Heading = 233.85
                            autoCreatedTank.PlaceOnGroundProperly()
                        End If
                    End If

                    If Exists(autoCreatedTank) Then
                        ' findTank returns Nothing when the vehicle isn't tracked, so each tank is
                        ' wrapped only once.
                        If Not Exists(findTank(autoCreatedTank, idleTankList)) Then
                            Dim t As New TTank
                            t.tank = autoCreatedTank
                            t.initialize()
                            idleTankList.Add(t)
                        End If
                    End If
                End If
            End If

            checkSavePointTick()
        End If
    End Sub

    ''' <summary>
    ''' Linear search by vehicle that skips entries whose tank no longer exists; returns Nothing
    ''' when none matches.
    ''' </summary>
    Private Function findTank(ByVal v As Vehicle, ByVal l As List(Of TTank)) As TTank
        For Each t As TTank In l
            If Exists(t.tank) AndAlso t.tank = v Then Return t
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Writes sDefault when the key is missing, which is detected through a sentinel default, so
    ''' that the settings file gains every key on first run. Returns the stored string either way.
    ''' </summary>
    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then Settings.SetValue(sOption, sCategory, sDefault)
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    Private Sub mainMenuShow(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)
    End Sub

    Private Sub mainMenuClose(ByVal sender As GTA.Script, ByVal Parameter As GTA.ObjectCollection)
    End Sub

    ''' <summary>
    ''' Shared entry to the drawn caption, which GraphicsEventHandler shows on each frame.
    ''' </summary>
    Public Shared Sub msg(ByVal smsg As String, ByVal time As Integer)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, ByVal time As Integer)
        ' Uses the game's own on-screen print instead of the drawn caption.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then Exit Sub
        If bTaxiBugFixOnly Then Exit Sub
    End Sub

    ''' <summary>
    ''' Allows one enemy tank per 30 s unless forced by the console command. The TTank of a
    ''' successful spawn goes into attackingTanks so that clearTankObjectsTick leaves it alone.
    ''' </summary>
    Private Sub createEnemyTank(ByVal pos As Vector3, Optional ByVal bForce As Boolean = False)
        If bForce OrElse Now.Subtract(timeWaitCreateEnemyTank).TotalMilliseconds > 30000 Then
            timeWaitCreateEnemyTank = Now

            ' Without a given place, the tank comes at a street point around the player.
            If pos = Vector3.Zero Then pos = World.GetNextPositionOnStreet(Player.Character.Position.Around(100))
            Dim t As New TAttackingTank(pos)

            ' Forced creation reports success on the console.
            If bForce Then
                If Exists(t) AndAlso Exists(t.attacker) AndAlso Exists(t.attacker.tank) Then Game.Console.Print("Enemy tank created...")
            End If

            If Exists(t) AndAlso Exists(t.attacker) AndAlso Exists(t.attacker.tank) Then
                If Not attackingTanks.Contains(t.attacker) Then attackingTanks.Add(t.attacker)
            End If
        End If
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        If Not bModOK Then Exit Sub
        If bTaxiBugFixOnly Then Exit Sub
    End Sub

    ''' <summary>
    ''' With clear True, snapshots living peds within radius. With False, arms the kill check that
    ''' checkDeadPedsTick runs 500 ms later.
    ''' </summary>
    Public Shared Sub checkDeadPeds(ByVal pos As Vector3, ByVal clear As Boolean, Optional ByVal radius As Double = 30)
        Try
            If clear Then
                possibleDeadPedsList.Clear()

                For Each p As Ped In World.GetPeds(pos, radius)
                    Try
                        ' Only peds alive at the moment of impact become candidates, and a ped
                        ' that throws is skipped.
                        If p IsNot Nothing AndAlso p.Health > 0 Then possibleDeadPedsList.Add(p)
                    Catch
                    End Try
                Next
            Else
                bCheckForFrag = True
                timeCheckForFrag = Now
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' One frag check per armed impact. If any candidate no longer exists or has health below zero,
    ''' targetsKilled rises by one and a white flash starts.
    ''' </summary>
    Private Sub checkDeadPedsTick()
        If bCheckForFrag Then
            If Now.Subtract(timeCheckForFrag).TotalMilliseconds > 500 Then
                bCheckForFrag = False
                Dim wantedLevel As Short = myNative.getWantedLevel()

                For Each p As Ped In possibleDeadPedsList
                    Try
                        If Not Exists(p) OrElse p.Health < 0 Then
                            If targetsKilled < 100 Then targetsKilled += 1
                            screenFragEffect = 100
                            Exit For
                        End If
                    Catch
                    End Try
                Next

                ' Kills raise the wanted level step by step: 10 kills give 3 stars, 20 give 4, 45
                ' give 5 and 60 give 6, each only when the current level is lower. Only the first
                ' matching branch runs, so at level 2 with 25 kills the level becomes 3 now and 4
                ' on a later frag check.
                If wantedLevel < 3 AndAlso targetsKilled >= 10 Then
                    myNative.changeWantedLevel(3, True)
                ElseIf wantedLevel < 4 AndAlso targetsKilled >= 20 Then
                    myNative.changeWantedLevel(4, True)
                ElseIf wantedLevel < 5 AndAlso targetsKilled >= 45 Then
                    myNative.changeWantedLevel(5, True)
                ElseIf wantedLevel < 6 AndAlso targetsKilled >= 60 Then
                    myNative.changeWantedLevel(6, True)
                End If
            End If
        End If

        ' The flash fades over nine ticks, drawn full screen at alpha 90, 80 and so on down to 10;
        ' at 0 nothing is drawn.
        If screenFragEffect > 0 Then
            screenFragEffect -= 10

            If screenFragEffect > 0 Then
                Native.Function.Call("DRAW_RECT", 0.5, 0.5, 1.0, 1.0, 255, 255, 255, CInt(screenFragEffect))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Every 1.5 s it moves and releases tanks that neither list tracks, that are more than 7 units
    ''' from the player and that no player drives. It also removes every loose cannon or turret
    ''' prop; props still attached to a tank are kept.
    ''' </summary>
    Private Sub clearTankObjectsTick()
        If Now.Subtract(timeCleanTankObjects).TotalMilliseconds > 1500 Then
            timeCleanTankObjects = Now
            Dim driver As Ped = Nothing

            Try
                For Each v As Vehicle In World.GetAllVehicles(tankModel)
                    If Exists(v) AndAlso Not Exists(findTank(v, idleTankList)) AndAlso Not Exists(findTank(v, attackingTanks)) AndAlso v.Position.DistanceTo(Player.Character.Position) > 7 Then
                        driver = v.GetPedOnSeat(VehicleSeat.Driver)

                        If Not (Exists(driver) AndAlso Exists(driver.GetControllingPlayer)) Then
                            ' Moved to within 100 units of the world origin before release.
                            v.Position = Vector3.Zero.Around(100)
                            myNative.NoLongerNeededSafely(v)
                        End If
                    End If
                Next

                For Each o As GTA.Object In World.GetAllObjects(cannonModel)
                    If Exists(o) AndAlso Not o.isAttachedSomewhere Then
                        o.Position = Vector3.Zero.Around(100)
                        myNative.NoLongerNeededSafely(o)
                    End If
                Next

                For Each o As GTA.Object In World.GetAllObjects(turretModel)
                    If Exists(o) AndAlso Not o.isAttachedSomewhere Then
                        o.Position = Vector3.Zero.Around(100)
                        myNative.NoLongerNeededSafely(o)
                    End If
                Next
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads the follow-vehicle camera submode and reports 5 whenever a cinematic camera exists. If
    ''' the native call throws, it returns -1.
    ''' </summary>
    Private Function getCamSubMode() As Short
        Try
            Dim subMode As New GTA.Native.Pointer(GetType(Integer))
            Native.Function.Call("GET_FOLLOW_VEHICLE_CAM_SUBMODE", subMode)

            If subMode.Value <> 5 Then
                Dim cinematicCam As New GTA.Native.Pointer(GetType(Camera))
                Native.Function.Call("GET_CINEMATIC_CAM", cinematicCam)
                If cinematicCam.Value IsNot Nothing Then subMode.SetValue(5)
            End If

            Return CShort(subMode.Value)
        Catch
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Polled every 500 ms instead of every tick.
    ''' </summary>
    Private Sub checkCamSubModeTick()
        If Now.Subtract(timerCheckCamSubMode).TotalMilliseconds > 500 Then
            timerCheckCamSubMode = Now
            cameraSubMode = getCamSubMode()
        End If
    End Sub

    ''' <summary>
    ''' Runs while the player is in a tank. Every 20 s at 3 stars or more, it drops dead or missing
    ''' entries and tops the list up to two living m_y_swat peds, each stripped of weapons and given
    ''' a rocket launcher with 100 rounds.
    ''' </summary>
    Private Sub spawnCopsWithRPGTick()
        If Now.Subtract(timeSpawnCopsWithRPG).TotalMilliseconds > 20000 Then
            timeSpawnCopsWithRPG = Now

            If myNative.getWantedLevel() < 3 Then Exit Sub

            ' Runs backwards so that RemoveAt doesn't shift entries still to be visited; an entry
            ' that throws is removed too.
            For i As Short = copsWithRPGList.Count - 1 To 0 Step -1
                Try
                    If Not (Exists(copsWithRPGList(i)) AndAlso copsWithRPGList(i).Health >= 0) Then copsWithRPGList.RemoveAt(i)
                Catch
                    copsWithRPGList.RemoveAt(i)
                End Try
            Next

            If copsWithRPGList.Count < 2 Then
                For Each p As Ped In World.GetAllPeds("m_y_swat")
                    Try
                        If Exists(p) AndAlso p.Health > 0 AndAlso Not copsWithRPGList.Contains(p) Then
                            copsWithRPGList.Add(p)
                            p.Weapons.RemoveAll()
                            p.Weapons.RocketLauncher.Ammo = 100
                            p.Weapons.RocketLauncher.Select()

                            If copsWithRPGList.Count > 1 Then Exit For
                        End If
                    Catch
                    End Try
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Main loop every 10 ms. Order matters: idle tanks take damage first, except the one the
    ''' player drives, then come spawning and cleanup, player-tank takeover or release, the in-tank
    ''' controls, the player's shell, the hunters and finally the wanted level.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs)
        If Not bModOK Then Exit Sub

        taxiBugFixTick()
        If bTaxiBugFixOnly Then Exit Sub

        For idx As Short = idleTankList.Count - 1 To 0 Step -1
            ' Runs backwards because damageTick can reach checkDamage, which removes the entry
            ' being processed.
            If Not playerTank.bReadyForUse OrElse idleTankList(idx).tank <> playerTank.tank Then idleTankList(idx).damageTick()
        Next

        autoSpawnTick()
        checkCamSubModeTick()
        clearTankObjectsTick()

        Dim playerVeh As Vehicle = Player.Character.CurrentVehicle
        Dim health As Integer = Player.Character.Health

        ' Respawn (dead last tick, alive now) or arrest lifts the player's proofs and zeros the
        ' kill count and the held wanted level.
        If (Not bWasAlive AndAlso health > 0) OrElse Native.Function.Call(Of Boolean)("HAS_CHAR_BEEN_ARRESTED", Player.Character) Then
            Player.Character.MakeProofTo(False, False, False, False, False)
            targetsKilled = 0
            KeepWantedLevelValue = 0
        End If

        bWasAlive = health > 0

        ' The player counts as in a tank when alive, in a drivable tank model and within 3 units
        ' of it.
        If Exists(playerVeh) AndAlso playerVeh.Model.Hash = tankModel.Hash AndAlso bWasAlive AndAlso Native.Function.Call(Of Boolean)("is_veh_driveable", playerVeh) AndAlso playerVeh.Position.DistanceTo(Player.Character.Position) < 3 Then
            If Not playerTank.bReadyForUse Then
                Dim driver As Ped = playerVeh.GetPedOnSeat(VehicleSeat.Driver)
                ' The player in the driver's seat doesn't block takeover, but any other driver
                ' does.
                If driver = Player.Character Then driver = Nothing

                If Not Exists(driver) Then
                    bStartDamageSound = True
                    lastOwnedTank = playerVeh
                    playerTank.tank = playerVeh
                    playerTank.initialize()
                    playerTank.bPlayerTank = True
                    ' Marks that the player's settings must be undone on leaving the tank.
                    bResetPlayerProofs = True
                    Player.Character.Task.WarpIntoVehicle(playerVeh, VehicleSeat.Driver)
                    Player.Character.MakeProofTo(True, False, False, False, False)
                    Player.Character.WillFlyThroughWindscreen = False
                    Player.Character.CanBeDraggedOutOfVehicle = False
                    playerTank.bReadyForUse = True
                End If
            End If
        Else
            ' Leaving drops the prop and shell references without deleting anything. The props
            ' stay attached, so checkObjects finds them again on re-entry, and a new TRocket can
            ' reclaim the attached rocket.
            playerTank.bReadyForUse = False
            playerTank.turret = Nothing
            playerTank.cannon = Nothing
            playerTank.bPlayerTank = False

            If Exists(playerTank.cannonBall) Then
                If Exists(playerTank.cannonBall.rocket) Then playerTank.cannonBall.rocket = Nothing
                playerTank.cannonBall = Nothing
            End If

            ' Runs once per exit. It undoes the player settings, flags a nearby save point, gives
            ' the RPG cops rifles again and hands the tank to idleTankList so it keeps scripted
            ' damage.
            If bResetPlayerProofs Then
                bResetPlayerProofs = False
                Player.Character.MakeProofTo(False, False, False, False, False)
                Player.Character.WillFlyThroughWindscreen = True
                Player.Character.CanBeDraggedOutOfVehicle = True
                saveTank()

                For Each cop As Ped In copsWithRPGList
                    Try
                        If Exists(cop) AndAlso cop.Health > 0 Then
                            cop.Weapons.RemoveAll()
                            cop.Weapons.AssaultRifle_M4.Ammo = 100
                            cop.Weapons.AssaultRifle_M4.Select()
                        End If
                    Catch
                    End Try
                Next

                copsWithRPGList.Clear()

                If Player.Character.Health > 0 AndAlso Not Exists(findTank(playerTank.tank, idleTankList)) Then
                    Dim t As New TTank
                    t.tank = playerTank.tank
                    t.initialize()
                    idleTankList.Add(t)
                ElseIf Player.Character.Health > 0 Then
                    ' A tank already tracked takes the damage it got while driven.
                    findTank(playerTank.tank, idleTankList).initialize()
                End If
            End If
        End If

        ' The in-tank controls run only while the tank and all of its props and shell are ready.
        If Exists(playerTank) AndAlso Exists(playerTank.tank) AndAlso playerTank.bReadyForUse AndAlso playerTank.checkObjects() Then
            If Player.Character.isSittingInVehicle() Then
                bMoveForwardDown = Game.isGameKeyPressed(GameKey.MoveForward)
                bMoveBackwardDown = Game.isGameKeyPressed(GameKey.MoveBackward)
                spawnCopsWithRPGTick()

                If Game.isGameKeyPressed(GameKey.Attack) Then
                    ' Holding attack plays sit_pass from 90% through, started only when it isn't
                    ' already playing.
                    If Not Player.Character.Animation.isPlaying(animSetShoot, "sit_pass") Then
                        myNative.securePlayAnim(Player.Character, animSetShoot, "sit_pass", 8, AnimationFlags.None)
                        myNative.setAnimPercent(Player.Character, animSetShoot.Name, "sit_pass", 0.9)
                    End If
                End If

                ' A tank whose health reaches zero this tick skips cameras and firing until the
                ' next tick.
                If Not playerTank.damageTick() Then Exit Sub

                Dim bAiming As Boolean = Game.isGameKeyPressed(GameKey.Aim)
                Dim camRot As Vector3 = myNative.game_camera().Rotation
                Dim bUsingController As Boolean = myControl.usingController()

                ' Submode 4 uses a script camera attached 8.5 behind and 2.5 above the turret. It
                ' is set up over three ticks (create, then attach and activate, then steer), and
                ' it copies the hull's roll and adds the hull's pitch to the player-driven angles.
                If cameraSubMode = 4 Then
                    If Not Exists(camAux) Then
                        camAux = New Camera()
                    ElseIf Not camAux.isActive Then
                        camAux.FOV = 50
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, False)
                        Native.Function.Call("ATTACH_CAM_TO_OBJECT", camAux, playerTank.turret)
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, 0, -8.5, 2.5)
                        internalCamRot = playerTank.tank.Rotation
                        camAux.Activate()
                    Else
                        Dim rot As Vector3 = internalCamRot
                        rot.X += playerTank.tank.Rotation.X
                        rot.Y = playerTank.tank.Rotation.Y
                        camAux.Rotation = rot

                        ' Stick values scale by -0.01 for yaw and -0.008 for pitch, and mouse
                        ' pixels by -0.1 and -0.08.
                        If bUsingController Then
                            myControl.UpdateAnalogueSticksData(0)
                            internalCamRot.Z = internalCamRot.Z + myControl.rightStick_x.Value * -0.01
                            internalCamRot.X = internalCamRot.X + myControl.rightStick_y.Value * -0.008
                        Else
                            internalCamRot.Z = internalCamRot.Z + Game.Mouse.MovementPixel.X * -0.1
                            internalCamRot.X = internalCamRot.X + Game.Mouse.MovementPixel.Y * -0.08
                        End If
                    End If
                ElseIf Not bAiming AndAlso cameraSubMode <> 4 AndAlso cameraSubMode <> 5 AndAlso camRot.X > 0 Then
                    If Not Exists(camAux) Then
                        camAux = New Camera()
                    ElseIf Not camAux.isActive Then
                        camAux.FOV = 50
                        Native.Function.Call("ATTACH_CAM_TO_OBJECT", camAux, playerTank.turret)
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, 0, myNative.game_camera().Position.DistanceTo(playerTank.tank.Position) * -0.9, 1.0)
                        Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, True)
                        camAux.Activate()
                    Else
                        camAux.Rotation = camRot
                    End If
                Else
                    If Exists(camAux) AndAlso camAux.isActive Then camAux.Deactivate()
                End If

                playerTank.moveTracksTick()
                checkDeadPedsTick()
                speedHelperTick()
                damageAlarmTick()
                playerTank.smashCarsTick()
                playerTank.tank.MakeProofTo(True, True, True, True, True)
                soundIdleTick()

                ' The crosshair shows only when not aiming and outside submode 5, and the turret
                ' then follows the crosshair point. In submode 5 it points 50 units ahead and 3
                ' down; while aiming elsewhere the turret holds still.
                If Not bAiming AndAlso cameraSubMode <> 5 Then
                    crossHairTick(playerTank.tank)
                Else
                    crossHairVisible = False
                End If

                If cameraSubMode <> 5 Then
                    If Not bAiming Then playerTank.aimAt(aimingPos)
                Else
                    playerTank.aimAt(playerTank.tank.Position + playerTank.tank.Direction * 50 + Vector3.WorldDown * 3)
                End If

                ' Standing still, a turret yaw lag over 0.05 rad pushes the hull sideways and down
                ' at a point just ahead of centre, scaled by the lag and clamped to ±1. Once the
                ' lag falls back, one more push repeats the last turnEffect.
                If Not bAiming AndAlso cameraSubMode <> 4 AndAlso cameraSubMode <> 5 AndAlso playerTank.tank.Speed < 1 Then
                    Dim angle As Double = Game.CurrentCamera.Rotation.Z - playerTank.tank.Rotation.Z
                    Dim refAngle As Double = Helper.DegreeToRadian(angle) - playerTank.turretAttach.Z

                    If Math.Abs(refAngle) > 0.05 Then
                        turnEffect = refAngle
                        If turnEffect > 1 Then turnEffect = 1
                        If turnEffect < -1 Then turnEffect = -1
                        bStopTurnEffect = True
                        playerVeh.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldEast * 5 * CSng(turnEffect) + Vector3.WorldDown * 5 * CSng(turnEffect))
                    ElseIf bStopTurnEffect Then
                        bStopTurnEffect = False
                        playerVeh.ApplyForceRelative(Vector3.RelativeFront / 30, Vector3.WorldEast * 5 * CSng(turnEffect) + Vector3.WorldDown * 5 * CSng(turnEffect))
                    End If
                End If

                ' Rebuilds the shell whenever it or its rocket is gone.
                If Not (Exists(playerTank.cannonBall) AndAlso Exists(playerTank.cannonBall.rocket)) Then playerTank.cannonBall = New TRocket(playerTank.cannon, playerTank.tank, Vector3.RelativeFront * 5)

                If Exists(playerTank.cannonBall) Then
                    playerTank.cannonBall.bPlayerRocket = True

                    ' The keyboard uses hkShoot and the controller uses the configured button,
                    ' chosen by which input is active.
                    If (Not bUsingController AndAlso Game.isKeyPressed(hkShoot)) OrElse (bUsingController AndAlso myControl.isButtonDown(hkShootXBoxControl, 0)) Then
                        ' Submode 5 fires at a point 50 ahead of the tank; otherwise the shot goes
                        ' at the crosshair point, measured from a spot 2 ahead of and 2 above the
                        ' cannon.
                        If cameraSubMode = 5 Then aimingPos = playerTank.tank.Position + playerTank.tank.Direction * 50

                        Dim shootDir As Vector3 = Vector3.Normalize(aimingPos - playerTank.cannon.GetOffsetPosition(Vector3.RelativeFront * 2 + Vector3.RelativeTop * 2))

                        If playerTank.shoot(shootDir) Then
                            Native.Function.Call("SET_CAM_SHAKE", Game.CurrentCamera, 1, 100)
                            Native.Function.Call("CAM_PROCESS", Game.CurrentCamera)
                        End If
                    End If
                End If
            Else
                crossHairVisible = False
                If Exists(camAux) AndAlso camAux.isActive Then camAux.Deactivate()
            End If
        Else
            crossHairVisible = False
            If Exists(camAux) AndAlso camAux.isActive Then camAux.Deactivate()
        End If

        If Exists(playerTank) AndAlso Exists(playerTank.cannonBall) Then playerTank.cannonBall.tick()

        ' Runs backwards because a hunter's teardown removes it from attackingTankList.
        For idx As Short = attackingTankList.Count - 1 To 0 Step -1
            attackingTankList(idx).tick()
        Next

        checkWantedLevelTick(playerVeh)
    End Sub

    Private Sub msgDebug(ByVal sMsg As String, ByVal time As Short)
        If bDebugOn Then msgEx(sMsg, time)
    End Sub

    ''' <summary>
    ''' Picks the farthest cop in a vehicle within 400 units. If none is at least 200 away it
    ''' returns Vector3.Zero, which createEnemyTank replaces with a street point near the player.
    ''' With cops at 150 and 320, the spawn is one unit above the one at 320.
    ''' </summary>
    Private Function findBestTankPos() As Vector3
        Try
            Dim distance As Double = 0
            Dim maxDistance As Double = 0
            Dim bestPed As Ped = Nothing

            For Each p As Ped In World.GetPeds(Player.Character.Position, 400)
                If Exists(p) AndAlso p <> Player.Character AndAlso p.PedType = PedType.Cop AndAlso Exists(p.CurrentVehicle) Then
                    distance = p.Position.DistanceTo(Player.Character.Position)

                    If distance > maxDistance Then
                        maxDistance = distance
                        bestPed = p
                    End If
                End If
            Next

            If maxDistance < 200 Then bestPed = Nothing
            If Exists(bestPed) Then Return bestPed.Position + Vector3.WorldUp
        Catch
        End Try

        Return Vector3.Zero
    End Function

    ''' <summary>
    ''' Every 2 s. In a tank, 1 or 2 stars are raised to 3, the highest level is remembered, and
    ''' enemy tanks come from 4 stars up to two at a time. Otherwise tanks come from 5 stars, one at
    ''' a time.
    ''' </summary>
    Private Sub checkWantedLevelTick(ByVal playerVeh As Vehicle)
        If Now.Subtract(timeCheckWantedLevel).TotalMilliseconds > 2000 Then
            timeCheckWantedLevel = Now
            Dim pos As Vector3
            Dim wantedLevel As Short = myNative.getWantedLevel()

            If Exists(playerTank) AndAlso playerTank.bReadyForUse Then
                If wantedLevel > 0 AndAlso wantedLevel < 3 Then
                    myNative.changeWantedLevel(3, True)
                    wantedLevel = 3
                End If

                If wantedLevel > KeepWantedLevelValue Then KeepWantedLevelValue = wantedLevel

                If wantedLevel >= starsToSendTankWhenPlayerInTank Then
                    If attackingTankList.Count < maxEnemyTankVsPlayerOnTank Then
                        pos = findBestTankPos()
                        createEnemyTank(pos, False)
                    End If
                End If
            Else
                If wantedLevel >= starsToSendTankPlayerNotInTank Then
                    If attackingTankList.Count < maxEnemyTankVsPlayer Then
                        pos = findBestTankPos()
                        createEnemyTank(pos, False)
                    End If
                End If
            End If

            ' Example: after reaching 5 stars in a tank, a level that falls to 2, or even to 0, is
            ' put back to 5 at each check while the player stays in the tank.
            If Exists(playerTank) AndAlso playerTank.bReadyForUse AndAlso KeepWantedLevelValue > 0 AndAlso wantedLevel < KeepWantedLevelValue Then myNative.changeWantedLevel(KeepWantedLevelValue, True)
        End If
    End Sub

    ''' <summary>
    ''' Loops the idle sound by alternating the two players of TSmoothSoundChange. When the current
    ''' one hasn't started or has passed 3000, the other takes over, from 0 on a fresh start or from
    ''' 286 otherwise.
    ''' </summary>
    Private Sub soundIdleTick()
        If Now.Subtract(timeCheckIdleSound).TotalMilliseconds > 50 Then
            timeCheckIdleSound = Now
            Dim position As Double = soundIdle.actualPlayer.getPosition()

            If position = 0 OrElse position > 3000 Then
                soundIdle.switchPlayer()

                If position = 0 Then
                    soundIdle.actualPlayer.seek(0)
                Else
                    soundIdle.actualPlayer.seek(286)
                End If

                soundIdle.actualPlayer.play(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving a tank within 10 units of a hideout flags that point and saves the flag to settings,
    ''' so checkSavePointTick restores a tank there later, across sessions too.
    ''' </summary>
    Private Sub saveTank()
        If Exists(lastOwnedTank) Then
            For Each sp As TSavePoint In savePointList
                If sp.pos.DistanceTo(lastOwnedTank.Position) < 10 Then
                    sp.createTank = True
                    Settings.SetValue("createTank", "savedTank_" & savePointList.IndexOf(sp), "1")
                    Settings.Save()
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every 2 s through autoSpawnTick. It ensures each hideout's checkpoint and blips, shows the
    ''' hideout blip only while the player is in a tank, and adopts or recreates the saved tank at
    ''' flagged points within 200 units.
    ''' </summary>
    Private Sub checkSavePointTick()
        Dim playerVeh As Vehicle = Player.Character.CurrentVehicle

        For Each sp As TSavePoint In savePointList
            If Not Exists(sp.cp) Then sp.cp = New Checkpoint(sp.pos.ToGround() + Vector3.WorldDown * 2, Color.FromArgb(255, 255, 255, 255), 3)

            If Not Exists(sp.b) Then
                sp.b = myNative.attachBlipToCoord(sp.pos)

                If Exists(sp.b) Then
                    sp.b.Color = 8
                    sp.b.Name = "Tank hideout"
                    sp.b.Display = BlipDisplay.ArrowAndMap
                    sp.b.Scale = 0.5
                End If
            End If

            ' The saved-tank blip appears only once the point is flagged.
            If Not Exists(sp.blipTankSaved) AndAlso sp.createTank Then
                sp.blipTankSaved = myNative.attachBlipToCoord(sp.pos)

                If Exists(sp.blipTankSaved) Then
                    sp.blipTankSaved.Color = 0
                    sp.blipTankSaved.Name = "Saved tank"
                    sp.blipTankSaved.Display = BlipDisplay.ArrowAndMap
                    sp.blipTankSaved.Scale = 0.6
                End If
            End If

            If Exists(sp.b) Then
                If Exists(playerVeh) AndAlso playerVeh.Model.Hash = tankModel.Hash Then
                    sp.b.Display = BlipDisplay.ArrowAndMap
                Else
                    sp.b.Display = BlipDisplay.Hidden
                End If
            End If

            ' timeWaitRecreateTank resets only when a tank is created, so finding an existing tank
            ' repeats this block on every check, while a created one waits 5 minutes.
            If sp.createTank AndAlso Now.Subtract(sp.timeWaitRecreateTank).TotalMinutes > 5 AndAlso sp.pos.DistanceTo2D(Player.Character.Position) < 200 Then
                Dim bCreated As Boolean = False

                For Each v As Vehicle In World.GetVehicles(sp.pos, 10, tankModel)
                    If Exists(v) Then
                        If Native.Function.Call(Of Boolean)("is_veh_driveable", v) Then
                            sp.savedTank = v
                            Exit For
                        End If

                        myNative.NoLongerNeededSafely(v)
                    End If
                Next

                If Not Exists(sp.savedTank) Then
                    sp.savedTank = World.CreateVehicle(tankModel, sp.pos)
                    bCreated = True
                End If

                ' Only freshly created tanks get heading, grounding and damage settings here;
                ' initialize below adds the rest when the tank is first tracked.
                If bCreated AndAlso Exists(sp.savedTank) Then
                    sp.savedTank.CanBeVisiblyDamaged = False
                    sp.savedTank.CanTiresBurst = False
                    Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", sp.savedTank, 1, True)
                    Native.Function.Call("SET_CAR_STRONG", sp.savedTank, 1)
                    sp.savedTank.Heading = sp.heading
                    sp.savedTank.PlaceOnGroundProperly()
                    sp.timeWaitRecreateTank = Now
                End If

                If Exists(sp.savedTank) AndAlso Not Exists(findTank(sp.savedTank, idleTankList)) Then
                    Dim t As New TTank
                    t.tank = sp.savedTank
                    t.initialize()
                    idleTankList.Add(t)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' After one critical hit, the alarm replays near its end, or on the first tick after takeover
    ''' through bStartDamageSound. After two or more it restarts whenever it passes position 180, so
    ''' it repeats sooner.
    ''' </summary>
    Private Sub damageAlarmTick()
        If playerTank.criticalHitCount > 0 Then
            Dim position As Double = soundDamageAlert.getPosition()

            If playerTank.criticalHitCount > 1 Then
                If position > 180 Then soundDamageAlert.play(True)
            Else
                If bStartDamageSound OrElse position > soundDamageAlert.lenght - 10 Then soundDamageAlert.play(True)
            End If

            bStartDamageSound = False
        End If
    End Sub

    ''' <summary>
    ''' Below speed 5, a held move key pushes along or against the hull with a force that grows
    ''' 0.001 per tick up to 1; with no key held it resets. At speed 5 or more the amount is kept.
    ''' After 500 ticks (about 5 s) the push is 0.5.
    ''' </summary>
    Private Sub speedHelperTick()
        If playerTank.tank.Speed < 5 Then
            If bMoveForwardDown Then
                playerTank.tank.ApplyForce(playerTank.tank.Direction * CSng(speedHelperAmount))
                If speedHelperAmount < 1 Then speedHelperAmount += 0.001
            ElseIf bMoveBackwardDown Then
                playerTank.tank.ApplyForce(playerTank.tank.Direction * -1 * CSng(speedHelperAmount))
                If speedHelperAmount < 1 Then speedHelperAmount += 0.001
            Else
                speedHelperAmount = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts or stops a compressor sound on the player tank, getting a sound ID once and reusing
    ''' it afterwards.
    ''' </summary>
    Private Sub playTurnSound(ByVal bStop As Boolean)
        If bStop Then
            If turnSoundPlaying Then
                turnSoundPlaying = False
                If turnSoundID > -1 Then myNative.stopSound(turnSoundID)
            End If
        Else
            If Not turnSoundPlaying Then
                If turnSoundID = -1 Then turnSoundID = myNative.getSoundID()

                If turnSoundID > -1 Then
                    myNative.playSoundFromVehicle("industrial_compressor_4_mt_po", playerTank.tank, turnSoundID)
                    turnSoundPlaying = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' The aim point lies 30 along the camera direction from a point 10 above the tank. Its screen
    ''' position eases a quarter of the way per tick: from x 0.40 toward 0.60 it reaches 0.45, then
    ''' 0.4875.
    ''' </summary>
    Private Sub crossHairTick(ByVal car As Vehicle)
        aimingPos = playerTank.tank.GetOffsetPosition(Vector3.RelativeTop * 10) + Game.CurrentCamera.Direction * 30
        crossHairVisible = cameraSubMode <> 5

        Dim screenPos As Vector2 = myNative.CoordToScreen(aimingPos)
        crossHairPos2D.X = crossHairPos2D.X + (screenPos.X - crossHairPos2D.X) * 0.25
        crossHairPos2D.Y = crossHairPos2D.Y + (screenPos.Y - crossHairPos2D.Y) * 0.25
    End Sub

    ''' <summary>
    ''' "enemytank [n]" forces n tanks at ground points about 100 units around the player, bypassing
    ''' the 30 s wait.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal e As ConsoleEventArgs)
        If Not bModOK Then Exit Sub
        If bTaxiBugFixOnly Then Exit Sub

        If e.Command = "enemytank" Then
            Game.Console.Print("Creating enemy tank")
            Dim count As Short = 1

            If e.ParameterCount > 0 Then
                ' The last parameter is taken as the count; if it doesn't parse as a Short, one
                ' tank is made.
                If Not Short.TryParse(e.Parameter(e.ParameterCount - 1), count) Then count = 1
            End If

            For i As Short = 1 To count
                createEnemyTank(World.GetGroundPosition(Player.Character.Position.Around(100), GroundType.NextAboveCurrent), True)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Waits at least time ms in 10 ms Wait steps, which let the script host keep running.
    ''' </summary>
    Private Sub waitEx(ByVal time As Short)
        Dim start As Date = Now

        Do While Now.Subtract(start).TotalMilliseconds < time
            Wait(10)
        Loop
    End Sub

    ''' <summary>
    ''' The crosshair is 125 layout units on both sides, scaled by height_Coef for each, so it stays
    ''' square on wide screens.
    ''' </summary>
    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        DisplayMessage.Tick(e)

        If crossHairVisible Then
            If bUseTextures Then
                e.Graphics.DrawSprite(texCrosshair, crossHairPos2D.X, crossHairPos2D.Y, CSng(125 * height_Coef), CSng(125 * height_Coef), 0)
            Else
                e.Graphics.DrawRectangle(crossHairPos2D.X, crossHairPos2D.Y, 2, 2, Color.White)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a translucent black band, then the text twice: a black copy 2 units down and right as
    ''' a shadow and a light grey copy on top. All positions are scaled from 1680×1050 layout units.
    ''' </summary>
    Public Shared Sub drawTextWithEffect(ByVal e As GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double)
        e.Graphics.DrawRectangle(CSng(840 * width_Coef), CSng((y + 11) * height_Coef), CSng(1680 * width_Coef), CSng(29 * height_Coef), Color.FromArgb(100, 0, 0, 0))
        e.Graphics.DrawText(text, CSng((x + 2) * width_Coef), CSng((y + 2) * height_Coef), Color.Black)
        e.Graphics.DrawText(text, CSng(x * width_Coef), CSng(y * height_Coef), Color.FromArgb(255, 200, 200, 200))
    End Sub

    ''' <summary>
    ''' Uniform pick; Next excludes its upper bound, so every index can come up. The list must be
    ''' filled first, which taxiBugFixTick does.
    ''' </summary>
    Private Function pickACarModel() As Model
        Return randomCarModelList(TRandom.Next(0, randomCarModelList.Count))
    End Function

    Private Function pickADriverModel() As Model
        Return randomDriverModelList(TRandom.Next(0, randomDriverModelList.Count))
    End Function

    Private Sub taxiBugFixTick()
        If bUseTaxiBugFix AndAlso bTaxiBugFixOnly AndAlso Now.Subtract(timeCheckTaxiBugFix).TotalMilliseconds > 1000 Then
            timeCheckTaxiBugFix = Now

            Try
                Dim playerVeh As Vehicle = Player.Character.CurrentVehicle

                If Exists(playerVeh) AndAlso playerVeh.Model.Hash = tankModel.Hash Then
                    For i As Short = clearListItems.Count - 1 To 0 Step -1
                        Try
                            If Now.Subtract(clearListItems(i).timeAlive).TotalMilliseconds > 15000 OrElse Not Exists(clearListItems(i).car) OrElse (clearListItems(i).car.Position.DistanceTo2D(Player.Character.Position) > 100 AndAlso Not clearListItems(i).car.isOnScreen) Then
                                If Exists(clearListItems(i).car) AndAlso Not Exists(clearListItems(i).car.GetPedOnSeat(VehicleSeat.Driver)) Then
                                    Try
                                        clearListItems(i).car.Position = Vector3.Zero.Around(TRandom.Next(50, 175))
                                    Catch
                                    End Try
                                End If

                                myNative.NoLongerNeededSafely(clearListItems(i).car)
                                myNative.NoLongerNeededSafely(clearListItems(i).driver)
                                clearListItems.RemoveAt(i)
                            Else
                                If Not Exists(clearListItems(i).car.GetPedOnSeat(VehicleSeat.Driver)) Then
                                    If Exists(clearListItems(i).driver) Then
                                        clearListItems(i).driver.Task.ClearAll()
                                        clearListItems(i).driver.Task.WarpIntoVehicle(clearListItems(i).car, VehicleSeat.Driver)
                                        clearListItems(i).reTast = True
                                    Else
                                        Try
                                            clearListItems(i).car.Position = Vector3.Zero.Around(TRandom.Next(50, 175))
                                        Catch
                                        End Try
                                    End If

                                    myNative.NoLongerNeededSafely(clearListItems(i).car)
                                ElseIf clearListItems(i).reTast Then
                                    clearListItems(i).reTast = False
                                    clearListItems(i).driver.Task.CruiseWithVehicle(clearListItems(i).car, 20, True)
                                End If
                            End If
                        Catch
                        End Try
                    Next

                    ' Model lists are filled once, on the first pass that reaches this point.
                    Try
                        If randomCarModelList.Count = 0 Then
                            randomCarModelList.Add(New Model("admiral"))
                            randomCarModelList.Add(New Model("blista"))
                            randomCarModelList.Add(New Model("bobcat"))
                            randomCarModelList.Add(New Model("buccaneer"))
                            randomCarModelList.Add(New Model("burrito2"))
                            randomCarModelList.Add(New Model("vigero"))
                            randomCarModelList.Add(New Model("vincent"))
                            randomCarModelList.Add(New Model("virgo"))
                            randomCarModelList.Add(New Model("washington"))
                            randomCarModelList.Add(New Model("willard"))
                            randomCarModelList.Add(New Model("sultan"))
                            randomCarModelList.Add(New Model("stratum"))
                            randomCarModelList.Add(New Model("stalion"))
                            randomCarModelList.Add(New Model("solair"))
                            randomCarModelList.Add(New Model("schafter"))
                            randomCarModelList.Add(New Model("sabre"))
                            randomCarModelList.Add(New Model("sabregt"))
                            randomCarModelList.Add(New Model("ruiner"))
                            randomCarModelList.Add(New Model("rebla"))
                            randomCarModelList.Add(New Model("rancher"))
                            randomCarModelList.Add(New Model("primo"))
                        End If

                        If randomDriverModelList.Count = 0 Then
                            randomDriverModelList.Add(New Model("f_m_business_01"))
                            randomDriverModelList.Add(New Model("f_m_business_02"))
                            randomDriverModelList.Add(New Model("f_m_pbusiness"))
                            randomDriverModelList.Add(New Model("f_m_peasteuro_01"))
                            randomDriverModelList.Add(New Model("f_m_pharbron_01"))
                            randomDriverModelList.Add(New Model("f_m_pjersey_01"))
                            randomDriverModelList.Add(New Model("m_m_business_02"))
                            randomDriverModelList.Add(New Model("m_m_business_03"))
                            randomDriverModelList.Add(New Model("m_m_chinatown_01"))
                            randomDriverModelList.Add(New Model("m_m_ee_heavy_01"))
                            randomDriverModelList.Add(New Model("m_m_ee_heavy_02"))
                            randomDriverModelList.Add(New Model("m_m_enforcer"))
                            randomDriverModelList.Add(New Model("m_m_factory_01"))
                            randomDriverModelList.Add(New Model("m_m_fatmob_01"))
                            randomDriverModelList.Add(New Model("m_m_gjam_hi_01"))
                            randomDriverModelList.Add(New Model("m_m_gtri_hi_02"))
                            randomDriverModelList.Add(New Model("m_m_lawyer_01"))
                            randomDriverModelList.Add(New Model("m_m_midtown_01"))
                            randomDriverModelList.Add(New Model("m_m_pbusiness_01"))
                            randomDriverModelList.Add(New Model("m_m_pitalian_01"))
                            randomDriverModelList.Add(New Model("m_m_pmanhat_01"))
                        End If
                    Catch
                    End Try

                    checkTaxiBug(taxiModel_1)
                    checkTaxiBug(taxiModel_2)
                    checkTaxiBug(taxiModel_3)
                End If
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Counts cars of mModel more than 100 units away horizontally within 300 units. From the
    ''' fourth one found onward, each is moved away and released, and a non-taxi car takes its
    ''' position and heading. With six such taxis, the last three found are replaced.
    ''' </summary>
    Private Sub checkTaxiBug(ByVal mModel As Model)
        Dim count As Short = 0
        Dim newDriver As Ped = Nothing
        Dim heading As Double
        Dim pos As Vector3
        Dim newCar As Vehicle = Nothing

        For Each v As Vehicle In World.GetVehicles(Player.Character.Position, 300, mModel)
            Try
                If Exists(v) AndAlso v.Position.DistanceTo2D(Player.Character.Position) > 100 Then
                    count += 1

                    Try
                        If count > 3 Then
                            newCar = Nothing
                            newDriver = Nothing
                            pos = v.Position
                            heading = v.Heading

                            Try
                                v.Position = Vector3.Zero.Around(TRandom.Next(50, 100))
                                myNative.NoLongerNeededSafely(v)
                            Catch
                            End Try

                            For Each item As TClearList In clearListItems
                                If Exists(item.car) AndAlso item.car.Position.DistanceTo2D(Player.Character.Position) > 100 AndAlso Not item.car.isOnScreen AndAlso Native.Function.Call(Of Boolean)("is_veh_driveable", item.car) AndAlso Exists(item.car.GetPedOnSeat(VehicleSeat.Driver)) Then
                                    newCar = item.car
                                    newDriver = item.car.GetPedOnSeat(VehicleSeat.Driver)
                                    item.timeAlive = Now
                                    Exit For
                                End If
                            Next

                            If Not Exists(newCar) Then newCar = World.CreateVehicle(pickACarModel(), Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 50)

                            If Exists(newCar) Then
                                newCar.Position = pos
                                newCar.Heading = heading

                                If Not Exists(newDriver) Then newDriver = World.CreatePed(pickADriverModel(), World.GetNextPositionOnPavement(Game.CurrentCamera.Position - Game.CurrentCamera.Direction * 25))

                                If Exists(newDriver) Then
                                    newDriver.Task.ClearAllImmediately()
                                    ' The sequence warps the driver in, then cruises at 20.
                                    Dim seq As New TaskSequence()
                                    seq.AddTask.WarpIntoVehicle(newCar, VehicleSeat.Driver)
                                    seq.AddTask.CruiseWithVehicle(newCar, 20, True)
                                    newDriver.Task.PerformSequence(seq)
                                    If Not clearListItems.Exists(Function(c) c.car = newCar) Then clearListItems.Add(New TClearList(newCar, newDriver))
                                Else
                                    newCar.Position = Vector3.Zero.Around(100)
                                    myNative.NoLongerNeededSafely(newCar)
                                End If
                            End If
                        End If
                    Catch
                    End Try
                End If
            Catch
            End Try
        Next
    End Sub
End Class
