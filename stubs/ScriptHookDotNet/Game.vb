' Stand-in for the game (ScriptHookDotNet's Game, Player, World, natives, cameras, lights, textures and
' drawing). It shows nothing: it prints one line per thing the game would show or do.
Imports System.Windows.Forms

Namespace GTA

    Public NotInheritable Class Game
        Friend Shared ReadOnly Random As New Random()
        Public Shared Property FPS As Single = 25
        ''' <summary>
        ''' This is a fixed 1920x1080, whatever the screen really is.
        ''' </summary>
        Public Shared ReadOnly Property Resolution As New Drawing.Size(1920, 1080)
        Public Shared Property CurrentEpisode As GameEpisode = GameEpisode.GTAIV
        Public Shared ReadOnly Property Console As New GameConsole()
        Public Shared ReadOnly Property Mouse As New GameMouse()
        ''' <summary>Keys the host holds down.</summary>
        Public Shared ReadOnly Property HeldKeys As New HashSet(Of Keys)
        Public Shared Property LocalPlayer As Player
        Friend Shared activeCamera As Camera = Nothing
        Private Shared defaultCam As Camera

        Shared Sub New()
            Reset()
        End Sub

        ''' <summary>Host: a new empty world with the player on foot at the origin.</summary>
        Public Shared Sub Reset()
            World.entities.Clear()
            HeldKeys.Clear()
            CurrentEpisode = GameEpisode.GTAIV
            FPS = 25
            Mouse.Movement = Drawing.PointF.Empty
            activeCamera = Nothing
            defaultCam = New Camera(True)
            LocalPlayer = New Player(New Ped(Vector3.Zero, "player"))
        End Sub

        Friend Shared Sub Log(ByVal text As String)
            System.Console.WriteLine(text)
        End Sub

        Public Shared Function isKeyPressed(ByVal key As Keys) As Boolean
            Return HeldKeys.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(ByVal key As GameKey) As Boolean
            ' The GameKey value indexes W, S, A, D, so only values 0 to 3 work, with these fixed
            ' keys rather than the player's bindings.
            Return isKeyPressed({Keys.W, Keys.S, Keys.A, Keys.D}(key))
        End Function

        ''' <summary>Behind and above the player, or the player's vehicle, facing its heading.</summary>
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Dim target As Entity = LocalPlayer.Character
                If LocalPlayer.Character.isInVehicle Then target = LocalPlayer.Character.CurrentVehicle
                ' The default camera always sits 6 units behind and 2 above its target, with only
                ' the target's heading and no pitch.
                defaultCam.Position = target.GetOffsetPosition(New Vector3(0, -6, 2))
                defaultCam.Rotation = New Vector3(0, 0, target.Rotation.Z)
                Return defaultCam
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                If activeCamera IsNot Nothing Then Return activeCamera
                Return DefaultCamera
            End Get
        End Property
    End Class

    Public Class GameConsole
        Public Sub Print(ByVal text As String)
            Game.Log("console: " & text)
        End Sub
    End Class

    Public Class GameMouse
        ''' <summary>Host: set for the next tick.</summary>
        Public Property Movement As Drawing.PointF
    End Class

    Public Class Player
        Public ReadOnly Property Character As Ped
        Public Property CanControlCharacter As Boolean = True
        Friend alteredWantedLevel As Integer = 0
        Private wanted As Integer = 0

        Friend Sub New(ByVal character As Ped)
            Me.Character = character
        End Sub

        Public Property WantedLevel As Integer
            Get
                Return wanted
            End Get
            Set(ByVal value As Integer)
                wanted = value
                Game.Log("wanted level " & value)
            End Set
        End Property

        Public Overrides Function ToString() As String
            Return "player"
        End Function
    End Class

    Public NotInheritable Class World
        Friend Shared ReadOnly entities As New List(Of Entity)

        Private Shared Function Near(Of T As Entity)(ByVal position As Vector3, ByVal radius As Single) As T()
            Return entities.OfType(Of T)().Where(Function(e) e.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        ''' <summary>Nothing for a model that is not a known vehicle.</summary>
        Public Shared Function CreateVehicle(ByVal model As Model, ByVal position As Vector3) As Vehicle
            If Not model.isVehicle Then
                Game.Log("no vehicle model " & model.ToString())
                Return Nothing
            End If
            Return New Vehicle(model, position)
        End Function

        Public Shared Function CreateObject(ByVal model As Model, ByVal position As Vector3) As [Object]
            Return New [Object](model, position)
        End Function

        Public Shared Function CreatePed(ByVal position As Vector3) As Ped
            Return New Ped(position)
        End Function

        Public Shared Function GetPeds(ByVal position As Vector3, ByVal radius As Single) As Ped()
            Return Near(Of Ped)(position, radius)
        End Function

        Public Shared Function GetVehicles(ByVal position As Vector3, ByVal radius As Single) As Vehicle()
            Return Near(Of Vehicle)(position, radius)
        End Function

        Public Shared Function GetAllPeds() As Ped()
            Return entities.OfType(Of Ped)().ToArray()
        End Function

        Public Shared Function GetAllVehicles() As Vehicle()
            Return entities.OfType(Of Vehicle)().ToArray()
        End Function

        ''' <summary>Vehicles, and peds on foot, in the radius that are not explosion-proof lose all health.</summary>
        Public Shared Sub AddExplosion(ByVal position As Vector3, ByVal type As ExplosionType, ByVal radius As Single, ByVal playSound As Boolean, ByVal noVisual As Boolean, ByVal cameraShake As Single)
            Game.Log("AddExplosion " & type.ToString() & " at " & position.ToString() & " radius " & radius)
            ' Unlike the game, there is no falloff, push or fire here. Anything inside the radius
            ' that qualifies loses all health, and anything outside is untouched.
            For Each e As Entity In Near(Of Entity)(position, radius)
                Dim ped As Ped = TryCast(e, Ped)
                If (TypeOf e Is Vehicle OrElse (ped IsNot Nothing AndAlso Not ped.isInVehicle)) AndAlso Not e.proofs(2) AndAlso e.Health > 0 Then
                    e.Health = 0
                    Game.Log("destroyed " & e.ToString())
                End If
            Next
        End Sub
    End Class

    Namespace Native
        ''' <summary>Every call is printed; the few the script reads back get an answer.</summary>
        Public NotInheritable Class [Function]
            Private Shared lastId As Integer = 0

            Public Shared Sub [Call](ByVal name As String, ByVal ParamArray args() As System.Object)
                Run(name, args)
            End Sub

            Public Shared Function [Call](Of T)(ByVal name As String, ByVal ParamArray args() As System.Object) As T
                Return CType(Convert.ChangeType(Run(name, args), GetType(T)), T)
            End Function

            Private Shared Function Run(ByVal name As String, ByVal args() As System.Object) As System.Object
                Game.Log("native " & name & "(" & String.Join(", ", args) & ")")
                ' Only the natives listed here answer. Other names return 0, except names
                ' containing PTFX, which get a fresh id; Call(Of T) then converts that value with
                ' ChangeType.
                Select Case name.ToUpperInvariant()
                    Case "HAS_SOUND_FINISHED"
                        Return True
                    Case "IS_WANTED_LEVEL_GREATER"
                        Return DirectCast(args(0), Player).WantedLevel > CInt(args(1))
                    Case "ALTER_WANTED_LEVEL"
                        DirectCast(args(0), Player).alteredWantedLevel = CInt(args(1))
                    Case "APPLY_WANTED_LEVEL_CHANGE_NOW"
                        Dim p As Player = DirectCast(args(0), Player)
                        p.WantedLevel = p.alteredWantedLevel
                    Case "SET_OBJECT_COLLISION"
                        DirectCast(args(0), [Object]).collision = CBool(args(1))
                    Case "SET_OBJECT_RECORDS_COLLISIONS"
                        DirectCast(args(0), [Object]).recordsCollisions = CBool(args(1))
                    Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                        ' The ground, a vehicle or a standing ped; a dead ped lies flat and stops nothing.
                        Dim o As [Object] = DirectCast(args(0), [Object])
                        ' Here, no physics is run; a hit means at or below Z = 0 or within 3 units
                        ' of a vehicle or a living ped.
                        Return o.recordsCollisions AndAlso (o.Position.Z <= 0 OrElse
                            World.entities.Any(Function(e) (TypeOf e Is Vehicle OrElse (TypeOf e Is Ped AndAlso e.Health > 0)) AndAlso e.Position.DistanceTo(o.Position) <= 3))
                    Case "GET_SOUND_ID"
                        lastId += 1
                        Return lastId
                End Select
                If name.ToUpperInvariant().Contains("PTFX") Then
                    lastId += 1
                    Return lastId
                End If
                Return 0
            End Function
        End Class
    End Namespace

    Public Class Camera
        Private ReadOnly isDefault As Boolean
        Public Property Position As Vector3
        Public Property Rotation As Vector3
        Public Property FOV As Single = 45

        Public Sub New()
            Game.Log("created camera")
        End Sub

        Friend Sub New(ByVal isDefault As Boolean)
            Me.isDefault = isDefault
        End Sub

        Public Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
            Set(ByVal value As Vector3)
                Rotation = Helper.DirectionToRotation(value, 0)
            End Set
        End Property

        Public ReadOnly Property IsActive As Boolean
            Get
                Return Game.activeCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            ' Activating the default camera is ignored; the camera only switches for cameras made
            ' with New().
            If isDefault Then Return
            Game.activeCamera = Me
            Game.Log("camera active at " & Position.ToString() & " rotation " & Rotation.ToString())
        End Sub

        Public Sub Deactivate()
            If IsActive Then Game.activeCamera = Nothing
            Game.Log("camera off, game camera back")
        End Sub
    End Class

    Public Class Light
        Private Shared lastId As Integer = 0
        Private ReadOnly id As Integer
        Private isEnabled As Boolean = False
        Public Property Intensity As Single
        Public Property Position As Vector3

        ''' <summary>
        ''' Color and range are dropped; only intensity and position are kept.
        ''' </summary>
        Public Sub New(ByVal color As Drawing.Color, ByVal range As Single, ByVal intensity As Single)
            lastId += 1
            id = lastId
            Me.Intensity = intensity
        End Sub

        Public Property Enabled As Boolean
            Get
                Return isEnabled
            End Get
            Set(ByVal value As Boolean)
                If value <> isEnabled Then Game.Log("light#" & id & If(value, " on at " & Position.ToString(), " off"))
                isEnabled = value
            End Set
        End Property

        Public Sub Disable()
            Enabled = False
        End Sub
    End Class

    Public Class Texture
        Private Shared lastId As Integer = 0
        Private ReadOnly id As Integer

        Public Sub New(ByVal data() As Byte)
            lastId += 1
            id = lastId
            Game.Log("texture#" & id & " loaded, " & data.Length & " bytes")
        End Sub

        Public Overrides Function ToString() As String
            Return "texture#" & id
        End Function
    End Class

    ''' <summary>Each draw call is printed.</summary>
    Public Class Graphics
        ''' <summary>
        ''' An empty color adds nothing to the printed draw line.
        ''' </summary>
        Private Shared Function ColorSuffix(ByVal color As Drawing.Color) As String
            If color.IsEmpty Then Return ""
            Return String.Format(" argb({0},{1},{2},{3})", color.A, color.R, color.G, color.B)
        End Function

        Public Sub DrawText(ByVal s As String, ByVal x As Single, ByVal y As Single, Optional ByVal color As Drawing.Color = Nothing)
            Game.Log(String.Format("DrawText ""{0}"" {1:0.#} {2:0.#}{3}", s, x, y, ColorSuffix(color)))
        End Sub

        Public Sub DrawSprite(ByVal tex As Texture, ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal rotation As Single, ByVal color As Drawing.Color)
            Game.Log(String.Format("DrawSprite {0} {1:0.#} {2:0.#} {3:0.#}x{4:0.#} rot {5:0.##}{6}", tex, x, y, w, h, rotation, ColorSuffix(color)))
        End Sub

        Public Sub DrawLine(ByVal x1 As Single, ByVal y1 As Single, ByVal x2 As Single, ByVal y2 As Single, ByVal width As Single, ByVal color As Drawing.Color)
            Game.Log(String.Format("DrawLine {0:0.#},{1:0.#} {2:0.#},{3:0.#} width {4:0.#}{5}", x1, y1, x2, y2, width, ColorSuffix(color)))
        End Sub

        Public Sub DrawRectangle(ByVal x As Single, ByVal y As Single, ByVal w As Single, ByVal h As Single, ByVal color As Drawing.Color)
            Game.Log(String.Format("DrawRectangle {0:0.#} {1:0.#} {2:0.#}x{3:0.#}{4}", x, y, w, h, ColorSuffix(color)))
        End Sub
    End Class

End Namespace
