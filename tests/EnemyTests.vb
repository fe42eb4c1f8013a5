Imports System.IO
Imports GTA
Imports Xunit

''' <summary>
''' These tests cover enemy helis that the script tracks while the player is wanted. They read the
''' script's enemy list and each enemy's rockets by reflection.
''' </summary>
Public Class EnemyTests
    Inherits HostTest

    ''' <summary>
    ''' This substring appears once in each rocket launch's printed creation call, so counting it
    ''' counts launches.
    ''' </summary>
    Private Const Launch As String = " cj_rpg_rocket, 0, 0, 0, 0, 0, 0, "

    ''' <summary>The script loads with the player in an annihl and an enemy polmav placed; it is tracked at once (wanted 6).</summary>
    Private Function TrackedEnemy(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal heading As Single, Optional ByVal wanted As Integer = 6) As Vehicle
        ' The polmav is placed with a driver before the player's annihl spawns. After 11 ticks it
        ' is already tracked when wanted is 6; callers can pass a lower level.
        Run("tick 40", "wanted " & wanted, "vehicle polmav " & x & " " & y & " " & z & " " & heading & " driver", "console helispawn annihl", "tick 11")
        Return World.GetAllVehicles().First(Function(v) v.Model.ToString() = "polmav")
    End Function

    Private Function EnemyRockets() As IList
        ' This is the rocket list of the first tracked enemy, so it needs EnemyHeliList to be
        ' non-empty.
        Return DirectCast(Field("rockets", DirectCast(Field("EnemyHeliList"), IList)(0)), IList)
    End Function

    <Fact>
    Public Sub DrivenEnemyHelisNearbyAreTrackedAboveWantedOneAndDroppedAfterDeath()
        ' Four vehicles are placed: a driven polmav 100 away, a driven polmav 400 away, an
        ' undriven polmav and a driven maverick. At wanted 1 none of them gets a blip.
        Run("tick 60", "console helispawn annihl", "tick 5", "vehicle polmav 0 100 20 180 driver", "vehicle polmav 0 400 20 180 driver",
            "vehicle polmav 50 0 20", "vehicle maverick -50 0 20 0 driver", "wanted 1")
        Assert.DoesNotContain("blip on", Run("tick 110"))
        Dim tracked As String = Run("wanted 6", "tick 110")
        ' Index 1 is taken as the first polmav, created after the player's annihl. It is the only
        ' vehicle given a red blip, and its driver is disarmed.
        Dim enemy As Vehicle = World.GetAllVehicles()(1)
        Assert.Equal(1, Count(tracked, " color Red"))
        Assert.Contains("blip on " & enemy.ToString() & " color Red", tracked)
        Assert.Contains("RemoveAll weapons of " & enemy.GetPedOnSeat(VehicleSeat.Driver).ToString(), tracked)
        Assert.Equal(2, Count(tracked, " attached to " & enemy.ToString()))

        ' After the explosion the blip stays for 500 ticks and is deleted on the 501st. The
        ' enemy's 2 rockets go back to idleRockets and the enemy list empties.
        enemy.Explode()
        Assert.DoesNotContain("blip deleted", Run("tick 500"))
        Assert.Contains("blip deleted from " & enemy.ToString(), Run("tick"))
        Assert.Equal(2, DirectCast(Field("idleRockets"), IList).Count)
        Assert.Empty(DirectCast(Field("EnemyHeliList"), IList))
    End Sub

    <Fact>
    Public Sub AnEnemyTakesOnlyIdleRocketObjectsSoReentryKeepsEveryRocketApart()
        Run("tick 60", "vehicle annihl 0 8 0", "enter", "tick 60", "exit", "tick", "wanted 6", "vehicle polmav 0 100 20 180 driver", "tick 110",
            "enter", "tick 60")
        Dim mine As IList = DirectCast(Field("rockets", Field("myHeli")), IList)
        ' Every rocket is reduced to its r field. A shared object would make the distinct count
        ' fall below 10.
        Dim objects = EnemyRockets().Cast(Of Object)().Concat(mine.Cast(Of Object)()).Select(Function(r) Field("r", r))
        Assert.Equal(10, objects.Distinct().Count())
    End Sub

    <Fact>
    Public Sub EnemiesAimCannonsAtThePlayerAndRocketsOnlyWhenAllowed()
        ' At wanted 3 the enemy fires its cannon but never launches a rocket.
        Dim enemy As Vehicle = TrackedEnemy(0, 100, 20, 180, 3)
        Dim cannon As String = "TRIGGER_PTFX_ON_veh(muz_minigun, " & enemy.ToString()
        Dim fire As String = Run("tick 10")
        Assert.Contains(cannon, fire)
        Assert.DoesNotContain(Launch, fire)
        ' Turned to heading 90, the enemy stops firing its cannon. At (0,30,5) it still holds
        ' fire, but it fires again at (0,30,3).
        enemy.Rotation = New Vector3(0, 0, 90)
        Run("tick 30")
        Assert.DoesNotContain(cannon, Run("tick 40"))
        enemy.Position = New Vector3(0, 30, 5)
        enemy.Rotation = New Vector3(0, 0, 180)
        Assert.DoesNotContain(cannon, Run("tick 40"))
        enemy.Position = New Vector3(0, 30, 3)
        Assert.Contains(cannon, Run("tick 10"))

        Dim heli As Vehicle = Player.CurrentVehicle
        enemy.Position = New Vector3(0, 100, 20)
        ' At wanted 6, one rocket is launched and the player's heli is given the printed proof
        ' flags. 90 ticks later its health is 800.
        Dim launched As String = Run("wanted 6", "tick 10")
        Assert.Equal(1, Count(launched, Launch))
        Assert.Contains("MakeProofTo " & heli.ToString() & " False,False,True,False,False", launched)
        Run("tick 90")
        Assert.Equal(800, heli.Health)
        ' No launch comes in the following 150 ticks, but one comes within the 60 after that.
        Assert.Equal(0, Count(Run("tick 150"), Launch))
        Assert.Equal(1, Count(Run("tick 60"), Launch))
    End Sub

    <Fact>
    Public Sub EnemyRocketsAtCarsNeedTheSetting()
        ' HostTest does not copy HeliCombat.ini, so each test writes its own. With the setting at
        ' 0, a player in a car gets cannon fire but no rocket.
        File.WriteAllText("scripts/HeliCombat.ini", "[general]" & vbLf & "EnemyShootRocketOnCar=0" & vbLf)
        Run("tick 40", "wanted 6", "vehicle polmav 0 100 20 180 driver", "vehicle police 0 2 0", "enter")
        Assert.DoesNotContain(Launch, Run("tick 40"))
        Assert.Contains("TRIGGER_PTFX_ON_veh(muz_minigun, ", Run("tick 10"))

        File.WriteAllText("scripts/HeliCombat.ini", "[general]" & vbLf & "EnemyShootRocketOnCar=1" & vbLf)
        ' A new host is used so that the ini written with the setting at 1 is read, and a rocket
        ' is launched within 70 ticks.
        Assert.Contains(Launch, RunOn(New Host(), "tick 70"))
    End Sub

    <Fact>
    Public Sub FlaresDivertAnEnemyRocketOnlyEarlyInTheirWindow()
        File.WriteAllText("scripts/HeliCombat.ini", "[general]" & vbLf & "EnemyTimeWaitShootRocket=1500" & vbLf)
        TrackedEnemy(0, 100, 20, 180)
        ' E releases flares in the same tick as the first launch, so that rocket gets a
        ' targetFlare. The second rocket, launched 150 ticks later, has none.
        Assert.Equal(1, Count(Run("key E", "tick"), Launch))
        Dim first As Object = EnemyRockets()(0)
        Assert.NotNull(Field("targetFlare", first))
        Run("tick 150")
        Dim second As Object = EnemyRockets()(1)
        Assert.True(CBool(Field("launched", second)))
        Assert.Null(Field("targetFlare", second))
    End Sub

    <Fact>
    Public Sub PadButtonsActOncePerDelayAndOnlyWhileConnected()
        StartInHeli()
        ' A pad button acts on the 15th tick it is held, not on the first, as currentGun, camMode
        ' and NVMode show. The fields are Shorts, hence the S suffix.
        Run("pad DPadDown", "tick")
        Assert.Equal(0S, Field("currentGun"))
        Run("tick 14")
        Assert.Equal(0S, Field("currentGun"))
        Run("tick")
        Assert.Equal(1S, Field("currentGun"))
        Run("pad B", "tick 14")
        Assert.Equal(0S, Field("camMode"))
        Run("tick")
        Assert.Equal(1S, Field("camMode"))
        Run("pad RightStick", "tick 15")
        Assert.Equal(2S, Field("NVMode"))
        Assert.Equal(3, Count(Run("pad LeftStick", "tick"), "cj_dart_1, 0, 0, 0"))
        ' Holding A launches 2 rockets on the 14th tick, not on the first 13.
        Assert.Equal(0, Count(Run("pad A", "tick 13"), Launch))
        Assert.Equal(2, Count(Run("tick"), Launch))
        ' "pad" with no buttons keeps the pad connected with nothing held. After switching guns,
        ' holding A gives two launches within 15 ticks and two more on the next tick.
        Run("pad DPadDown", "tick", "pad", "tick 15")
        Assert.Equal(2, Count(Run("pad A", "tick 15"), Launch))
        Assert.Equal(2, Count(Run("tick"), Launch))

        ' camMode is already 1 from pad B, so three presses reach the gunner view. One tick of
        ' full right stick sets yaw to -93, and once the pad is off the stick moves nothing.
        Run("key X", "key X", "key X", "pad", "stick 1 0", "tick")
        Assert.Equal(-93, DirectCast(Field("gunnerRotation"), Vector3).Z)
        Run("pad off", "stick 1 0", "tick 20")
        Assert.Equal(-93, DirectCast(Field("gunnerRotation"), Vector3).Z)
    End Sub
End Class
