Imports GTA
Imports Xunit

Public Class WeaponTests
    Inherits HostTest

    ''' <summary>
    ''' Each rocket launch puts this effect text on an object once, so counting it counts launches.
    ''' </summary>
    Private Const RocketLaunch As String = "START_PTFX_ON_OBJ(weap_rocket_player, object#"

    <Fact>
    Public Sub CabinWeaponsFireAndRocketsExplodeAndComeBack()
        StartInHeli()
        ' One tick with the cannon key held fires four bullets.
        Assert.Equal(4, Count(Run("hold ControlKey", "tick", "release ControlKey"), "native FIRE_SINGLE_BULLET("))
        Run("key Q")
        ' After one press of Q, gun 1 is selected; the field holds a Short.
        Assert.Equal(1S, Field("currentGun"))
        Assert.Equal(2, Count(Run("hold NumPad0", "tick", "release NumPad0"), RocketLaunch))

        Dim car As Vehicle = World.CreateVehicle("police", New Vector3(4, 30, 0))
        ' The rocket key fires a pair, and with gun 1 selected the main shoot key fires a single
        ' rocket.
        Dim pair As String = Run("key ShiftKey")
        Assert.Equal(2, Count(pair, RocketLaunch))
        Assert.Equal(1, Count(Run("hold LButton", "tick", "release LButton"), RocketLaunch))
        ' Within 20 ticks a rocket explodes at the car's X of 4, and the car's health drops to 0.
        Dim hit As String = Run("tick 20")
        Assert.Contains("AddExplosion Rocket at X:4 Y:", hit)
        Assert.Equal(0, car.Health)
        ' Eleven ticks later a rocket is attached again at X:4 Y:0 Z:0, so a spent launcher
        ' reloads.
        Assert.Contains(" attached to " & Player.CurrentVehicle.ToString() & " at X:4 Y:0 Z:0", Run("tick 11"))
        ' The rocket from the X -4 side hits nothing and explodes only within the next 180 ticks.
        Dim timeout As String = Run("tick 180")
        Assert.Contains("AddExplosion Rocket at X:-4 Y:", timeout)
    End Sub

    <Fact>
    Public Sub RocketsLockOnlyAfter250AndAChangeOfTargetRestarts()
        Run("tick 60")
        ' The car sits straight ahead and the taxi nearer and off to the side, so moving the car
        ' away leaves the taxi as the target.
        Dim car As Vehicle = World.CreateVehicle("police", New Vector3(0, 80, 2))
        Dim taxi As Vehicle = World.CreateVehicle("taxi", New Vector3(-10, 60, 2))
        Run("console helispawn annihl", "tick 5", "key ShiftKey")
        Dim locked As String = "DrawSprite " & Field("texRocketLocked").ToString()
        ' After the rocket key, 19 ticks still show no lock sprite and the 20th shows it; the
        ' car's full 1000 health shows the early rockets missed.
        Assert.DoesNotContain(locked, Run("tick 19", "draw"))
        Assert.Contains(locked, Run("tick", "draw"))
        Run("tick 60")
        Assert.Equal(1000, car.Health)

        car.Position = New Vector3(200, 80, 2)
        ' Moving the target drops the lock on the next tick, and the new target needs the full 25
        ' ticks again (1 + 24).
        Assert.DoesNotContain(locked, Run("tick", "draw"))
        Assert.Contains(locked, Run("tick 24", "draw"))
        Run("tick", "key ShiftKey")
        Assert.Contains("destroyed " & taxi.ToString(), Run("tick 60"))
    End Sub

    <Fact>
    Public Sub FlaresGoOncePerWindowAndComeBackWhenItEnds()
        StartInHeli()
        ' E launches three flares. A second E inside the window launches none, and no flare comes
        ' back for 199 ticks.
        Assert.Equal(3, Count(Run("key E"), "(weap_rocket_player, object#"))
        Assert.Equal(0, Count(Run("key E", "tick 199"), " attached to "))
        ' The 200th tick reattaches all three flares, and after that E works again.
        Dim back As String = Run("tick")
        Assert.Equal(3, Count(back, "cj_dart_1 attached to " & Player.CurrentVehicle.ToString()))
        Assert.Equal(3, Count(Run("key E"), "(weap_rocket_player, object#"))
    End Sub

    <Fact>
    Public Sub FiringNearPedsAndRocketHitsRaiseTheWantedLevel()
        StartInHeli()
        ' A ped near the line of fire does not raise the wanted level at once, but it reaches 2
        ' within 50 ticks.
        World.CreatePed(New Vector3(3, 10, 0))
        Run("hold ControlKey", "tick", "release ControlKey")
        Assert.Equal(0, Game.LocalPlayer.WantedLevel)
        Run("tick 50")
        Assert.Equal(2, Game.LocalPlayer.WantedLevel)

        World.CreateVehicle("police", New Vector3(4, 30, 0))
        ' Each rocket hit adds 2 to the level set just before it: 0 to 2, 2 to 4, 4 to 6.
        For Each level As Integer In {0, 2, 4}
            Run("wanted " & level, "key ShiftKey", "tick 25")
            Assert.Equal(level + 2, Game.LocalPlayer.WantedLevel)
        Next
    End Sub

    <Fact>
    Public Sub HudShowsOnlyInAConfiguredHeliWithHealthAndWeaponBars()
        ' No sprite is drawn on foot, or in a maverick, which has no configuration.
        Assert.DoesNotContain("DrawSprite", Run("tick 60", "draw"))
        Assert.DoesNotContain("DrawSprite", Run("console helispawn maverick", "tick", "draw"))
        Run("console helispawn annihl", "tick")
        Dim icon As String = "DrawSprite " & Field("texHeliIcon").ToString()
        Dim hud As String = Run("draw")
        ' At full health the icon is untinted and the health bar spans 360 (1468.6 to 1828.6).
        Assert.Contains(icon & " 1657.1 884.6 411.4x138.9 rot 0 argb(255,255,255,255)", hud)
        Assert.Contains("DrawLine 1468.6,964.8 1828.6,964.8 width 11.4", hud)
        Assert.Contains("DrawLine 1468.6,1005.9 1714.3,1005.9 width 11.4", hud)

        ' At engine health 500 the icon's green and blue drop to 127 and the bar falls to 179.3,
        ' about half; one cannon tick trims the weapon bar by 1.2.
        Player.CurrentVehicle.EngineHealth = 500
        hud = Run("hold ControlKey", "tick", "release ControlKey", "draw")
        Assert.Contains(icon & " 1657.1 884.6 411.4x138.9 rot 0 argb(255,255,127,127)", hud)
        Assert.Contains("DrawLine 1468.6,964.8 1647.9,964.8 width 11.4", hud)
        Assert.Contains("DrawLine 1468.6,1005.9 1713.1,1005.9 width 11.4", hud)
        Assert.Contains("DrawLine 1468.6,1005.9 1652.9,1005.9 width 11.4", Run("key ShiftKey", "tick 5", "draw"))
    End Sub

    <Fact>
    Public Sub CannonOverheatsRefusesAndCoolsOnlyWhenSelected()
        StartInHeli()
        ' Holding the cannon for 200 ticks brings CannonUseTime to 200. The next tick fires no
        ' bullet, and the cannon icon turns red at alpha 100.
        Run("hold ControlKey", "tick 200")
        Assert.Equal(200.0, Field("CannonUseTime"))
        Dim refused As String = Run("tick", "release ControlKey", "draw")
        Assert.DoesNotContain("FIRE_SINGLE_BULLET", refused)
        Assert.Contains("DrawSprite " & Field("texCannon").ToString() & " 1794.3 1005.9 114.3x102.9 rot 0 argb(100,255,0,0)", refused)
        ' Eight ticks after release the value has not moved, and two more ticks bring it to 199.
        Run("tick 8")
        Assert.Equal(200.0, Field("CannonUseTime"))
        Run("tick 2")
        Assert.Equal(199.0, Field("CannonUseTime"))
        ' While Q has another gun selected the cannon does not cool. Two more presses return to
        ' the cannon, and one tick then lowers the value by 0.5.
        Run("key Q", "tick 5")
        Assert.Equal(199.0, Field("CannonUseTime"))
        Run("key Q", "key Q", "tick")
        Assert.Equal(198.5, Field("CannonUseTime"))
    End Sub
End Class
