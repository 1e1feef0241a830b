' Stand-in for GTA V and its script host ScriptHookVDotNet (v2 API): a plain world that moves one
' frame (1/30 s) a step, the player, the controls that the host holds, what a frame draws, the
' natives that the script calls, and the script with its settings.
Namespace GTA

    Public NotInheritable Class World
        Friend Shared ReadOnly Entities As New List(Of Entity)
        Friend Shared ReadOnly Drawn As New List(Of String)
        Friend Shared HelpText As String = ""
        Friend Shared HelpParts As String = ""
        Friend Shared LastHandle As Integer
        Friend Const AmbientPed As String = "a_m_y_genstreet_01"
        Friend Const WalkSpeed As Single = 2

        ''' <summary>
        ''' Empties the world and puts the player's character on foot at (0, 0, 0).
        ''' </summary>
        Friend Shared Sub Reset()
            Entities.Clear()
            Game.Held.Clear()
            Game.HeldKeys.Clear()
            Game.ThePlayer = New Player(CreatePed("player_zero", Nothing, 0))
        End Sub

        ''' <summary>
        ''' One frame: drivers drive, walkers walk, and what the last frame drew is forgotten.
        ''' </summary>
        Friend Shared Sub StepFrame()
            Drawn.Clear()
            HelpText = ""
            For Each car As Vehicle In GetAllVehicles()
                Dim driver As Ped = car.Driver
                Dim gap As Vector3 = driver.JobTarget - car.Position
                car.Moving = 0
                If driver.Job = Job.Drive AndAlso driver.JobVehicle = car AndAlso gap.Length() > driver.JobRadius Then
                    car.Moving = driver.JobSpeed
                    car.Place += gap * (System.Math.Min(driver.JobSpeed / 30, gap.Length()) / gap.Length())
                End If
            Next
            For Each ped As Ped In Entities.OfType(Of Ped)().ToList()
                If ped.Job = Job.Enter AndAlso Not Entity.Exists(ped.JobVehicle) Then ped.Job = Job.None
                ped.Walking = Nothing
                If ped.Job = Job.Leave Then
                    ped.Job = Job.None
                    If ped.Seated = ped.JobVehicle Then ped.Position = ped.JobVehicle.Beside()
                ElseIf ped.Job = Job.Enter Then
                    Dim gap As Vector3 = ped.JobVehicle.Position - ped.Position
                    If gap.Length() <= 2 Then
                        ped.Job = Job.None
                        If ped.JobVehicle.IsSeatFree(ped.JobSeat) Then ped.SetIntoVehicle(ped.JobVehicle, ped.JobSeat)
                    Else
                        ped.Walking = gap * (WalkSpeed / gap.Length())
                        ped.Position = ped.Position + ped.Walking * (1 / 30.0F)
                    End If
                End If
            Next
        End Sub

        Private Shared Function Add(Of T As Entity)(entity As T, position As Vector3) As T
            LastHandle += 1
            entity.Handle = LastHandle
            entity.InWorld = True
            entity.Place = position
            Entities.Add(entity)
            Return entity
        End Function

        ''' <summary>
        ''' The heading is ignored and any model name gives a vehicle. In the game, a model that
        ''' cannot be loaded gives Nothing.
        ''' </summary>
        Public Shared Function CreateVehicle(model As Model, position As Vector3, heading As Single) As Vehicle
            Return Add(New Vehicle(model), position)
        End Function

        ''' <summary>
        ''' The heading is ignored and any model name gives a ped, unlike the game, where a model
        ''' that cannot be loaded gives Nothing.
        ''' </summary>
        Public Shared Function CreatePed(model As Model, position As Vector3, heading As Single) As Ped
            Return Add(New Ped(model), position)
        End Function

        Public Shared Function GetAllVehicles() As Vehicle()
            Return Entities.OfType(Of Vehicle)().ToArray()
        End Function

        Public Shared Function GetNearbyVehicles(position As Vector3, radius As Single) As Vehicle()
            Return GetAllVehicles().Where(Function(v) v.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetNearbyPeds(position As Vector3, radius As Single) As Ped()
            Return Entities.OfType(Of Ped)().Where(Function(p) p.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        ''' <summary>
        ''' The world has no roads: the straight distance stands for the road's.
        ''' </summary>
        Public Shared Function CalculateTravelDistance(origin As Vector3, destination As Vector3) As Single
            Return origin.DistanceTo(destination)
        End Function
    End Class

    Public Enum Control
        Enter
        Context
        MoveUp
        MoveDown
        MoveLeft
        MoveRight
        MoveUpOnly
        MoveDownOnly
        MoveLeftOnly
        MoveRightOnly
    End Enum

    Public Class Player
        Private ReadOnly Ped As Ped
        ''' <summary>
        ''' The player starts from this fixed amount, while in the game the money is the character's
        ''' own saved cash.
        ''' </summary>
        Public Property Money As Integer = 1000

        Friend Sub New(character As Ped)
            Ped = character
        End Sub

        Public ReadOnly Property Character As Ped
            Get
                Return Ped
            End Get
        End Property
    End Class

    Public NotInheritable Class Game
        Friend Shared Held As New HashSet(Of Control)
        Friend Shared HeldBefore As New HashSet(Of Control)
        Friend Shared HeldKeys As New HashSet(Of Keys)

        Friend Shared ThePlayer As Player

        Public Shared ReadOnly Property Player As Player
            Get
                Return ThePlayer
            End Get
        End Property

        ''' <summary>
        ''' The control index is ignored. The game reads the control from the input group that the
        ''' index names.
        ''' </summary>
        Public Shared Function IsControlPressed(index As Integer, control As Control) As Boolean
            Return Held.Contains(control)
        End Function

        Public Shared Function IsControlJustPressed(index As Integer, control As Control) As Boolean
            Return Held.Contains(control) AndAlso Not HeldBefore.Contains(control)
        End Function

        Public Shared Function IsKeyPressed(key As Keys) As Boolean
            Return HeldKeys.Contains(key)
        End Function
    End Class

    Public Enum Font
        ChaletLondon = 0
        Monospace = 7
    End Enum

    Public Class UIText
        Private ReadOnly Caption As String
        Private ReadOnly Position As Point
        Private ReadOnly Scale As Single
        Private ReadOnly Color As Color
        Private ReadOnly Font As Font
        Private ReadOnly Centered As Boolean

        Public Sub New(caption As String, position As Point, scale As Single, color As Color, font As Font, centered As Boolean)
            Me.Caption = caption
            Me.Position = position
            Me.Scale = scale
            Me.Color = color
            Me.Font = font
            Me.Centered = centered
        End Sub

        Public Sub Draw()
            World.Drawn.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "text ""{0}"" at {1},{2} scale {3} colour {4} {5}{6}", Caption, Position.X, Position.Y, Scale, UI.Colour(Color), Font, If(Centered, " centred", "")))
        End Sub
    End Class

    Public Class UIRectangle
        Private ReadOnly Position As Point
        Private ReadOnly Size As Size
        Private ReadOnly Color As Color

        Public Sub New(position As Point, size As Size, color As Color)
            Me.Position = position
            Me.Size = size
            Me.Color = color
        End Sub

        Public Sub Draw()
            World.Drawn.Add(String.Format("box at {0},{1} size {2}x{3} colour {4}", Position.X, Position.Y, Size.Width, Size.Height, UI.Colour(Color)))
        End Sub
    End Class

    Public NotInheritable Class UI
        ''' <summary>
        ''' The file is looked for from the game folder, the current directory, with \ read as /.
        ''' </summary>
        Public Shared Sub DrawTexture(filename As String, index As Integer, level As Integer, time As Integer, pos As Point, size As Size)
            Dim found As Boolean = IO.File.Exists(filename.Replace("\", "/"))
            World.Drawn.Add(String.Format("texture {0} at {1},{2} size {3}x{4} {5}", filename, pos.X, pos.Y, size.Width, size.Height, If(found, "found", "missing")))
        End Sub

        Friend Shared Function Colour(color As Color) As String
            Return String.Format("{0},{1},{2},{3}", color.R, color.G, color.B, color.A)
        End Function
    End Class

    Public MustInherit Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler
        Public Event Aborted As EventHandler
        Private Loaded As ScriptSettings

        ''' <summary>
        ''' The .ini with the script assembly's name beside it, read when first asked for.
        ''' </summary>
        Public ReadOnly Property Settings As ScriptSettings
            Get
                If Loaded Is Nothing Then Loaded = New ScriptSettings(IO.Path.ChangeExtension(Me.GetType().Assembly.Location, ".ini"))
                Return Loaded
            End Get
        End Property

        Friend Sub RaiseTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Friend Sub RaiseKeyDown(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub

        Friend Sub RaiseAborted()
            RaiseEvent Aborted(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class ScriptSettings
        Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(file As String)
            Dim section As String = ""
            If Not IO.File.Exists(file) Then Return
            For Each line As String In IO.File.ReadAllLines(file).Select(Function(l) l.Trim())
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    section = line.Trim("["c, "]"c).Trim()
                ElseIf line.Contains("=") AndAlso Not line.StartsWith(";") Then
                    Values(section & "]" & line.Substring(0, line.IndexOf("=")).Trim()) = line.Substring(line.IndexOf("=") + 1).Trim()
                End If
            Next
        End Sub

        ''' <summary>
        ''' The value's text, or an empty text where the file has no such key.
        ''' </summary>
        Public Function GetValue(section As String, name As String) As String
            Dim value As String = ""
            Values.TryGetValue(section & "]" & name, value)
            Return If(value, "")
        End Function
    End Class

End Namespace

Namespace GTA.Native

    Public Enum Hash As ULong
        SET_BLOCKING_OF_NON_TEMPORARY_EVENTS
        SET_PED_FLEE_ATTRIBUTES
        SET_PED_COMBAT_ATTRIBUTES
        _SET_TEXT_COMPONENT_FORMAT
        _ADD_TEXT_COMPONENT_STRING
        _DISPLAY_HELP_TEXT_FROM_STRING_LABEL
    End Enum

    Public NotInheritable Class [Function]
        ''' <summary>
        ''' The three text natives put the help text of the frame together; the ped natives are
        ''' kept on the ped.
        ''' </summary>
        Public Shared Sub [Call](native As Hash, ParamArray arguments As Object())
            Select Case native
                Case Hash._SET_TEXT_COMPONENT_FORMAT
                    World.HelpParts = ""
                Case Hash._ADD_TEXT_COMPONENT_STRING
                    World.HelpParts &= arguments(0)
                Case Hash._DISPLAY_HELP_TEXT_FROM_STRING_LABEL
                    World.HelpText = World.HelpParts
                Case Hash.SET_PED_COMBAT_ATTRIBUTES
                    DirectCast(arguments(0), Ped).Attributes(native.ToString() & " " & arguments(1)) = arguments(2)
                Case Else
                    ' Any other native, including the flee and event-blocking ones, only stores
                    ' its second argument on the ped under the native's name and changes nothing
                    ' about how the ped acts, while in the game these natives change the ped's
                    ' reactions.
                    DirectCast(arguments(0), Ped).Attributes(native.ToString()) = arguments(1)
            End Select
        End Sub
    End Class

End Namespace
