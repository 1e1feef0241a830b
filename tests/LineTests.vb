''' <summary>
''' The line itself: SpawnBuses, TaskBusesToFollowStationSeries and SkipTrack as Update runs them.
''' </summary>
Public Class LineTests

    ''' <summary>
    ''' Buses first appear on frame 1531: after 1530 frames the world is still empty, and one more
    ''' frame brings bus 1.
    ''' </summary>
    <Fact>
    Sub TheTenCoachesAppearAtStopsOutOfRangeWithDrivers()
        Dim Line As Coach2.Coach2 = Start()
        ' The slots are read afresh on each call because the line fills them over later frames.
        Dim Slots As Func(Of Vehicle()) = Function() {Line.bl1n1, Line.bl1n2, Line.bl1n3, Line.bl1n4, Line.bl1n5, Line.bl1n6, Line.bl1n7, Line.bl1n8, Line.bl1n9, Line.bl1n10}
        Run("tick 1530")
        Assert.Empty(World.GetAllVehicles())

        Run("tick 1")
        Assert.True(Entity.Exists(Line.bl1n1))
        ' Every bus made so far must stand stopped on the stop before its next one, more than 250
        ' units from the player, with a driver of the transport model.
        For Each bus As Vehicle In Slots().Where(AddressOf Entity.Exists)
            Assert.True(Line.IsStopped(bus))
            Assert.Equal(Line.NextStation(Line.CurrentStationIndex(bus), 1), bus.Position)
            Assert.True(bus.Position.DistanceTo(Game.Player.Character.Position) > 250)
            Assert.True(bus.Driver.Model = PedHash.GentransportSMM)
        Next
        ' The remaining slots may take up to 100 refreshes (3000 frames) to fill.
        Assert.True(Until(Function() Slots().All(AddressOf Entity.Exists), 100))
    End Sub

    <Fact>
    Sub ABusDrivesToTheNextStopStopsThereAndLeavesAfterTheWait()
        ' Placed at stop 1, the bus has stop 2 as its next stop.
        Dim Line As Coach2.Coach2 = Started()
        Dim bus As Vehicle = BusAt(Line, 1)

        Run("tick 400")
        Assert.True(Line.IsStopped(bus))
        ' After its wait the bus must leave within three refreshes, with its front left door shut
        ' while it drives.
        Assert.True(Until(Function() Not Line.IsStopped(bus), 3))
        Assert.False(bus.IsDoorOpen(VehicleDoor.FrontLeftDoor))

        Assert.True(Until(Function() Line.IsStopped(bus), 150))
        ' Arrival moves the next stop on from 2 to 3, so stop 2 is VinewoodSign1.
        Assert.True(bus.Position.DistanceTo(Line.VinewoodSign1) <= Line.Radius)
        Assert.Equal(3, Line.NextStationIndex(bus))
        Assert.True(bus.RightIndicatorLightOn)
        Run("tick 30")
        ' The door opens within 30 frames of stopping, after the right indicator has come on.
        Assert.True(bus.IsDoorOpen(VehicleDoor.FrontLeftDoor))
    End Sub

    <Fact>
    Sub AWaypointChainBringsTheBusToItsStop()
        Dim Line As Coach2.Coach2 = Started()
        Dim bus As Vehicle = BusAt(Line, 0)
        Dim closest As Single = Single.MaxValue

        ' The closest distance to the fix3 waypoint is tracked on each refresh while the bus
        ' drives from stop 0 to stop 1, which is Downtown1. This is why the next stop index is
        ' checked for 2.
        Assert.True(Until(Function()
                              closest = System.Math.Min(closest, bus.Position.DistanceTo(Line.fix3))
                              Return Line.IsStopped(bus) And Line.NextStationIndex(bus) = 2
                          End Function, 300))
        ' Passing within 32 units of fix3 shows that the bus followed the waypoint chain rather
        ' than some other route.
        Assert.True(closest <= 32)
        Assert.True(bus.Position.DistanceTo(Line.Downtown1) <= Line.Radius)
    End Sub

    <Fact>
    Sub AtTheLastTerminalAllRidersGetOffAndTheBusGoesOnToStopZero()
        Dim Line As Coach2.Coach2 = Started()
        ' The player is kept 100 units north of LSIA1 so that the stop is in range.
        Run("player " & Vector(Line.LSIA1 + New Vector3(0, 100, 0)))
        ' Approaching marks the bus as tasked to stop 23, 60 units north of it. Place's Mod 24
        ' means that arriving there makes 0 the next stop.
        Dim bus As Vehicle = Approaching(Line, Line.bl1n1, 23, New Vector3(0, 60, 0))
        Dim riders As Ped() = {bus.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat2), bus.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat3), bus.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat4)}

        Assert.True(Until(Function() Line.IsStopped(bus), 40))
        Assert.Equal(0, Line.NextStationIndex(bus))
        ' Stop 23 must count as a terminal, so every rider has to leave, including the three added
        ' riders.
        Assert.True(Line.IsTerminal(Line.CurrentStationIndex(bus), 1))
        Assert.True(Until(Function() bus.PassengerCount = 0, 40))
        Assert.All(riders, Sub(rider) Assert.False(rider.IsInVehicle()))

        Assert.True(Until(Function() Not Line.IsStopped(bus), 40))
        ' The bus then drives on and stops at stop 0, which advances the next stop to 1.
        Assert.True(Until(Function() Line.IsStopped(bus), 40))
        Assert.Equal(1, Line.NextStationIndex(bus))
    End Sub

    <Fact>
    Sub AWaitingPedBoardsAndSitsInTheBack()
        Dim Line As Coach2.Coach2 = Started()
        Dim bus As Vehicle = BusAt(Line, 5)
        ' The player stands 30 units from Airfield1 and the waiting ped 10 units from it. The
        ' 1-unit search on the next line finds that ped alone.
        Run("player " & Vector(Line.Airfield1 + New Vector3(0, 30, 0)), "ped " & Vector(Line.Airfield1 + New Vector3(10, 0, 0)))
        Dim ped As Ped = World.GetNearbyPeds(Line.Airfield1 + New Vector3(10, 0, 0), 1).Single()

        ' The back seats are ExtraSeat2 through ExtraSeat6. The ped must take one of them, not the
        ' passenger seat, while the bus is still stopped.
        Dim Back As VehicleSeat() = {VehicleSeat.ExtraSeat2, VehicleSeat.ExtraSeat3, VehicleSeat.ExtraSeat4, VehicleSeat.ExtraSeat5, VehicleSeat.ExtraSeat6}
        Assert.True(Until(Function() Back.Any(Function(seat) bus.GetPedOnSeat(seat) = ped), 20))
        Assert.True(Line.IsStopped(bus))
    End Sub

    <Fact>
    Sub AtTerminal11TheLastRiderGetsOffAndAWaitingPedGetsOnInTheSameStand()
        Dim Line As Coach2.Coach2 = Started()
        Dim bus As Vehicle = Line.bl1n1
        Run("player " & Vector(Line.PaletoForest1 + New Vector3(0, 30, 0)))
        ' Other coaches and every ped on foot within 100 units are removed, so the added ped is
        ' the only one who can board.
        For Each other As Vehicle In World.GetAllVehicles().Where(Function(coach) coach <> bus)
            other.Delete()
        Next
        For Each standing As Ped In World.GetNearbyPeds(Line.PaletoForest1, 100).Where(Function(walker) Not walker.IsInVehicle())
            standing.Delete()
        Next
        Run("ped " & Vector(Line.PaletoForest1 + New Vector3(10, 0, 0)))
        Dim ped As Ped = World.GetNearbyPeds(Line.PaletoForest1 + New Vector3(10, 0, 0), 1).Single()
        ' The bus is set 60 units south of terminal 11, already tasked to it.
        Approaching(Line, bus, 11, New Vector3(0, -60, 0))
        Dim rider As Ped = bus.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat2)

        Assert.True(Until(Function() Line.IsStopped(bus), 40))
        ' The wait ends as soon as the bus leaves, changes stop, or takes the ped on board. The
        ' next assertion then requires that it was still stopped at stop 11, so the ped boarded
        ' during the same stand.
        Assert.True(Until(Function() Not Line.IsStopped(bus) Or Line.CurrentStationIndex(bus) <> 11 Or bus.Passengers.Contains(ped), 20))
        Assert.True(Line.IsStopped(bus) And Line.CurrentStationIndex(bus) = 11)
        Assert.False(rider.IsInVehicle())
    End Sub

    <Fact>
    Sub AStuckBusOutOfRangeIsPutOnItsStopAfterTheTimeOutButNotBefore()
        Dim Line As Coach2.Coach2 = Started()
        Dim bus As Vehicle = BusAt(Line, 1)
        Assert.True(Until(Function() Not Line.IsStopped(bus), 20))
        ' Deleting the driver leaves the bus standing where it is, somewhere out of the player's
        ' range.
        bus.Driver.Delete()
        Dim standing As Vector3 = bus.Position

        ' The tick count brings Timer to TimerSet(bus) + NextStationTimeOut * 30 + 1, assuming
        ' Timer rises by one per frame. The bus must not have moved by then, and one frame later
        ' it must be on its stop.
        Run("tick " & (Line.TimerSet(bus) + Line.NextStationTimeOut * 30 + 1 - Line.Timer))
        Assert.Equal(standing, bus.Position)
        Run("tick 1")
        Assert.Equal(Line.VinewoodSign1, bus.Position)
        Assert.True(Until(Function() Line.IsStopped(bus), 2))
        Assert.Equal(3, Line.NextStationIndex(bus))
    End Sub

End Class
