''' <summary>
''' The line's upkeep: drivers, stray coaches, spacing, riders far away, and the abort.
''' </summary>
Public Class UpkeepTests

    <Fact>
    Sub ALineBusInRangeWithoutDriverGetsANewOneAndGoesOn()
        ' The player waits at stop 2, so the bus stays in range when its driver is deleted.
        Dim Line As Coach2.Coach2 = Started(2)
        Dim bus As Vehicle = BusAt(Line, 2)
        Assert.True(Until(Function() Not Line.IsStopped(bus), 20))
        bus.Driver.Delete()

        ' Within one refresh a new driver of the transport model is seated, and on the next frame
        ' the bus is moving again.
        Run("tick 30")
        Assert.True(Entity.Exists(bus.Driver) And bus.Driver.Model = PedHash.GentransportSMM)
        Run("tick 1")
        Assert.True(bus.Speed > 0)
    End Sub

    <Fact>
    Sub StrayCoachesNearThePlayerAreRemovedWhileTheSettingIsOn()
        Dim Line As Coach2.Coach2 = Started(2)
        Dim bus As Vehicle = BusAt(Line, 2)
        Dim here As Vector3 = Line.VinewoodSign1
        ' The stray coach has a driver and stands 30 units east. The second coach is entered by
        ' the player, so it must survive as the player's own.
        Run("vehicle coach " & Vector(here + New Vector3(30, 0, 0)) & " driver", "vehicle coach " & Vector(here + New Vector3(0, 30, 0)), "player " & Vector(here + New Vector3(0, 30, 0)), "enter")
        Dim stray As Vehicle = World.GetNearbyVehicles(here + New Vector3(30, 0, 0), 1).Single()
        Dim people As Ped() = {stray.Driver, stray.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat2)}
        Dim mine As Vehicle = Game.Player.Character.LastVehicle

        Run("tick 30")
        Assert.False(Entity.Exists(stray))
        Assert.All(people, Sub(ped) Assert.False(Entity.Exists(ped)))
        Assert.True(Entity.Exists(mine) And Entity.Exists(bus))

        WithSettings(Sub()
                         ' With the setting off, a driven coach 30 units from the player, who is
                         ' at 0 0 0, must still be there after a refresh.
                         Started()
                         Run("vehicle coach 30 0 0 driver", "tick 30")
                         Assert.Single(World.GetNearbyVehicles(New Vector3(30, 0, 0), 1))
                     End Sub, "DELETEUNUSEDBUSES=False")
    End Sub

    <Fact>
    Sub ABusOutOfStepIsRemovedAndItsSlotFilledAgain()
        ' The player stands at stop 14. The test waits until buses 2 to 4 exist before rearranging
        ' them.
        Dim Line As Coach2.Coach2 = Started(14)
        Assert.True(Until(Function() {Line.bl1n2, Line.bl1n3, Line.bl1n4}.All(AddressOf Entity.Exists), 100))
        ' Bus 1 goes to stop 2, so bus 2 at stop 12 is out of step. Bus 3 at stop 14 is in the
        ' player's range, and bus 4 is at stop 23, the terminal.
        BusAt(Line, 2)
        Dim removed As Vehicle = Place(Line, Line.bl1n2, 12)
        Dim people As Ped() = {removed.Driver, removed.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat2)}
        removed.AddBlip()
        Dim InRange As Vehicle = Place(Line, Line.bl1n3, 14)
        Dim AtTerminal As Vehicle = Place(Line, Line.bl1n4, 23)

        ' One refresh removes the out-of-step bus together with its driver, its rider and its
        ' blip, while the others stay.
        Run("tick 30")
        Assert.False(Entity.Exists(removed))
        Assert.All(people, Sub(ped) Assert.False(Entity.Exists(ped)))
        Assert.False(removed.CurrentBlip.Exists())
        Assert.True(Entity.Exists(Line.bl1n1) And Entity.Exists(InRange) And Entity.Exists(AtTerminal))

        ' The emptied slot must be filled with a new vehicle within 20 refreshes.
        Assert.True(Until(Function() Line.bl1n2 <> removed, 20))

        ' Across LSIA the gap is counted the short way round: with bus 1 at stop 0, bus 2 (its place
        ' stop 2) at stop 22 and bus 10 (its place stop 21) at stop 0 stay.
        Assert.True(Until(Function() Entity.Exists(Line.bl1n2) And Entity.Exists(Line.bl1n10), 100))
        BusAt(Line, 0)
        Dim Behind As Vehicle = Place(Line, Line.bl1n2, 22)
        Dim Ahead As Vehicle = Place(Line, Line.bl1n10, 0)
        ' Both buses must still exist after a full refresh.
        Run("tick 30")
        Assert.True(Entity.Exists(Behind) And Entity.Exists(Ahead))
    End Sub

    <Fact>
    Sub ABusFarAwayGetsRidersAndLosesThemFurtherOut()
        Dim Line As Coach2.Coach2 = Started()
        Dim bus As Vehicle = BusAt(Line, 2)
        ' The player moves 300 units away from the stopped bus, and the bus gains riders within 20
        ' refreshes.
        Run("tick 30", "player " & Vector(Line.VinewoodSign1 + New Vector3(300, 0, 0)))
        Assert.True(Until(Function() bus.PassengerCount > 0, 20))
        Dim riders As Ped() = bus.Passengers
        ' Riders fill the back seats in order from ExtraSeat2, matching the order of Passengers.
        For seat As Integer = 0 To riders.Length - 1
            Assert.True(bus.GetPedOnSeat(VehicleSeat.ExtraSeat2 + seat) = riders(seat))
        Next

        ' At 360 units away the riders are taken off and deleted within one refresh.
        Run("player " & Vector(Line.VinewoodSign1 + New Vector3(360, 0, 0)), "tick 30")
        Assert.Equal(0, bus.PassengerCount)
        Assert.All(riders, Sub(ped) Assert.False(Entity.Exists(ped)))
    End Sub

    <Fact>
    Sub AbortingRemovesEveryCoachWithItsPeopleAndStopsTheLine()
        Dim Line As Coach2.Coach2 = Started()
        ' A driven coach far off at 5000 5000 is added to check that the abort removes coaches
        ' that are not the line's as well.
        Run("vehicle coach 5000 5000 0 driver")
        Line.bl1n1.CreateRandomPedOnSeat(VehicleSeat.ExtraSeat2)

        Run("abort")
        Assert.Empty(World.GetAllVehicles())
        ' After the abort only the player is left among the peds.
        Assert.Equal({Game.Player.Character}, World.GetNearbyPeds(New Vector3(0, 0, 0), 100000))
        ' Calling Update directly for 60 frames after the abort must not bring any coach back.
        For frame As Integer = 1 To 60
            Line.Update(Nothing, EventArgs.Empty)
        Next
        Assert.Empty(World.GetAllVehicles())
    End Sub

    <Fact>
    Sub AbortingBeforeTheLineStartsRemovesTheCoachesAsWell()
        Start()
        ' A single frame in, before any bus is made, the abort still deletes the driven coach.
        Assert.Contains("aborted: Coach2", Run("vehicle coach 0 0 0 driver", "tick 1", "abort"))
        Assert.Empty(World.GetAllVehicles())
    End Sub

End Class
