' Stand-in for ScriptHookDotNet's Vector3, Model and Helper: plain maths for a flat world.
Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As Vector3 = New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property WorldSouth As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property WorldEast As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property WorldWest As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeFront As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property RelativeBottom As Vector3 = New Vector3(0, 0, -1)

        Public Shared Operator +(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As Vector3, ByVal b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal a As Vector3, ByVal f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator

        Friend ReadOnly Property Length As Single
            Get
                Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
            End Get
        End Property

        Public Shared Function Normalize(ByVal v As Vector3) As Vector3
            If v.Length = 0 Then Return Zero
            Return v * (1 / v.Length)
        End Function

        Public Function DistanceTo(ByVal other As Vector3) As Single
            Return (Me - other).Length
        End Function

        ''' <summary>A random point within range of this one in X and Y.</summary>
        Public Function Around(ByVal range As Single) As Vector3
            Dim angle As Double = Game.Random.NextDouble() * 2 * Math.PI
            Dim dist As Double = Game.Random.NextDouble() * range
            Return New Vector3(CSng(X + Math.Cos(angle) * dist), CSng(Y + Math.Sin(angle) * dist), Z)
        End Function

        ''' <summary>The ground is flat at Z = 0.</summary>
        Public Function ToGround() As Vector3
            Return New Vector3(X, Y, 0)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "X:{0:0.###} Y:{1:0.###} Z:{2:0.###}", X, Y, Z)
        End Function
    End Structure

    ''' <summary>A model by name; known vehicles come from a small table.</summary>
    Public Structure Model
        Private ReadOnly name As String

        Public Sub New(ByVal name As String)
            Me.name = name
        End Sub

        Public Shared Widening Operator CType(ByVal name As String) As Model
            Return New Model(name)
        End Operator

        Public Shared Operator =(ByVal a As Model, ByVal b As Model) As Boolean
            Return String.Equals(a.name, b.name, StringComparison.OrdinalIgnoreCase)
        End Operator

        Public Shared Operator <>(ByVal a As Model, ByVal b As Model) As Boolean
            Return Not a = b
        End Operator

        ' name -> kind (h helicopter, t train, b bike, c car) and dimensions X width, Y length, Z height
        Private Shared ReadOnly table As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"annihl", "h 3 14 4"}, {"maverick", "h 3 12 3.5"}, {"polmav", "h 3 12 3.5"}, {"tourmav", "h 3 12 3.5"},
            {"buzzard", "h 2.5 10 3"}, {"subway_hi", "t 3 15 4"}, {"subway_lo", "t 3 15 4"}, {"faggio", "b 0.8 1.8 1.2"},
            {"pcj", "b 0.8 2.1 1.2"}, {"nrg900", "b 0.8 2.1 1.2"}, {"police", "c 2 5 1.5"}, {"taxi", "c 2 4.8 1.5"}, {"admiral", "c 2 4.8 1.4"}}

        ''' <summary>
        ''' Only the thirteen names in the table count as vehicles in this stub, so any other model,
        ''' even a real game vehicle, is not a vehicle here and is neither a helicopter, a train nor
        ''' a bike. ScriptHookDotNet asks the game instead.
        ''' </summary>
        Friend ReadOnly Property isVehicle As Boolean
            Get
                Return name IsNot Nothing AndAlso table.ContainsKey(name)
            End Get
        End Property

        Private Function kind() As String
            If Not isVehicle Then Return ""
            Return table(name).Substring(0, 1)
        End Function

        Public ReadOnly Property isHelicopter As Boolean
            Get
                Return kind() = "h"
            End Get
        End Property

        Public ReadOnly Property isTrain As Boolean
            Get
                Return kind() = "t"
            End Get
        End Property

        Public ReadOnly Property isBike As Boolean
            Get
                Return kind() = "b"
            End Get
        End Property

        Public Function GetDimensions() As Vector3
            ' A model outside the table gets a 1 by 1 by 1 box in this stub, while
            ' ScriptHookDotNet reads the model's real size from the game.
            If Not isVehicle Then Return New Vector3(1, 1, 1)
            Dim d() As String = table(name).Split(" "c)
            Dim inv = Globalization.CultureInfo.InvariantCulture
            Return New Vector3(Single.Parse(d(1), inv), Single.Parse(d(2), inv), Single.Parse(d(3), inv))
        End Function

        Public Overrides Function ToString() As String
            Return name
        End Function
    End Structure

    Public NotInheritable Class Helper
        Public Shared Function StringToKey(ByVal name As String, ByVal defaultKey As Windows.Forms.Keys) As Windows.Forms.Keys
            Dim result As Windows.Forms.Keys
            If [Enum].TryParse(name, True, result) Then Return result
            Return defaultKey
        End Function

        ''' <summary>Degrees: X pitch, Z heading (0 faces +Y, 90 faces -X).</summary>
        Public Shared Function RotationToDirection(ByVal rotation As Vector3) As Vector3
            Dim x As Double = DegreeToRadian(rotation.X), z As Double = DegreeToRadian(rotation.Z)
            Return New Vector3(CSng(-Math.Sin(z) * Math.Cos(x)), CSng(Math.Cos(z) * Math.Cos(x)), CSng(Math.Sin(x)))
        End Function

        Public Shared Function DirectionToRotation(ByVal direction As Vector3, ByVal roll As Single) As Vector3
            direction = Vector3.Normalize(direction)
            Return New Vector3(CSng(Math.Asin(direction.Z) * 180 / Math.PI), roll, CSng(Math.Atan2(-direction.X, direction.Y) * 180 / Math.PI))
        End Function

        Public Shared Function DegreeToRadian(ByVal degree As Double) As Double
            Return degree * Math.PI / 180
        End Function
    End Class

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    Public Enum BlipColor
        Red = 1
        Orange = 17
    End Enum

    Public Enum ExplosionType
        Rocket = 2
    End Enum

    Public Enum GameKey
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
    End Enum

    Public Enum GameEpisode
        GTAIV
        TLAD
        TBoGT
    End Enum

    Public Enum Weapon
        Episodic_21 = 41
    End Enum

End Namespace
