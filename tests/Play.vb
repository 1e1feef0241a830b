<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the stand-in host's commands against a Coach2 made on a fresh stand-in world, as the host
''' does with the scripts it loads.
''' </summary>
Module Play
    Public Scripts As List(Of Script)
    Public ReadOnly SettingsFile As String = Path.ChangeExtension(GetType(Coach2.Coach2).Assembly.Location, ".ini")

    Function Start() As Coach2.Coach2
        World.Reset()
        Dim Line As New Coach2.Coach2()
        Scripts = New List(Of Script) From {Line}
        Return Line
    End Function

    ''' <summary>
    ''' Starts the line and plays until the per-frame features run (1651 frames with the shipped
    ''' settings), with the player 5 units from the stop with that index, or at 0 0 0, and bus 1
    ''' made (not at a stop in the player's range).
    ''' </summary>
    Function Started(Optional stopIndex As Integer = -1) As Coach2.Coach2
        Dim Line As Coach2.Coach2 = Start()
        If stopIndex >= 0 Then Run("player " & Vector(Line.NextStation(stopIndex, 1) + New Vector3(0, 5, 0)))
        Run("tick 1651")
        Until(Function() Entity.Exists(Line.bl1n1), 20)
        Return Line
    End Function

    Function Run(ParamArray commands As String()) As String
        Dim output As New StringWriter()
        For Each command As String In commands
            Host.Command(Scripts, command, output)
        Next
        Return output.ToString()
    End Function

    ''' <summary>
    ''' Plays one refresh of the line (30 frames) at a time until the condition holds, at most the
    ''' given number of refreshes.
    ''' </summary>
    Function Until(condition As Func(Of Boolean), refreshes As Integer) As Boolean
        For refresh As Integer = 1 To refreshes
            If condition() Then Return True
            Run("tick 30")
        Next
        Return condition()
    End Function

    Function Vector(position As Vector3) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0} {1} {2}", position.X, position.Y, position.Z)
    End Function

    ''' <summary>
    ''' The bus as if it had just come in at the stop with that index.
    ''' </summary>
    Function Place(Line As Coach2.Coach2, bus As Vehicle, index As Integer) As Vehicle
        bus.Position = Line.NextStation(index, 1)
        Line.IsStopped(bus) = True
        Line.NextStationIndex(bus) = (index + 1) Mod 24
        Line.Interval(bus) = 0
        Return bus
    End Function

    ''' <summary>
    ''' The bus as if it were driving in to the stop with that index and had come near it, at that
    ''' offset from the stop.
    ''' </summary>
    Function Approaching(Line As Coach2.Coach2, bus As Vehicle, index As Integer, offset As Vector3) As Vehicle
        bus.Position = Line.NextStation(index, 1) + offset
        Line.IsStopped(bus) = False
        Line.IsTasked(bus) = True
        Line.NextStationIndex(bus) = index
        Return bus
    End Function

    Function BusAt(Line As Coach2.Coach2, index As Integer) As Vehicle
        Return Place(Line, Line.bl1n1, index)
    End Function

    ''' <summary>
    ''' The player, on foot near the bus, waits for its door to open, holds Enter once and walks to
    ''' its passenger seat.
    ''' </summary>
    Function Board(bus As Vehicle) As Boolean
        Until(Function() bus.IsDoorOpen(VehicleDoor.FrontLeftDoor), 2)
        Run("control Enter")
        Return Until(Function() bus.GetPedOnSeat(VehicleSeat.Passenger) = Game.Player.Character, 10)
    End Function

    ''' <summary>
    ''' Runs the test with these lines put in place of the shipped settings file's keys.
    ''' </summary>
    Sub WithSettings(test As Action, ParamArray lines As String())
        Dim shipped As String = File.ReadAllText(SettingsFile)
        Try
            Dim changed As String = shipped
            For Each line As String In lines
                changed = Text.RegularExpressions.Regex.Replace(changed, "(?m)^" & line.Split("="c)(0) & "=.*$", line)
            Next
            File.WriteAllText(SettingsFile, changed)
            test()
        Finally
            File.WriteAllText(SettingsFile, shipped)
        End Try
    End Sub

    ''' <summary>
    ''' A game folder, made the current directory, whose scripts/ holds the script as it ships.
    ''' </summary>
    Function GameFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "coach2-game-" & Guid.NewGuid().ToString("N"))
        Dim shipped As String = Path.GetDirectoryName(SettingsFile)
        Directory.CreateDirectory(Path.Combine(folder, "scripts", "Coach2", "Images"))
        For Each name As String In {"Coach2.dll", "Coach2.ini", Path.Combine("Coach2", "Images", "Dashound_Logo.png")}
            File.Copy(Path.Combine(shipped, name), Path.Combine(folder, "scripts", name))
        Next
        Environment.CurrentDirectory = folder
        Return folder
    End Function
End Module
