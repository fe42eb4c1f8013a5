Imports System.IO
Imports GTA
Imports Xunit

Public Class StartupTests
    Inherits HostTest

    <Fact>
    Public Sub StartsAfterTheLoadWaitWithSettingsAndBothShippedConfigurations()
        ' Until the 50th tick nothing answers: neither the load message nor the Subtract spawn
        ' menu appears, so hotkeys are ignored during the load wait.
        Dim early As String = Run("tick 49", "key Subtract", "draw")
        Assert.DoesNotContain("Select your helicopter", early)
        Assert.DoesNotContain("loaded.", early)

        ' The 50th tick is the first one past the load wait, and only then is the load message
        ' printed.
        Assert.Contains("console: Heli Combat script loaded.", Run("tick"))
        ' Each default key=value line must appear word for word in the settings file, so renaming
        ' a setting or changing a default fails here.
        Dim ini As String = File.ReadAllText("scripts/HeliCombat.ini")
        For Each line As String In {"hkShoot=LButton", "hkSwitchGun=Q", "hkSwitchCam=X", "hkShootCannon=ControlKey", "hkShootHellFire=NumPad0",
                                    "hkShootRocket=ShiftKey", "hkReleaseFlares=E", "hkShowSpawnMenu=Subtract", "hkSwitchNightVisionMode=N",
                                    "EnemyTimeWaitShootRocket=3000", "GunnerTurnMulti=3", "myWidth=1920", "myHeight=1080"}
            Assert.Contains(line, ini)
        Next
        ' Subtract now opens the spawn menu, which lists both configurations by model name.
        Dim menu As String = Run("key Subtract", "draw")
        Assert.Contains("DrawText ""annihilator""", menu)
        Assert.Contains("DrawText ""police_maverick""", menu)

        ' At 50 FPS ticks come twice as often, so the load wait takes twice the ticks.
        Game.FPS = 50
        ' RunOn drives a separate Host started after the rate change, so its 99 ticks stay silent
        ' and its 100th tick loads.
        Dim faster As New Host()
        Assert.DoesNotContain("loaded.", RunOn(faster, "tick 99"))
        Assert.Contains("console: Heli Combat script loaded.", RunOn(faster, "tick"))
    End Sub

    <Fact>
    Public Sub HelispawnSeatsThePlayerOrSaysWhy()
        ' Sixty ticks clear the load wait before the console command; the vehicle keeps the typed
        ' model name, and the player ends up in the driver seat.
        Run("tick 60", "console helispawn annihl")
        Assert.Equal("annihl", Player.CurrentVehicle.Model.ToString())
        Assert.True(Player.isSittingInVehicle)
        Assert.Same(Player, Player.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver))

        ' With no argument the command prints a usage hint, and with a model it cannot create it
        ' prints an error.
        Assert.Contains("console: Set the name of the model, example: helispawn polmav", Run("console helispawn"))
        Assert.Contains("console: Error creating helicopter...", Run("console helispawn nosuchheli"))
    End Sub

    <Fact>
    Public Sub LoadsEverySectionOfAConfigurationFile()
        ' The img_file setting below names this file, and the menu entry is then expected to draw
        ' a sprite.
        File.WriteAllText("Scripts/HeliFiles/Helicopters/preview.png", "png")
        ' Every section kind appears once, plus a disabled second camera, so each kind of section
        ' gets read.
        File.WriteAllText("Scripts/HeliFiles/Helicopters/heli_custom.ini", String.Join(vbLf, {
            "[general]", "model_name=buzzard", "display_name=custom", "soundShootCannon=my_shot", "img_file=preview.png", "enemy=0",
            "[camera_1]", "enabled=1", "x=0.5", "y=-9", "z=3", "[camera_2]", "enabled=0", "x=0", "y=1", "z=1",
            "[cannon_1]", "enabled=1", "x=1.25", "y=2", "z=-0.5", "damage=33", "shootFXSize=0.7", "shootOrder=1", "traceFXSize=3",
            "[minirocket_1]", "enabled=1", "x=1.5", "y=0.5", "z=-1", "explodeMulti=0.25", "flightSpeedMulti=2", "SimpleRocket=0",
            "model_name=my_mini", "trailSize=0.3", "visibleWhenIdle=True", "visibleWhenFired=True", "flightSound=", "shootSound=mini_shot",
            "[rocket_1]", "enabled=1", "x=-2.5", "y=1", "z=-0.75", "explodeMulti=2", "flightSpeedMulti=1", "SimpleRocket=1",
            "model_name=my_rocket", "trailSize=1", "visibleWhenIdle=False", "visibleWhenFired=True", "flightSound=loop", "shootSound=rocket_shot"}))
        Run("tick 60")
        Dim menu As String = Run("key Subtract", "key Down", "draw")
        Assert.Contains("DrawText ""custom""", menu)
        Assert.Contains("DrawSprite texture#", menu)
        Run("key Subtract")

        ' Spawning buzzard picks this configuration by model_name, and the tick after entry
        ' attaches the weapon props.
        Dim entry As String = Run("console helispawn buzzard", "tick")
        ' The single minirocket_1 slot yields seven attached objects, all at that slot's offset.
        Assert.Equal(7, Count(entry, "attached to " & Player.CurrentVehicle.ToString() & " at X:1.5 Y:0.5 Z:-1"))
        Assert.Contains("my_rocket attached to " & Player.CurrentVehicle.ToString() & " at X:-2.5 Y:1 Z:-0.75", entry)
        Dim cannon As String = Run("hold ControlKey", "tick", "release ControlKey")
        ' The muzzle effect uses the cannon_1 offset and shootFXSize, and damage=33 becomes the
        ' last argument of the first bullet native.
        Assert.Contains("TRIGGER_PTFX_ON_veh(muz_minigun, " & Player.CurrentVehicle.ToString() & ", 1.25, 2, -0.5, 0, 0, 0, 0.7", cannon)
        Assert.Contains("PLAY_SOUND_FROM_vehicle(", cannon)
        Assert.Contains(", my_shot, ", cannon)
        Assert.EndsWith(", 33)", cannon.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith("native FIRE_SINGLE_BULLET")))
        ' With camera_1 at y=-9, the active camera is expected at Y:-4, while X and Z keep their
        ' configured values.
        Assert.Contains("camera active at X:0.5 Y:-4 Z:3", Run("key X", "tick"))
    End Sub
End Class
