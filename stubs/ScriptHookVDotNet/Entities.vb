' Stand-in for GTA V and its script host ScriptHookVDotNet (v2 API): the entities of the plain world
' that World.vb holds, with the members that the script calls.
Namespace GTA

    Public Enum VehicleHash As UInteger
        Coach = 2222034228UI
    End Enum

    Public Enum PedHash As UInteger
        GentransportSMM = 411102470UI
    End Enum

    Public Enum VehicleSeat
        Driver = -1
        Passenger = 0
        RightFront = 0
        LeftRear = 1
        RightRear = 2
        ExtraSeat1 = 3
        ExtraSeat2 = 4
        ExtraSeat3 = 5
        ExtraSeat4 = 6
        ExtraSeat5 = 7
        ExtraSeat6 = 8
    End Enum

    Public Enum VehicleDoor
        FrontLeftDoor
    End Enum

    Public Enum VehicleClass
        Cycles = 13
    End Enum

    Public Enum LeaveVehicleFlags
        LeaveDoorOpen = 256
    End Enum

    Public Enum BlipSprite
        Bus = 513
    End Enum

    Public Enum BlipColor
        White
    End Enum

    ''' <summary>
    ''' A model is the game's hash of its lower-case name (Jenkins one-at-a-time).
    ''' </summary>
    Public Structure Model
        Friend ReadOnly Hash As UInteger
        Friend ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name.ToLowerInvariant()
            For Each c As Char In Me.Name
                Hash = CUInt((CULng(Hash) + AscW(c)) And &HFFFFFFFFUL)
                Hash = CUInt((CULng(Hash) + (CULng(Hash) << 10)) And &HFFFFFFFFUL)
                Hash = Hash Xor (Hash >> 6)
            Next
            Hash = CUInt((CULng(Hash) + (CULng(Hash) << 3)) And &HFFFFFFFFUL)
            Hash = Hash Xor (Hash >> 11)
            Hash = CUInt((CULng(Hash) + (CULng(Hash) << 15)) And &HFFFFFFFFUL)
        End Sub

        Private Sub New(hash As UInteger, name As String)
            Me.Hash = hash
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public Shared Widening Operator CType(hash As VehicleHash) As Model
            Return New Model(hash, hash.ToString().ToLowerInvariant())
        End Operator

        Public Shared Widening Operator CType(hash As PedHash) As Model
            Return New Model(hash, hash.ToString())
        End Operator

        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return a.Hash = b.Hash
        End Operator

        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return a.Hash <> b.Hash
        End Operator
    End Structure

    Public Class Blip
        Friend ReadOnly Owner As Entity
        Public Property Sprite As BlipSprite
        Public Property Scale As Single
        Public Property Color As BlipColor
        Public Property IsFlashing As Boolean

        Friend Sub New(owner As Entity)
            Me.Owner = owner
        End Sub

        Public Function Exists() As Boolean
            Return Owner IsNot Nothing AndAlso Owner.Blip Is Me
        End Function

        Public Sub Remove()
            If Exists() Then Owner.Blip = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' An entity in the world has a handle above 0. A lookup that finds nothing gives an entity with
    ''' handle 0 that does not exist and on which every member is harmless.
    ''' </summary>
    Public MustInherit Class Entity
        Friend Handle As Integer
        Friend InWorld As Boolean
        Friend ReadOnly Kind As Model
        Friend Place As Vector3
        Friend Parent As Entity
        Friend Offset As Vector3
        Friend Blip As Blip

        Friend Sub New(kind As Model)
            Me.Kind = kind
        End Sub

        Public Shared Function Exists(entity As Entity) As Boolean
            Return entity IsNot Nothing AndAlso entity.InWorld
        End Function

        Public Overridable Property Position As Vector3
            Get
                If Parent IsNot Nothing Then Return Parent.Position + Offset
                Return Place
            End Get
            Set(value As Vector3)
                Place = value
            End Set
        End Property

        Public ReadOnly Property Model As Model
            Get
                Return Kind
            End Get
        End Property

        Public ReadOnly Property CurrentBlip As Blip
            Get
                Return If(Blip, New Blip(Nothing))
            End Get
        End Property

        Public Function AddBlip() As Blip
            If InWorld Then Blip = New Blip(Me)
            Return CurrentBlip
        End Function

        Public Overridable Sub Delete()
            InWorld = False
            Blip = Nothing
            World.Entities.Remove(Me)
        End Sub

        ''' <summary>
        ''' The plain world has no population of its own to hand the entity back to.
        ''' </summary>
        Public Sub MarkAsNoLongerNeeded()
        End Sub

        ''' <summary>
        ''' The attached entity follows its parent at the offset; bone and rotation are not modelled.
        ''' </summary>
        Public Sub AttachTo(entity As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
            If InWorld AndAlso Exists(entity) Then
                Parent = entity
                Offset = position
            End If
        End Sub

        Public Sub Detach()
            Place = Position
            Parent = Nothing
        End Sub

        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.Handle = b.Handle
        End Operator

        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function Equals(other As Object) As Boolean
            Return TypeOf other Is Entity AndAlso Me = DirectCast(other, Entity)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Handle
        End Function
    End Class

    Friend Enum Job
        None
        Drive
        Enter
        Leave
    End Enum

    Public Class Ped
        Inherits Entity

        Friend Seated As Vehicle
        Friend Seat As VehicleSeat
        Friend Last As Vehicle
        Friend Walking As Vector3
        Friend Job As Job
        Friend JobVehicle As Vehicle
        Friend JobSeat As VehicleSeat
        Friend JobTarget As Vector3
        Friend JobRadius, JobSpeed As Single
        Friend ReadOnly Attributes As New Dictionary(Of String, Object)

        Public Property AlwaysKeepTask As Boolean
        Public Property CanBeDraggedOutOfVehicle As Boolean = True

        Friend Sub New(kind As Model)
            MyBase.New(kind)
        End Sub

        Public ReadOnly Property Task As Tasks
            Get
                Return New Tasks(Me)
            End Get
        End Property

        ''' <summary>
        ''' The stand-in world has people only; it makes no animals.
        ''' </summary>
        Public ReadOnly Property IsHuman As Boolean
            Get
                Return InWorld
            End Get
        End Property

        Public ReadOnly Property Velocity As Vector3
            Get
                Return Walking
            End Get
        End Property

        Public Overrides Property Position As Vector3
            Get
                If Seated IsNot Nothing Then Return Seated.Position
                Return MyBase.Position
            End Get
            Set(value As Vector3)
                Unseat()
                MyBase.Position = value
            End Set
        End Property

        Public Function IsInVehicle() As Boolean
            Return Seated IsNot Nothing
        End Function

        Public ReadOnly Property IsGettingIntoAVehicle As Boolean
            Get
                Return Job = Job.Enter
            End Get
        End Property

        Public Function GetVehicleIsTryingToEnter() As Vehicle
            Return If(Job = Job.Enter, JobVehicle, New Vehicle(Nothing))
        End Function

        Public ReadOnly Property LastVehicle As Vehicle
            Get
                Return If(Last, New Vehicle(Nothing))
            End Get
        End Property

        ''' <summary>
        ''' Puts the ped in the seat at once; whoever sat there is put out beside the vehicle.
        ''' </summary>
        Public Sub SetIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            If Not InWorld OrElse Not vehicle.HasSeat(seat) Then Return
            Dim before As Ped = vehicle.GetPedOnSeat(seat)
            If before IsNot Me Then before.Position = vehicle.Beside()
            Unseat()
            vehicle.Seats(seat) = Me
            Seated = vehicle
            Me.Seat = seat
            Last = vehicle
            Walking = Nothing
        End Sub

        Friend Sub Unseat()
            If Seated IsNot Nothing Then
                Place = Seated.Position
                Seated.Seats.Remove(Seat)
                Seated = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The player's character cannot be deleted, as in the game.
        ''' </summary>
        Public Overrides Sub Delete()
            If Me Is Game.Player.Character Then Return
            Unseat()
            MyBase.Delete()
        End Sub
    End Class

    Public Class Tasks
        Private ReadOnly Ped As Ped

        Friend Sub New(ped As Ped)
            Me.Ped = ped
        End Sub

        ''' <summary>
        ''' The ped, as the vehicle's driver, drives it straight to the position and halts within the
        ''' radius; the driving style is not modelled.
        ''' </summary>
        Public Sub DriveTo(vehicle As Vehicle, position As Vector3, radius As Single, speed As Single, drivingstyle As Integer)
            Ped.Job = Job.Drive
            Ped.JobVehicle = vehicle
            Ped.JobTarget = position
            Ped.JobRadius = radius
            Ped.JobSpeed = speed
        End Sub

        ''' <summary>
        ''' The ped walks to the vehicle and takes the seat if it is free when it gets there.
        ''' </summary>
        Public Sub EnterVehicle(vehicle As Vehicle, seat As VehicleSeat, Optional timeout As Integer = -1, Optional speed As Single = 1)
            ' The timeout and speed arguments are ignored. The ped always walks at World.WalkSpeed
            ' and never gives up, while in the game a timeout ends the attempt and a higher speed
            ' makes the ped run.
            Ped.Job = Job.Enter
            Ped.JobVehicle = vehicle
            Ped.JobSeat = seat
        End Sub

        ''' <summary>
        ''' The ped gets out in the next frame and stands beside the vehicle.
        ''' </summary>
        Public Sub LeaveVehicle(vehicle As Vehicle, flags As LeaveVehicleFlags)
            ' The flags are ignored and no door is opened. In the game, LeaveDoorOpen leaves the
            ' vehicle's door open.
            Ped.Job = Job.Leave
            Ped.JobVehicle = vehicle
        End Sub

        Public Sub ClearAll()
            Ped.Job = Job.None
            Ped.Walking = Nothing
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Friend ReadOnly Seats As New SortedDictionary(Of VehicleSeat, Ped)
        Friend ReadOnly OpenDoors As New HashSet(Of VehicleDoor)
        Friend Moving As Single

        Public Property RightIndicatorLightOn As Boolean

        Friend Sub New(kind As Model)
            MyBase.New(kind)
        End Sub

        Public ReadOnly Property Speed As Single
            Get
                ' The speed asked of the driver is taken at once, in any frame where the vehicle
                ' still lies beyond the radius; otherwise the value is 0. The game gives the
                ' measured speed, which rises and falls gradually.
                Return Moving
            End Get
        End Property

        Public ReadOnly Property ClassType As VehicleClass
            Get
                For Each bike As String In {"bmx", "cruiser", "fixter", "scorcher", "tribike", "tribike2", "tribike3"}
                    If Model = bike Then Return VehicleClass.Cycles
                Next
                ' Nothing here is VehicleClass 0, so every model except the listed bicycles reads
                ' as that one class. The game gives each model its own class.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A coach seats passengers up to ExtraSeat6, a bicycle only its rider, any other vehicle three.
        ''' </summary>
        Friend Function HasSeat(seat As VehicleSeat) As Boolean
            If Not InWorld Then Return False
            Dim passengers As Integer = If(Model = VehicleHash.Coach, 9, If(ClassType = VehicleClass.Cycles, 0, 3))
            Return seat = VehicleSeat.Driver OrElse (seat >= 0 AndAlso seat < passengers)
        End Function

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Dim ped As Ped = Nothing
            Return If(Seats.TryGetValue(seat, ped), ped, New Ped(Nothing))
        End Function

        Public Function IsSeatFree(seat As VehicleSeat) As Boolean
            Return HasSeat(seat) AndAlso Not Seats.ContainsKey(seat)
        End Function

        Public ReadOnly Property Driver As Ped
            Get
                Return GetPedOnSeat(VehicleSeat.Driver)
            End Get
        End Property

        Public ReadOnly Property Passengers As Ped()
            Get
                Return Seats.Where(Function(s) s.Key <> VehicleSeat.Driver).Select(Function(s) s.Value).ToArray()
            End Get
        End Property

        Public ReadOnly Property PassengerCount As Integer
            Get
                Return Passengers.Length
            End Get
        End Property

        Public Function CreateRandomPedOnSeat(seat As VehicleSeat) As Ped
            If Not IsSeatFree(seat) Then Return New Ped(Nothing)
            ' The ped always has the fixed ambient model here, while the game picks a random ped
            ' model for the seat.
            Dim ped As Ped = World.CreatePed(World.AmbientPed, Position, 0)
            ped.SetIntoVehicle(Me, seat)
            Return ped
        End Function

        ''' <summary>
        ''' The loose and instantly arguments are ignored, and the door counts as open within the
        ''' same call.
        ''' </summary>
        Public Sub OpenDoor(door As VehicleDoor, loose As Boolean, instantly As Boolean)
            OpenDoors.Add(door)
        End Sub

        Public Sub CloseDoor(door As VehicleDoor, instantly As Boolean)
            OpenDoors.Remove(door)
        End Sub

        Public Function IsDoorOpen(door As VehicleDoor) As Boolean
            Return OpenDoors.Contains(door)
        End Function

        ''' <summary>
        ''' Where a ped that gets out, or is put out, stands.
        ''' </summary>
        Friend Function Beside() As Vector3
            Return Position + New Vector3(-2, 0, 0)
        End Function

        ''' <summary>
        ''' Whoever sits in the vehicle is left standing where it was.
        ''' </summary>
        Public Overrides Sub Delete()
            For Each ped As Ped In Seats.Values.ToList()
                ped.Unseat()
            Next
            MyBase.Delete()
        End Sub
    End Class

End Namespace
