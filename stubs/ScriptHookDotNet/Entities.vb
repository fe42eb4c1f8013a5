' Stand-in for the game's entities (ScriptHookDotNet's Ped, Vehicle, GTA.Object): a flat world with
' ground at Z = 0, no real physics. Forces move an entity at once, attached ones follow their vehicle.
Namespace GTA

    Public MustInherit Class Entity
        Private Shared lastId As Integer = 0
        Friend ReadOnly Id As Integer
        Friend Deleted As Boolean = False
        Private pos As Vector3
        Friend attachedTo As Vehicle = Nothing
        Friend attachOffset As Vector3
        Friend proofs(4) As Boolean
        Public Property Rotation As Vector3
        Public Property Health As Integer
        Private isVisible As Boolean = True
        Public Property FreezePosition As Boolean = False
        Public ReadOnly Property Model As Model

        ''' <summary>An unfrozen, unattached entity moves by the force times this.</summary>
        Friend Const ForceScale As Single = 0.06F

        Protected Sub New(ByVal model As Model, ByVal position As Vector3, ByVal health As Integer)
            lastId += 1
            Id = lastId
            Me.Model = model
            pos = position
            Me.Health = health
            World.entities.Add(Me)
            Game.Log("created " & ToString() & " at " & position.ToString())
        End Sub

        Public Property Visible As Boolean
            Get
                Return isVisible
            End Get
            Set(ByVal value As Boolean)
                If value <> isVisible Then Game.Log(ToString() & If(value, " shown", " hidden"))
                isVisible = value
            End Set
        End Property

        Public Overridable Property Position As Vector3
            Get
                If attachedTo IsNot Nothing Then Return attachedTo.GetOffsetPosition(attachOffset)
                Return pos
            End Get
            Set(ByVal value As Vector3)
                pos = value
            End Set
        End Property

        ''' <summary>
        ''' The game tests the real screen. Here an entity counts as on screen when it is within 500
        ''' units and in front of the camera, whatever the field of view.
        ''' </summary>
        Public ReadOnly Property isOnScreen As Boolean
            Get
                Dim cam As Camera = Game.CurrentCamera
                Return Position.DistanceTo(cam.Position) <= 500 AndAlso Dot(cam.Direction, Position - cam.Position) > 0
            End Get
        End Property

        Friend Shared Function Dot(ByVal a As Vector3, ByVal b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        ''' <summary>Offset X right, Y front, Z up, turned by the heading and pitch.</summary>
        Public Function GetOffsetPosition(ByVal offset As Vector3) As Vector3
            Return Position + Turn(Rotation, offset)
        End Function

        Friend Shared Function Turn(ByVal rotation As Vector3, ByVal offset As Vector3) As Vector3
            Dim front As Vector3 = Helper.RotationToDirection(rotation)
            Dim z As Double = Helper.DegreeToRadian(rotation.Z)
            Dim right As New Vector3(CSng(Math.Cos(z)), CSng(Math.Sin(z)), 0)
            Dim up As New Vector3(right.Y * front.Z - right.Z * front.Y, right.Z * front.X - right.X * front.Z, right.X * front.Y - right.Y * front.X)
            Return right * offset.X + front * offset.Y + up * offset.Z
        End Function

        ''' <summary>
        ''' The game pushes the entity through physics over time. Here it jumps at once by force
        ''' times 0.06 and the rotation argument is ignored; a force of (0,0,50) lifts it by 3.
        ''' </summary>
        Public Sub ApplyForce(ByVal force As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            If FreezePosition OrElse attachedTo IsNot Nothing OrElse Deleted Then Return
            pos = Position + force * ForceScale
            Game.Log("ApplyForce " & ToString() & " -> " & pos.ToString())
        End Sub

        Public Sub ApplyForceRelative(ByVal force As Vector3, Optional ByVal rotation As Vector3 = Nothing)
            ApplyForce(Turn(Me.Rotation, force), rotation)
        End Sub

        ''' <summary>Kept flags: bullet, fire, explosion, collision, melee.</summary>
        Public Sub MakeProofTo(ByVal bullets As Boolean, ByVal fire As Boolean, ByVal explosions As Boolean, ByVal collisions As Boolean, ByVal melee As Boolean)
            proofs = {bullets, fire, explosions, collisions, melee}
            Game.Log("MakeProofTo " & ToString() & " " & String.Join(",", proofs))
        End Sub

        ''' <summary>
        ''' The game makes an explosion. Here only this entity's Health drops to 0, and nothing
        ''' nearby is harmed.
        ''' </summary>
        Public Sub Explode()
            Health = 0
            Game.Log("Explode " & ToString())
        End Sub

        Public Sub Delete()
            Deleted = True
            World.entities.Remove(Me)
            Game.Log("deleted " & ToString())
        End Sub

        ''' <summary>
        ''' This only prints a line; the entity stays in the world list for good.
        ''' </summary>
        Public Sub NoLongerNeeded()
            Game.Log("NoLongerNeeded " & ToString())
        End Sub

        Public Function AttachBlip() As Blip
            Return New Blip(Me)
        End Function

        Public Sub Detach()
            If attachedTo Is Nothing Then Return
            pos = Position
            attachedTo = Nothing
        End Sub

        Public Shared Operator =(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return a Is b
        End Operator

        Public Shared Operator <>(ByVal a As Entity, ByVal b As Entity) As Boolean
            Return a IsNot b
        End Operator

        Public Overrides Function ToString() As String
            Return Me.GetType().Name.ToLower() & "#" & Id & " " & Model.ToString()
        End Function
    End Class

    Public Class Vehicle
        Inherits Entity
        Friend driver As Ped = Nothing
        Public Property EngineHealth As Single = 1000
        Public Property PetrolTankHealth As Single = 1000

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, position, 1000)
        End Sub

        Public Sub PlaceOnGroundProperly()
            Position = Position.ToGround()
        End Sub

        Public Function GetPedOnSeat(ByVal seat As VehicleSeat) As Ped
            ' Only the driver seat is known; every other seat gives Nothing even when a ped warped
            ' into it.
            If seat = VehicleSeat.Driver AndAlso driver IsNot Nothing AndAlso driver.seated AndAlso driver.CurrentVehicle Is Me Then Return driver
            Return Nothing
        End Function
    End Class

    Public Class Ped
        Inherits Entity
        Friend seated As Boolean = False
        Private inVehicle As Vehicle = Nothing
        Private armour As Integer = 0
        Public Property WantedByPolice As Boolean = True
        Public Property PreventRagdoll As Boolean = False
        Public ReadOnly Property Task As New TaskCollection(Me)
        Public ReadOnly Property Weapons As New WeaponCollection(Me)

        Friend Sub New(ByVal position As Vector3, Optional ByVal model As String = "m_y_cop")
            MyBase.New(model, position, 200)
        End Sub

        ''' <summary>A seated ped is where its vehicle is.</summary>
        Public Overrides Property Position As Vector3
            Get
                If seated AndAlso CurrentVehicle IsNot Nothing Then Return CurrentVehicle.Position
                Return MyBase.Position
            End Get
            Set(ByVal value As Vector3)
                MyBase.Position = value
            End Set
        End Property

        Public Property Armor As Integer
            Get
                Return armour
            End Get
            Set(ByVal value As Integer)
                armour = value
                Game.Log("Armor " & ToString() & " = " & value)
            End Set
        End Property

        ''' <summary>Set alone (by the host) it means getting in or out, not seated.</summary>
        Public Property CurrentVehicle As Vehicle
            Get
                Return inVehicle
            End Get
            Set(ByVal value As Vehicle)
                inVehicle = value
                seated = False
            End Set
        End Property

        Public ReadOnly Property isInVehicle As Boolean
            Get
                Return seated
            End Get
        End Property

        Public ReadOnly Property isSittingInVehicle As Boolean
            Get
                Return seated
            End Get
        End Property

        Public Sub WarpIntoVehicle(ByVal vehicle As Vehicle, ByVal seat As VehicleSeat)
            Detach()
            CurrentVehicle = vehicle
            seated = True
            If seat = VehicleSeat.Driver Then vehicle.driver = Me
            Game.Log(ToString() & " seated in " & vehicle.ToString() & " as " & seat.ToString())
        End Sub

        Public Sub AttachTo(ByVal vehicle As Vehicle, ByVal offset As Vector3)
            seated = False
            CurrentVehicle = Nothing
            attachedTo = vehicle
            attachOffset = offset
            Game.Log(ToString() & " attached to " & vehicle.ToString())
        End Sub

        ''' <summary>
        ''' No ragdoll happens here; the duration is only printed and untilStopped is ignored.
        ''' </summary>
        Public Sub ForceRagdoll(ByVal duration As Integer, ByVal untilStopped As Boolean)
            Game.Log("ForceRagdoll " & ToString() & " " & duration)
        End Sub
    End Class

    Public Class TaskCollection
        Private ReadOnly ped As Ped

        Friend Sub New(ByVal ped As Ped)
            Me.ped = ped
        End Sub

        ''' <summary>
        ''' No tasks are tracked here, so clearing only prints a line.
        ''' </summary>
        Public Sub ClearAllImmediately()
            Game.Log("ClearAllImmediately " & ped.ToString())
        End Sub

        Public Sub WarpIntoVehicle(ByVal vehicle As Vehicle, ByVal seat As VehicleSeat)
            ped.WarpIntoVehicle(vehicle, seat)
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly ped As Ped

        Friend Sub New(ByVal ped As Ped)
            Me.ped = ped
        End Sub

        Default Public ReadOnly Property Item(ByVal w As Weapon) As WeaponInfo
            Get
                Return New WeaponInfo(ped, w)
            End Get
        End Property

        ''' <summary>
        ''' No weapons are tracked here; RemoveAll, Ammo and Select only print.
        ''' </summary>
        Public Sub RemoveAll()
            Game.Log("RemoveAll weapons of " & ped.ToString())
        End Sub
    End Class

    Public Class WeaponInfo
        Private ReadOnly text As String

        Friend Sub New(ByVal ped As Ped, ByVal w As Weapon)
            text = w.ToString() & " of " & ped.ToString()
        End Sub

        Public WriteOnly Property Ammo As Integer
            Set(ByVal value As Integer)
                Game.Log("Ammo " & text & " = " & value)
            End Set
        End Property

        Public Sub [Select]()
            Game.Log("Select " & text)
        End Sub
    End Class

    Public Class [Object]
        Inherits Entity
        Friend collision As Boolean = True
        Friend recordsCollisions As Boolean = False

        Friend Sub New(ByVal model As Model, ByVal position As Vector3)
            MyBase.New(model, position, 1000)
        End Sub

        ''' <summary>
        ''' The rotation argument is ignored; the object keeps its own Rotation.
        ''' </summary>
        Public Sub AttachToVehicle(ByVal vehicle As Vehicle, ByVal offset As Vector3, ByVal rotation As Vector3)
            attachedTo = vehicle
            attachOffset = offset
            Game.Log(ToString() & " attached to " & vehicle.ToString() & " at " & offset.ToString())
        End Sub
    End Class

    Public Class Blip
        Friend Deleted As Boolean = False
        Private ReadOnly owner As Entity
        Public Property Friendly As Boolean = True
        Private blipColor As BlipColor

        Friend Sub New(ByVal owner As Entity)
            Me.owner = owner
            Game.Log("blip on " & owner.ToString())
        End Sub

        Public Property Color As BlipColor
            Get
                Return blipColor
            End Get
            Set(ByVal value As BlipColor)
                blipColor = value
                Game.Log("blip on " & owner.ToString() & " color " & value.ToString())
            End Set
        End Property

        Public Sub Delete()
            Deleted = True
            Game.Log("blip deleted from " & owner.ToString())
        End Sub
    End Class

End Namespace
