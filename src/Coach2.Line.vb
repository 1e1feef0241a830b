Partial Public Class Coach2

    ''' <summary>
    ''' Makes a new coach, with a driver, at a stop out of the player's range for every slot of Buses
    ''' whose coach does not exist, and starts that slot afresh as stopped at that stop.
    ''' </summary>
    Public Sub SpawnBuses()

        For Each bus As Vehicle In Buses

            If Not Entity.Exists(bus) Then

                Dim SpawnStationIndex As Integer = FreeNextSpawnStationIndex(1)

                If Not IsInRange(NextStation(SpawnStationIndex, 1)) Then
                    SpawnBus(bus, NextStation(SpawnStationIndex, 1), StationHeading(NextStation(SpawnStationIndex, 1)))

                    Dim newdriver As Ped = World.CreatePed(PedHash.GentransportSMM, origin, 20)
                    newdriver.SetIntoVehicle(SpawnedBus, VehicleSeat.Driver)
                    newdriver.CanBeDraggedOutOfVehicle = False
                    newdriver.AlwaysKeepTask = True
                    StopPedFlee(newdriver)

                    IsStopped(SpawnedBus) = True
                    NextStationIndex(SpawnedBus) = (SpawnStationIndex + 1) Mod (TerminalStationIndex(1) + 1)
                    IsTasked(SpawnedBus) = False
                    LastTaskedFixIndex(SpawnedBus) = 0
                    Interval(SpawnedBus) = 0
                    ExitNumber(SpawnedBus) = 0
                    TimerSet(SpawnedBus) = 0
                    ClientsEntering(SpawnedBus) = False
                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Each refresh: a stopped bus serves its stop and leaves once the wait is over, a moving bus is
    ''' sent to its next stop, and a bus near that stop is driven onto it and stops there.
    ''' </summary>
    Public Sub TaskBusesToFollowStationSeries()

        For Each bus As Vehicle In WorkingBusesCurrent

            If Entity.Exists(bus) Then

                SpawnClientsInBus(bus)
                ClearBusOutOfRange(bus)

                If IsStopped(bus) Then

                    ClientEnterBus(bus)
                    ClientExitBus(bus)

                    If ClientsEntering(bus) Then
                        CheckClientEnteringBus(bus)
                    End If

                    RegroupBusSeats(bus)

                    Interval(bus) = Interval(bus) + RefreshTime

                    If Interval(bus) > WaitTime * 30 And ExitNumber(bus) = 0 And Not ClientsEntering(bus) Then
                        IsStopped(bus) = False
                        IsTasked(bus) = False
                        LastTaskedFixIndex(bus) = 0
                        Interval(bus) = 0
                        ToggleBlinker(bus, False)
                        bus.CloseDoor(VehicleDoor.FrontLeftDoor, False)
                        TimerSet(bus) = Timer
                    End If

                ElseIf Not IsTasked(bus) Then

                    If IsTrackInProblem(NextStationIndex(bus), Line(bus)) Then
                        FixTrack(bus)
                    Else
                        bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(bus, NextStation(NextStationIndex(bus), Line(bus)), Radius, Speed, DrivingStyle)
                        IsTasked(bus) = True
                    End If

                ElseIf IsNear(bus, NextStation(NextStationIndex(bus), Line(bus))) Then

                    If bus.Speed = 0 And bus.Position.DistanceTo(NextStation(NextStationIndex(bus), Line(bus))) <= Radius Then
                        IsStopped(bus) = True
                        NextStationIndex(bus) = (NextStationIndex(bus) + 1) Mod (TerminalStationIndex(Line(bus)) + 1)
                        Interval(bus) = 0
                        ToggleBlinker(bus, True)
                        TimerSet(bus) = 0
                    Else
                        bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(bus, NextStation(NextStationIndex(bus), Line(bus)), Radius, SpeedNear, DrivingStyleNear)
                    End If

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Puts a bus out of the player's range that has not reached its next stop within
    ''' NextStationTimeOut seconds of leaving the last one on that stop.
    ''' </summary>
    Public Sub SkipTrack()

        For Each bus As Vehicle In WorkingBuses

            If Entity.Exists(bus) Then
                If TimerSet(bus) <> 0 And Timer - TimerSet(bus) > NextStationTimeOut * 30 And Not IsInRange(bus.Position) Then
                    bus.Position = NextStation(NextStationIndex(bus), Line(bus))
                    bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(bus, NextStation(NextStationIndex(bus), Line(bus)), Radius, SpeedNear, DrivingStyleNear)
                    IsTasked(bus) = True
                    TimerSet(bus) = Timer
                End If
            End If

        Next

    End Sub

End Class
