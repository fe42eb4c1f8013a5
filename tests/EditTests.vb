Imports System.IO
Imports GTA
Imports Xunit

''' <summary>
''' These tests cover the heliedit console command, the spawn menu opened with Subtract, and arming
''' on entry. They check both the drawn text and the ini files written into HostTest's temporary
''' folder.
''' </summary>
Public Class EditTests
    Inherits HostTest

    ''' <summary>
    ''' The maverick has no configuration in the copied files, so it is the heli on which heliedit
    ''' has to create one.
    ''' </summary>
    Private Function InMaverick() As Vehicle
        Run("tick 60", "vehicle maverick 0 8 0", "enter", "tick 60")
        Return Player.CurrentVehicle
    End Function

    <Fact>
    Public Sub HeliEditCreatesTheDefaultConfigurationAndANewScriptLoadsWhatItSaves()
        Dim onFoot As String = Run("tick 60", "console heliedit", "draw")
        Assert.Contains("console: Enter in an helicopter first...", onFoot)
        Assert.DoesNotContain("Helicopter edit mode", onFoot)
        ' In a car, heliedit is refused just as it is on foot, and Down draws no edit menu. The
        ' car is then deleted so it no longer stands in the world.
        Run("vehicle police 0 8 0", "enter", "tick 60")
        Dim car As Vehicle = Player.CurrentVehicle
        Dim inCar As String = Run("console heliedit", "draw", "key Down")
        Assert.Contains("console: Enter in an helicopter first...", inCar)
        Assert.DoesNotContain("Helicopter edit mode", inCar)
        Run("exit", "tick")
        car.Delete()

        Dim heli As Vehicle = InMaverick()
        ' Entering edit mode creates my_new_heli for the maverick, freezes the heli and lifts it
        ' to Z 100.
        Dim edit As String = Run("console heliedit", "draw")
        Assert.Contains("console: This helicopter don't have an config, an new config was created: my_new_heli", edit)
        Assert.Contains("console: Edit mode ON...", edit)
        Assert.Contains("DrawText ""Model name: maverick""", edit)
        Assert.True(heli.FreezePosition)
        Assert.Equal(100, heli.Position.Z)
        ' NumPad0 saves the default layout: five cameras, four cannons, two minirockets and eight
        ' rockets. Player control stays off until heliedit is run again, which also unfreezes the
        ' heli with the player still driving.
        Run("key Down", "key Down", "key NumPad0")
        Dim ini As String = File.ReadAllText("Scripts/HeliFiles/Helicopters/heli_my_new_heli.ini")
        For Each section As String In {"camera_5", "cannon_4", "minirocket_2", "rocket_8"}
            Assert.Contains("[" & section & "]", ini)
        Next
        Assert.DoesNotContain("[camera_6]", ini)
        Assert.False(Game.LocalPlayer.CanControlCharacter)
        Run("console heliedit")
        Assert.True(Game.LocalPlayer.CanControlCharacter)
        Assert.False(heli.FreezePosition)
        Assert.Same(Player, heli.GetPedOnSeat(VehicleSeat.Driver))

        ' The player re-enters, and a second script instance, started in the same folder, lists
        ' my_new_heli in its spawn menu. That instance attaches 7 objects at X -3 and 4 at X 4 to
        ' the same heli.
        Run("exit", "tick", "enter")
        Dim load As String = RunOn(New Host(), "tick 60", "key Subtract", "draw", "key Subtract", "tick")
        Assert.Contains("DrawText ""my_new_heli""", load)
        Assert.Equal(7, Count(load, "attached to " & heli.ToString() & " at X:-3 Y:0 Z:0"))
        Assert.Equal(4, Count(load, "attached to " & heli.ToString() & " at X:4 Y:0 Z:0"))
    End Sub

    <Fact>
    Public Sub SpawnMenuSpawnsTheChosenModelOrSaysThereIsNone()
        ' Down selects the second entry, police_maverick, and Return spawns a polmav as the only
        ' vehicle. "Select your helicopter" is counted once across both draws, so the menu closes
        ' after Return.
        Dim menu As String = Run("tick 60", "key Subtract", "key Down", "draw", "key Return", "draw")
        Assert.Contains("DrawText ""police_maverick""", menu)
        Assert.Equal(1, Count(menu, "Select your helicopter"))
        Assert.Equal("polmav", World.GetAllVehicles().Single().Model.ToString())

        For Each file As String In Directory.GetFiles("Scripts/HeliFiles/Helicopters")
            IO.File.Delete(file)
        Next
        ' A fresh host started after every configuration file is deleted draws the no-helicopter
        ' message instead of the menu.
        Dim none As String = RunOn(New Host(), "tick 60", "key Subtract", "draw")
        Assert.Contains("There is no Helicopter installed/configured...", none)
        Assert.DoesNotContain("Select your helicopter", none)
    End Sub

    <Fact>
    Public Sub EnteringAConfiguredHeliSeatsAndArmsThePlayerEachTime()
        ' 50 ticks after entering, the player is not yet seated; the 51st tick seats him.
        Run("tick 60", "vehicle annihl 0 8 0", "enter", "tick 50")
        Dim heli As Vehicle = Player.CurrentVehicle
        Assert.False(Player.isSittingInVehicle)
        Assert.Contains("seated in " & heli.ToString(), Run("tick"))
        ' Re-entering arms the heli again with 25 attachments, 14 of them at X 3 or -3 and 3
        ' cj_dart_1 objects, and sets armor to 100.
        Dim armed As String = Run("exit", "tick", "enter", "tick 60")
        Assert.Equal(25, Count(armed, " attached to " & heli.ToString()))
        Assert.Equal(14, Count(armed, " at X:3 Y:0 Z:0") + Count(armed, " at X:-3 Y:0 Z:0"))
        Assert.Equal(3, Count(armed, "cj_dart_1 attached to " & heli.ToString()))
        Assert.Contains("Armor " & Player.ToString() & " = 100", armed)

        Run("exit", "tick")
        heli.Delete()
        Dim maverick As Vehicle = InMaverick()
        ' Two heliedit toggles create and save a configuration for the maverick, which is then
        ' armed on the next entry with the same 25 attachments.
        Run("console heliedit", "console heliedit", "exit", "tick 5", "enter")
        Assert.Equal(25, Count(Run("tick 60"), " attached to " & maverick.ToString()))
    End Sub

    <Fact>
    Public Sub EditKeysMoveAlongRowsTypeNamesCloneToggleAndSave()
        InMaverick()
        Run("console heliedit")
        ' Up from the starting row moves the row marker to y 335, and Down brings it back to y
        ' 155.
        Assert.Contains("DrawLine 25,335 ", Run("key Up", "draw"))
        Assert.Contains("DrawLine 25,155 ", Run("key Down", "draw"))

        ' Back trims one letter from each name. Shift with X and OemMinus types "X" and "_", D7
        ' types "7", and NumPad0 types "0" on a name row instead of saving, so no heli_my_new file
        ' exists afterwards.
        Dim names As String = Run("key Back", "key Down", "key Back", "hold ShiftKey", "key X", "key OemMinus", "release ShiftKey",
                                  "key D7", "key NumPad0", "key F5", "draw")
        Assert.Contains("DrawText ""Model name: maveric""", names)
        Assert.Contains("DrawText ""Display name: my_new_helX_70""", names)
        Assert.Empty(Directory.GetFiles("Scripts/HeliFiles/Helicopters", "heli_my_new*"))

        ' Three Downs reach the cannon row. Holding NumPad8 for two ticks leaves Y at 0.1. C then
        ' creates the opposite cannon, whose X is -2 and whose Y is the same 0.1.
        Run("key Down", "key Down", "key Down", "hold NumPad8", "tick 2", "release NumPad8")
        Dim clone As String = Run("key C", "draw")
        Assert.Contains("Create opposite cannon, item: 1", clone)
        Assert.Contains("DrawText ""Current cannon offset: X:-2 Y:0.1 Z:0 - Enabled: True""", clone)
        ' On cannon 4, C creates no opposite cannon, and E turns that cannon off.
        Dim last As String = Run("key Right", "key Right", "key Right", "key C", "key E", "draw")
        Assert.DoesNotContain("Create opposite", last)
        Assert.Contains("DrawText ""Current cannon offset: X:-2 Y:0 Z:0 - Enabled: False""", last)
        Assert.Contains("DrawText ""Edit cannon: 4""", last)

        ' The save goes under the new display name, with the trimmed model name and the cannon
        ' changes.
        Run("key NumPad0")
        Dim ini As String = File.ReadAllText("Scripts/HeliFiles/Helicopters/heli_my_new_helX_70.ini")
        Assert.Contains("model_name=maveric" & vbLf, ini)
        Assert.Contains("[cannon_2]" & vbLf & "enabled=1" & vbLf & "x=-2" & vbLf & "y=0.1", ini)
        Assert.Contains("[cannon_4]" & vbLf & "enabled=0", ini)
    End Sub
End Class
