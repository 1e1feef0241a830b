' Stand-in for the game, GTA V with its script host ScriptHookVDotNet: run in the game folder, it
' loads the scripts from scripts/, plays frames of the stand-in world and reads what to do from
' standard input, one command a line (see Command).
Public Module Host
    Private PendingControls As New HashSet(Of GTA.Control)
    Private PendingKeys As New HashSet(Of Keys)

    Sub Main()
        World.Reset()
        Dim scripts As List(Of Script) = LoadScripts(Path.Combine(Environment.CurrentDirectory, "scripts"))
        Console.WriteLine("loaded: " & String.Join(", ", scripts.Select(Function(s) s.GetType().Name)))
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            Command(scripts, line, Console.Out)
            line = Console.ReadLine()
        Loop
        Command(scripts, "abort", Console.Out)
    End Sub

    ''' <summary>
    ''' Creates every class that inherits Script in the DLLs of the folder.
    ''' </summary>
    Function LoadScripts(folder As String) As List(Of Script)
        Dim scripts As New List(Of Script)
        ' Only *.dll files are loaded here. ScriptHookVDotNet also compiles .cs and .vb script
        ' files that it finds in scripts, and this host ignores them.
        For Each file As String In Directory.GetFiles(folder, "*.dll")
            For Each type As Type In Reflection.Assembly.LoadFrom(file).GetTypes()
                If type.IsSubclassOf(GetType(Script)) AndAlso Not type.IsAbstract Then scripts.Add(CType(Activator.CreateInstance(type), Script))
            Next
        Next
        Return scripts
    End Function

    ''' <summary>
    ''' tick N | player X Y Z | ped X Y Z | vehicle MODEL X Y Z [driver] | control NAME | key NAME |
    ''' enter | leave | abort | show
    ''' </summary>
    Sub Command(scripts As List(Of Script), line As String, output As TextWriter)
        Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Dim player As Ped = Game.Player.Character
        Try
            Select Case words(0)
                Case "tick"
                    For frame As Integer = 1 To CInt(words(1))
                        PlayFrame(scripts, output)
                    Next
                Case "player"
                    player.Position = At(words, 1)
                Case "ped"
                    World.CreatePed(World.AmbientPed, At(words, 1), 0)
                Case "vehicle"
                    Dim car As Vehicle = World.CreateVehicle(words(1), At(words, 2), 0)
                    If words.Length > 5 AndAlso words(5) = "driver" Then World.CreatePed(World.AmbientPed, car.Position, 0).SetIntoVehicle(car, VehicleSeat.Driver)
                Case "control"
                    PendingControls.Add(CType([Enum].Parse(GetType(GTA.Control), words(1), True), GTA.Control))
                Case "key"
                    PendingKeys.Add(CType([Enum].Parse(GetType(Keys), words(1), True), Keys))
                Case "enter"
                    For Each car As Vehicle In World.GetNearbyVehicles(player.Position, 5).OrderBy(Function(v) v.Position.DistanceTo(player.Position)).Take(1)
                        player.SetIntoVehicle(car, VehicleSeat.Driver)
                    Next
                Case "leave"
                    player.Task.LeaveVehicle(player.LastVehicle, LeaveVehicleFlags.LeaveDoorOpen)
                Case "abort"
                    For Each script As Script In scripts.ToList()
                        Abort(scripts, script, output)
                    Next
                Case "show"
                    Show(output)
                Case Else
                    output.WriteLine("unknown command: " & line)
            End Select
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is ArgumentException OrElse TypeOf ex Is IndexOutOfRangeException OrElse TypeOf ex Is InvalidCastException
            output.WriteLine("cannot read: " & line)
        End Try
    End Sub

    Private Function At(words As String(), first As Integer) As Vector3
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Return New Vector3(Single.Parse(words(first), culture), Single.Parse(words(first + 1), culture), Single.Parse(words(first + 2), culture))
    End Function

    ''' <summary>
    ''' One frame: the controls and keys asked for are held, the world moves, then each script gets
    ''' KeyDown for the keys and Tick. A script that throws is aborted, as the real host does.
    ''' </summary>
    Sub PlayFrame(scripts As List(Of Script), output As TextWriter)
        Game.HeldBefore = Game.Held
        Game.Held = PendingControls
        Game.HeldKeys = PendingKeys
        PendingControls = New HashSet(Of GTA.Control)
        PendingKeys = New HashSet(Of Keys)
        World.StepFrame()
        For Each script As Script In scripts.ToList()
            Try
                For Each key As Keys In Game.HeldKeys
                    script.RaiseKeyDown(key)
                Next
                script.RaiseTick()
            Catch ex As Exception
                output.WriteLine(script.GetType().Name & " failed: " & ex.ToString())
                Abort(scripts, script, output)
            End Try
        Next
    End Sub

    Sub Abort(scripts As List(Of Script), script As Script, output As TextWriter)
        scripts.Remove(script)
        Try
            script.RaiseAborted()
        Catch ex As Exception
            output.WriteLine(script.GetType().Name & " failed on abort: " & ex.ToString())
        End Try
        output.WriteLine("aborted: " & script.GetType().Name)
    End Sub

    Sub Show(output As TextWriter)
        Dim player As Ped = Game.Player.Character
        output.WriteLine("frame drew:")
        For Each item As String In World.Drawn
            output.WriteLine("  " & item)
        Next
        If World.HelpText <> "" Then output.WriteLine("  help """ & World.HelpText & """")
        For Each car As Vehicle In World.GetAllVehicles()
            Dim blip As Blip = car.CurrentBlip
            output.WriteLine("vehicle {0} {1} at {2} speed {3} door {4} indicator {5}{6}", car.Handle, car.Model.Name, car.Position, car.Speed,
                             If(car.IsDoorOpen(VehicleDoor.FrontLeftDoor), "open", "shut"), If(car.RightIndicatorLightOn, "on", "off"),
                             If(blip.Exists(), String.Format(" blip {0} colour {1} scale {2}{3}", blip.Sprite, CInt(blip.Color), blip.Scale, If(blip.IsFlashing, " flashing", "")), ""))
            For Each seat As KeyValuePair(Of VehicleSeat, Ped) In car.Seats
                output.WriteLine("  seat {0}: {1}", CInt(seat.Key), Who(seat.Value))
            Next
        Next
        For Each ped As Ped In World.GetNearbyPeds(player.Position, 100)
            If Not ped.IsInVehicle() AndAlso ped IsNot player Then output.WriteLine(Who(ped) & Doing(ped))
        Next
        output.WriteLine("player{0}{1} money {2}", Doing(player), If(player.IsInVehicle(), String.Format(" in vehicle {0} seat {1}", player.Seated.Handle, CInt(player.Seat)), " on foot"), Game.Player.Money)
    End Sub

    Private Function Who(ped As Ped) As String
        Return If(ped Is Game.Player.Character, "player", "ped " & ped.Handle & " " & ped.Model.Name)
    End Function

    Private Function Doing(ped As Ped) As String
        Return " at " & ped.Position.ToString() & If(ped.IsGettingIntoAVehicle, " walking to vehicle " & ped.JobVehicle.Handle, "")
    End Function
End Module
