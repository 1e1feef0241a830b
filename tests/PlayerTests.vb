''' <summary>
''' What the player does with the line: boarding, the fare, the board at a stop, the sign on board
''' and the bike.
''' </summary>
Public Class PlayerTests
    ''' <summary>
    ''' This text is the "D" in blue that the board draws on some frames only. Its presence is used
    ''' to tell shown frames from hidden ones.
    ''' </summary>
    Private Const DOnBoard As String = "text ""D"" at 63,127 scale 1 colour 76,123,191,255 ChaletLondon centred"

    <Fact>
    Sub EnterSendsThePlayerToTheOpenCoachAndMovingCancels()
        Dim Line As Coach2.Coach2 = Started(2)
        Dim bus As Vehicle = BusAt(Line, 2)
        Dim player As Ped = Game.Player.Character
        ' The player waits 15 units from the stop for a refresh before pressing Enter. After that
        ' the player must be heading for the stopped coach.
        Run("player " & Vector(Line.VinewoodSign1 + New Vector3(0, 15, 0)), "tick 30", "control Enter", "tick 1")
        Assert.True(player.GetVehicleIsTryingToEnter() = bus)

        ' Any movement input cancels the walk to the coach, and boarding afterwards must still
        ' work.
        Run("control MoveUp", "tick 1")
        Assert.False(player.IsGettingIntoAVehicle)
        Assert.True(Board(bus))
    End Sub

    <Fact>
    Sub TheFareIsTakenOnceARide()
        Dim Line As Coach2.Coach2 = Started(2)
        Dim bus As Vehicle = BusAt(Line, 2)
        Assert.True(Board(bus))
        Run("tick 60")
        ' Sixty frames after boarding the money reads 985. Leaving and boarding again takes
        ' another 15, to 970, so each ride is charged once.
        Assert.Equal(985, Game.Player.Money)

        Run("leave", "tick 2")
        Assert.True(Board(bus))
        Assert.Equal(970, Game.Player.Money)
    End Sub

    <Fact>
    Sub TheBoardShowsTheStopTheTerminalAheadAndTheNearestBusAndItsBlip()
        ' GameFolder makes the current directory hold scripts\Coach2\Images, so the relative logo
        ' path is reported as found.
        GameFolder()
        Dim Line As Coach2.Coach2 = Started(2)
        Dim bus As Vehicle = BusAt(Line, 2)
        Run("control Context", "tick 2")
        Assert.True(Line.DisplayBD)

        Dim shown As New List(Of String)
        Dim hidden As Integer = 0
        ' Across 60 frames the "D" must be both shown and hidden at least once. The last shown
        ' frame is kept for the layout checks.
        For frame As Integer = 1 To 60
            Run("tick 1")
            If World.Drawn.Contains(DOnBoard) Then shown = World.Drawn.ToList() Else hidden += 1
        Next
        Assert.InRange(hidden, 1, 59)
        Assert.Contains("box at 13,13 size 400x163 colour 0,0,0,150", shown)
        Assert.Contains("texture .\\scripts\\Coach2\\Images\\Dashound_Logo.png at 161,30 size 102x34 found", shown)
        Assert.Contains("text ""Vinewood Sign"" at 213,79 scale 1 colour 255,255,255,255 Monospace centred", shown)
        Assert.Contains("text ""1"" at 84,127 scale 1 colour 237,54,50,255 ChaletLondon centred", shown)
        Assert.Contains("text ""Paleto Forest"" at 125,140 scale 0.5 colour 255,255,255,255 Monospace", shown)
        Assert.Contains("text ""0"" at 373,140 scale 0.5 colour 255,255,255,255 Monospace", shown)
        Assert.True(bus.CurrentBlip.Exists() And bus.CurrentBlip.Sprite = BlipSprite.Bus And bus.CurrentBlip.IsFlashing)

        ' Moving the player to 0 0 0, far from the stop, must hide the board and remove the bus's
        ' flashing blip on the next frame.
        Run("player 0 0 0", "tick 1")
        Assert.False(Line.DisplayBD)
        Assert.False(bus.CurrentBlip.Exists())

        ' Back at the stop, Context shows the board again and the blip returns within 15 frames. A
        ' second Context hides both.
        Run("player " & Vector(Line.VinewoodSign1), "control Context", "tick 15")
        Assert.True(bus.CurrentBlip.Exists())
        Run("control Context", "tick 1")
        Assert.False(Line.DisplayBD)
        Assert.False(bus.CurrentBlip.Exists())
    End Sub

    <Fact>
    Sub AtATerminalTheBoardReadsTerminalInRed()
        ' With the player at stop 11, the line under the stop name reads Terminal in red instead
        ' of the terminal ahead.
        Dim Line As Coach2.Coach2 = Started(11)
        Run("control Context", "tick 2")
        Assert.Contains("text ""Terminal"" at 125,140 scale 0.5 colour 255,0,0,255 Monospace", World.Drawn)
    End Sub

    <Fact>
    Sub RidingALineCoachShowsTheLineTheTerminalAheadAndTheComingStops()
        Dim Line As Coach2.Coach2 = Started(8)
        Dim bus As Vehicle = BusAt(Line, 8)
        Assert.True(Board(bus))
        Dim blinks As Integer = 0
        ' While the coach waits at stop 8, the next stop text at y 153 must blink during the 60
        ' frames.
        For frame As Integer = 1 To 60
            Run("tick 1")
            If World.Drawn.Contains("text ""Mount Gordo"" at 125,153 scale 0.5 colour 255,255,255,255 Monospace") Then blinks += 1
        Next
        Assert.InRange(blinks, 1, 59)

        Assert.True(Until(Function() Not Line.IsStopped(bus), 20))
        Run("tick 1")
        Assert.Contains("text ""1"" at 84,36 scale 1 colour 237,54,50,255 ChaletLondon centred", World.Drawn)
        Assert.Contains("text ""Paleto Forest"" at 269,38 scale 0.72 colour 255,255,255,255 Monospace centred", World.Drawn)
        ' Once the coach is moving, the small texts list the coming stops upwards in 20-unit steps
        ' (153, 133, 113). Each entry is cut at " scale" so that only the name and position are
        ' compared.
        Dim Coming As String() = World.Drawn.Where(Function(d) d.StartsWith("text") And d.Contains("scale 0.5")).ToArray()
        Assert.Equal({"text ""Procopio Beach"" at 125,153", "text ""Paleto Bay"" at 125,133", "text ""Paleto Forest"" at 125,113"}, Coming.Select(Function(d) d.Substring(0, d.IndexOf(" scale"))))
    End Sub

    <Fact>
    Sub TheBikeRidesOnTheCoachAndIsSetDownBesideIt()
        Dim Line As Coach2.Coach2 = Started(2)
        Dim bus As Vehicle = BusAt(Line, 2)
        Dim parking As Vector3 = Line.VinewoodSign1 + New Vector3(0, 8, 0)
        ' The player rides the bmx briefly and gets off. Thirty frames later the line must have
        ' recorded it as the last bike.
        Run("vehicle bmx " & Vector(parking), "player " & Vector(parking), "enter", "tick 1", "leave", "tick 30")
        Dim bike As Vehicle = World.GetNearbyVehicles(parking, 1).Single()
        Assert.True(Line.LastBike = bike)

        Assert.True(Board(bus))
        Run("tick 1")
        ' While the player rides, the bike is carried at the offset (-0.8, -0.8, -1.15) from the
        ' coach.
        Assert.Equal(bus.Position + New Vector3(-0.8, -0.8, -1.15), bike.Position)

        Run("leave", "tick 2")
        ' On leaving, the bike is set down at (2.2, 5, 0) from the coach, and the player gets onto
        ' it within five refreshes.
        Assert.Equal(bus.Position + New Vector3(2.2, 5, 0), bike.Position)
        Assert.True(Until(Function() bike.Driver = Game.Player.Character, 5))
    End Sub

End Class
