Imports System.IO
Imports GTA
Imports Xunit

Public Class CameraTests
    Inherits HostTest

    ''' <summary>
    ''' The field is read through HostTest.Field and unboxed, so the caller gets a copy of the
    ''' script's Vector3, not a live view of it.
    ''' </summary>
    Private Function GunnerRotation() As Vector3
        Return DirectCast(Field("gunnerRotation"), Vector3)
    End Function

    <Fact>
    Public Sub CamerasCycleSkippingDisabledOnesAndGunnerViewsShootThreeBullets()
        Dim ini As String = "Scripts/HeliFiles/Helicopters/heli_annihilator.ini"
        ' This rewrites only HostTest's temporary copy of the ini. The Replace matches only if the
        ' file has "[camera_2]" and "enabled=1" separated by a single LF; otherwise the file is
        ' left unchanged and camera 2 stays enabled.
        File.WriteAllText(ini, File.ReadAllText(ini).Replace("[camera_2]" & vbLf & "enabled=1", "[camera_2]" & vbLf & "enabled=0"))
        StartInHeli()
        Dim weapon As GTA.Object = DirectCast(Field("gunnerWeapon"), GTA.Object)
        Assert.Contains("camera active at X:0 Y:-10 Z:6", Run("key X", "tick"))
        ' With camera 2 disabled, the second press skips it. camMode is compared as 3S because the
        ' field is a Short, and Assert.Equal on boxed values would not match an Integer 3.
        Run("key X")
        Assert.Equal(3S, Field("camMode"))
        Dim gunner As String = Run("key X")
        Assert.Contains(Player.ToString() & " hidden", gunner)
        Assert.Contains(weapon.ToString() & " shown", gunner)
        ' Holding the left button for a single tick must emit exactly three FIRE_SINGLE_BULLET
        ' natives, one ending in each of 25, 20 and 15.
        Dim shot As String = Run("hold LButton", "tick", "release LButton")
        Assert.Equal(3, Count(shot, "native FIRE_SINGLE_BULLET("))
        Assert.Contains(", 25)", shot)
        Assert.Contains(", 20)", shot)
        Assert.Contains(", 15)", shot)
        ' Two more presses move past the remaining views, and the second one wraps camMode back to
        ' 0, which restores the player and the game camera.
        Run("key X")
        Dim back As String = Run("key X", "tick")
        Assert.Equal(0S, Field("camMode"))
        Assert.Contains(Player.ToString() & " shown", back)
        Assert.Contains("camera off, game camera back", back)
    End Sub

    <Fact>
    Public Sub NightVisionMarksWhatIsOnScreenInTheLastCamera()
        ' A police car at (0,40,0) and a ped at (5,30,0) give night vision something on screen.
        ' Four presses still leave no light markers; the fifth press, on the next line, reaches
        ' the last camera.
        Run("tick 60", "vehicle police 0 40 0", "ped 5 30 0", "console helispawn annihl", "tick 5", "key X", "key X", "key X", "key X")
        Assert.DoesNotContain("light#", Run("tick 31"))
        Dim lights As String = Run("key X", "tick 2", "draw")
        Assert.Equal(5, Count(lights, " on at "))
        Assert.Contains("DrawRectangle 960 540 1920x1080 argb(150,0,75,0)", lights)
        ' The first ped that is not the player is removed. A new ped is then spawned at the same
        ' spot, and the count of lights turned on over the next 31 ticks must be 2.
        World.GetAllPeds().First(Function(p) p IsNot Player).Delete()
        Assert.Equal(2, Count(Run("ped 5 30 0", "tick 31"), " on at "))
        ' N switches night vision off: all five lights report off, and both the overlay and the
        ' timecycle modifier disappear. A second N turns five lights back on.
        Dim off As String = Run("key N", "tick 31", "draw")
        Assert.Equal(5, Count(off, " off" & vbLf))
        Assert.DoesNotContain("DrawRectangle", off)
        Assert.DoesNotContain("SET_TIMECYCLE_MODIFIER", off)
        Assert.Equal(5, Count(Run("key N", "tick 31"), " on at "))
        ' Under the TBoGT episode, N moves on to a thermal mode, which sets the death timecycle
        ' modifier and draws a grey overlay instead of a green one.
        Dim thermal As String = Run("episode TBoGT", "key N", "tick 31", "draw")
        Assert.Contains("native SET_TIMECYCLE_MODIFIER(death)", thermal)
        Assert.Contains("DrawRectangle 960 540 1920x1080 argb(150,75,75,75)", thermal)
        Dim leave As String = Run("key X", "tick", "draw")
        Assert.Equal(5, Count(leave, " off" & vbLf))
        Assert.DoesNotContain("DrawRectangle", leave)
    End Sub

    <Fact>
    Public Sub GunnerViewsClampTheirAimAndPushTheHeliAtTheYawLimits()
        StartInHeli()
        Dim heli As String = "ApplyForce " & Player.CurrentVehicle.ToString()
        ' With camera 2 enabled, the fourth press reaches the first gunner view, one press later
        ' than in the first test.
        Run("key X", "key X", "key X", "key X")
        ' This first gunner view clamps yaw at -145 and -60 and pitch at 40 and -60. Each push
        ' against a yaw limit applies a force to the heli, while a move back inside the range
        ' applies none.
        Assert.Contains(heli, Run("mouse 3 -1", "tick"))
        Assert.Equal(-145, GunnerRotation().Z)
        Assert.DoesNotContain("FIRE_SINGLE_BULLET", Run("hold LButton", "tick", "release LButton"))
        Assert.DoesNotContain(heli, Run("mouse -2 0", "tick"))
        Assert.Contains("FIRE_SINGLE_BULLET", Run("hold Space", "tick", "release Space"))
        Assert.Contains(heli, Run("mouse -5 0", "tick"))
        Assert.Equal(-60, GunnerRotation().Z)
        Run("mouse 0 -5", "tick")
        Assert.Equal(40, GunnerRotation().X)
        Run("mouse 0 9", "tick")
        Assert.Equal(-60, GunnerRotation().X)

        ' The next view clamps yaw to the range -50 to 50 and pitch to the range -70 to -5, and it
        ' pushes the heli at both yaw ends as well.
        Run("key X")
        Assert.Contains(heli, Run("mouse 3 0", "tick"))
        Assert.Equal(-50, GunnerRotation().Z)
        Assert.Contains(heli, Run("mouse -5 0", "tick"))
        Assert.Equal(50, GunnerRotation().Z)
        Run("mouse 0 5", "tick")
        Assert.Equal(-70, GunnerRotation().X)
        Run("mouse 0 -9", "tick")
        Assert.Equal(-5, GunnerRotation().X)

        ' A configuration's fire interval of 30 counts down 10 a tick: a shot every fourth tick.
        Field("myHeli").GetType().GetField("timeWaitShoot").SetValue(Field("myHeli"), 30.0)
        ' With the counter at 30, holding Space for five ticks gives shots at ticks 1 and 5, and
        ' six bullet natives are expected across them.
        Assert.Equal(6, Count(Run("hold Space", "tick 5", "release Space"), "native FIRE_SINGLE_BULLET("))
    End Sub

    <Fact>
    Public Sub GettingOutOfAGunnerViewShowsThePlayerAndParksTheWeapon()
        StartInHeli()
        Dim weapon As GTA.Object = DirectCast(Field("gunnerWeapon"), GTA.Object)
        ' The tick after the fourth press applies the gunner view, so the player is hidden and the
        ' weapon object is shown.
        Run("key X", "key X", "key X", "key X", "tick")
        Assert.False(Player.Visible)
        Assert.True(weapon.Visible)
        Run("exit", "tick")
        Assert.True(Player.Visible)
        Assert.False(weapon.Visible)
        Assert.True(weapon.FreezePosition)
        ' Vector3 defines no = operator, so Assert.Equal compares the structures by their field
        ' values; a parked weapon must sit exactly at 0,0,0.
        Assert.Equal(Vector3.Zero, weapon.Position)
    End Sub
End Class
