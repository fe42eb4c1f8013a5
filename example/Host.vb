' The example host: creates HeliCombat and plays the script hook's part, one command a line.
Imports System.Windows.Forms
Imports GTA
Imports Microsoft.Xna.Framework.Input

Public Class Host
    ''' <summary>
    ''' The single script instance that every command drives through its Raise* methods; it is built
    ''' together with the host, so its constructor has run before Main reads the first line.
    ''' </summary>
    Public ReadOnly Property Script As New HeliCombat()

    ''' <summary>Runs one command line; an exception out of a handler is printed and the host goes on.</summary>
    Public Sub Run(ByVal line As String)
        ' Runs of spaces collapse because empty entries are dropped, so a blank or all-space line
        ' gives no words and is ignored.
        Dim words() As String = line.Trim().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Try
            Select Case words(0).ToLower()
                Case "tick"
                    ' The optional count repeats the tick: "tick 3" raises Tick three times, and a
                    ' count of 0 or less raises none. Mouse movement is cleared after each tick,
                    ' so one "mouse" command counts for the next tick only.
                    For i As Integer = 1 To If(words.Length > 1, CInt(words(1)), 1)
                        Guard(AddressOf Script.RaiseTick)
                        Game.Mouse.Movement = Drawing.PointF.Empty
                    Next
                Case "key"
                    ' The key is in HeldKeys only while KeyDown and KeyUp run, so no Tick ever
                    ' sees it held; "hold" and "release" keep it down across ticks.
                    Dim key As Keys = ParseKey(words(1))
                    Game.HeldKeys.Add(key)
                    Guard(Sub() Script.RaiseKeyDown(key))
                    Guard(Sub() Script.RaiseKeyUp(key))
                    Game.HeldKeys.Remove(key)
                Case "hold"
                    Dim key As Keys = ParseKey(words(1))
                    Game.HeldKeys.Add(key)
                    Guard(Sub() Script.RaiseKeyDown(key))
                Case "release"
                    Dim key As Keys = ParseKey(words(1))
                    Guard(Sub() Script.RaiseKeyUp(key))
                    Game.HeldKeys.Remove(key)
                Case "console"
                    ' Substring(7) drops the seven letters of the command word in any case. The
                    ' leftover leading space is removed by the split in RaiseConsoleCommand; a
                    ' bare "console" passes an empty line, whose missing first word then throws
                    ' inside Guard.
                    Guard(Sub() Script.RaiseConsoleCommand(line.Trim().Substring(7)))
                Case "draw"
                    Guard(AddressOf Script.RaisePerFrameDrawing)
                Case "mouse"
                    Game.Mouse.Movement = New Drawing.PointF(CSng(words(1)), CSng(words(2)))
                Case "pad"
                    If words.Length > 1 AndAlso words(1).ToLower() = "off" Then
                        GamePad.Disconnect()
                    Else
                        GamePad.SetButtons(words.Skip(1).Select(Function(b) DirectCast([Enum].Parse(GetType(Buttons), b, True), Buttons)).ToArray())
                    End If
                Case "stick"
                    GamePad.SetRightStick(CSng(words(1)), CSng(words(2)))
                Case "vehicle"
                    ' Expected form is "vehicle model x y z [heading] [driver]". For example,
                    ' "vehicle annihilator 0 10 0 90 driver" turns the vehicle to heading 90 and
                    ' seats a new ped as its driver.
                    Dim veh As Vehicle = World.CreateVehicle(words(1), Position(words, 2))
                    ' This returns from Run entirely when the model is not a vehicle, skipping the
                    ' heading and the driver.
                    If veh Is Nothing Then Return
                    If words.Length > 5 AndAlso IsNumeric(words(5)) Then veh.Rotation = New Vector3(0, 0, CSng(words(5)))
                    If words.Last().ToLower() = "driver" Then World.CreatePed(veh.Position).WarpIntoVehicle(veh, VehicleSeat.Driver)
                Case "ped"
                    World.CreatePed(Position(words, 1))
                Case "wanted"
                    Game.LocalPlayer.WantedLevel = CInt(words(1))
                Case "enter"
                    Dim playerPed As Ped = Game.LocalPlayer.Character
                    ' OrderBy is stable, so of two vehicles at equal distance the one created
                    ' first is chosen. Setting CurrentVehicle alone marks the player as getting
                    ' in, not seated.
                    Dim nearest As Vehicle = World.GetAllVehicles().OrderBy(Function(v) v.Position.DistanceTo(playerPed.Position)).FirstOrDefault()
                    If nearest IsNot Nothing Then
                        playerPed.CurrentVehicle = nearest
                        Console.WriteLine("player getting into " & nearest.ToString())
                    End If
                Case "exit"
                    Dim playerPed As Ped = Game.LocalPlayer.Character
                    Dim left As Vehicle = playerPed.CurrentVehicle
                    If left IsNot Nothing Then
                        ' The player is detached first so an attached player is freed, then placed
                        ' three units along RelativeLeft from the vehicle and dropped to the
                        ' ground.
                        playerPed.Detach()
                        playerPed.CurrentVehicle = Nothing
                        playerPed.Position = left.GetOffsetPosition(Vector3.RelativeLeft * 3).ToGround()
                        Console.WriteLine("player left " & left.ToString())
                    End If
                Case "episode"
                    Game.CurrentEpisode = DirectCast([Enum].Parse(GetType(GameEpisode), words(1), True), GameEpisode)
                Case Else
                    Console.WriteLine("unknown command: " & words(0))
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is InvalidCastException
            Console.WriteLine("bad command line: " & line)
        End Try
    End Sub

    Private Shared Function ParseKey(ByVal name As String) As Keys
        Return DirectCast([Enum].Parse(GetType(Keys), name, True), Keys)
    End Function

    Private Shared Function Position(ByVal words() As String, ByVal first As Integer) As Vector3
        Return New Vector3(CSng(words(first)), CSng(words(first + 1)), CSng(words(first + 2)))
    End Function

    ''' <summary>
    ''' Every exception is swallowed so the rest of the command still runs; for example, KeyUp and
    ''' HeldKeys.Remove still happen after a KeyDown handler throws.
    ''' </summary>
    Private Shared Sub Guard(ByVal handler As Action)
        Try
            handler()
        Catch ex As Exception
            Console.WriteLine("exception in script: " & ex.ToString())
        End Try
    End Sub

    Public Shared Sub Main()
        Dim host As New Host()
        ' ReadLine gives Nothing at the end of input, which ends the loop and the program.
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            host.Run(line)
            line = Console.ReadLine()
        End While
    End Sub
End Class
