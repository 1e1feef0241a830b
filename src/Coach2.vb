' Runs a coach line of up to ten AI buses around a loop of 24 route indexes. It also handles
' passengers boarding and leaving, a station board and an on-board sign for the player, carrying
' the player's bike, and a fare. Each per-bus attribute lives in ten parallel fields, reached
' through properties keyed by the Vehicle that compare it with bl1n1 to bl1n10 in turn. Update
' runs on every script tick: it loads settings once and waits FeatureBegin × 30 ticks. After that,
' every RefreshTime ticks it rebuilds the bus lists, runs SpawnBuses and
' TaskBusesToFollowStationSeries, replaces lost drivers and deletes stray or out-of-step coaches,
' and the player features start shortly afterwards. ScriptAborted deletes the coaches and sets
' deleted, which stops that schedule.
Imports System.Drawing
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class Coach2
    Inherits Script
    Public bl1n1, bl1n2, bl1n3, bl1n4, bl1n5, bl1n6, bl1n7, bl1n8, bl1n9, bl1n10 As Vehicle
    ''' <summary>
    ''' Set by SpawnBus to the vehicle it has just created. It keeps its previous value when
    ''' SpawnBus is given a vehicle that matches none of the ten fields.
    ''' </summary>
    Public SpawnedBus As Vehicle

    ''' <summary>
    ''' Driver peds paired with the buses of the same number and returned by Driver. FixTrack and
    ''' FixDriverDespawn do not use these; they read the ped in the bus's driver seat directly.
    ''' </summary>
    Public dl1n1, dl1n2, dl1n3, dl1n4, dl1n5, dl1n6, dl1n7, dl1n8, dl1n9, dl1n10 As Ped

    ''' <summary>
    ''' Shared creation point, high above the coordinate origin, for every replacement driver made
    ''' by FixDriverDespawn.
    ''' </summary>
    Public origin As Vector3 = New Vector3(0, 0, 300)

    'Stations


    Public MazeBankArena1 As Vector3 = New Vector3(-340, -1814, 23)
    ''' <summary>
    ''' Stop positions. NextStation maps route indexes 0 to 23 onto the named stops, StationHeading
    ''' gives the heading a coach should face at each stop, and StationName gives its display text.
    ''' StationFix1 to StationFix3 have headings but no route index, and MazeBankArena1 is what
    ''' NextStation returns for an unknown index or line. Both Select Case lookups compare whole
    ''' vectors, so stops with equal coordinates resolve to the first matching case.
    ''' </summary>
    Public StationFix1 As Vector3 = New Vector3(-138, -1983, 24)
    Public StationFix2 As Vector3 = New Vector3(1609, 3600, 36)
    Public StationFix3 As Vector3 = New Vector3(-144, -2033, 24)
    ''' <summary>
    ''' Used for both route index 0 and terminal index 23, so the start and the end of the loop are
    ''' one place.
    ''' </summary>
    Public LSIA1 As Vector3 = New Vector3(-948, -2578, 13)
    Public Downtown1 As Vector3 = New Vector3(351, -714, 29)
    Public VinewoodSign1 As Vector3 = New Vector3(990, 859, 206)
    Public GalileoObservatory1 As Vector3 = New Vector3(-410, 1194, 325)
    Public TataviamMountains1 As Vector3 = New Vector3(1555, 878, 77)
    Public Airfield1 As Vector3 = New Vector3(1801, 3285, 42)
    Public SandyShores2 As Vector3 = New Vector3(1926, 3694, 32)
    Public Grapeseed2 As Vector3 = New Vector3(1689, 4943, 42)
    Public MountGordo1 As Vector3 = New Vector3(2712, 5133, 44)
    Public ProcopioBeach1 As Vector3 = New Vector3(1419, 6509, 19)
    Public PaletoBay1 As Vector3 = New Vector3(-209, 6181, 31)
    Public PaletoForest1 As Vector3 = New Vector3(-789, 5552, 32)
    ''' <summary>
    ''' Same coordinates as PaletoForest1, so route indexes 11 (a terminal) and 12 point at the same
    ''' spot.
    ''' </summary>
    Public PaletoForest2 As Vector3 = New Vector3(-789, 5552, 32)
    Public PaletoBay2 As Vector3 = New Vector3(-158, 6204, 31)
    Public ProcopioBeach2 As Vector3 = New Vector3(1457, 6439, 21)
    Public MountGordo2 As Vector3 = New Vector3(2722, 5087, 42)
    Public Grapeseed1 As Vector3 = New Vector3(1669, 4951, 42)
    Public SandyShores1 As Vector3 = New Vector3(1894, 3697, 32)
    Public Airfield2 As Vector3 = New Vector3(1798, 3280, 42)
    Public TataviamMountains2 As Vector3 = New Vector3(1441, 775, 77)
    Public GalileoObservatory2 As Vector3 = New Vector3(-406, 1175, 325)
    Public VinewoodSign2 As Vector3 = New Vector3(972, 933, 216)
    Public Downtown2 As Vector3 = New Vector3(327, -708, 29)

    'Fixes


    Public fix1 As Vector3 = New Vector3(-860, -2465, 13)
    ''' <summary>
    ''' Waypoints for FixTrack. Each leg there chains some of them in a fixed order. fix5, fix6,
    ''' fix10, fix11 and fix12 each appear in two different legs, so moving one of them changes both
    ''' routes.
    ''' </summary>
    Public fix2 As Vector3 = New Vector3(-568, -2073, 28)
    Public fix3 As Vector3 = New Vector3(-723, -1760, 31)
    Public fix4 As Vector3 = New Vector3(-405, -1562, 39)
    Public fix5 As Vector3 = New Vector3(2507, 4666, 36)
    Public fix6 As Vector3 = New Vector3(-672, 5944, 15)
    Public fix7 As Vector3 = New Vector3(381, -679, 29)
    Public fix8 As Vector3 = New Vector3(-455, 1313, 309)
    Public fix9 As Vector3 = New Vector3(-203, 1492, 288)
    Public fix10 As Vector3 = New Vector3(243, 1301, 235)
    Public fix11 As Vector3 = New Vector3(959, 834, 200)
    Public fix12 As Vector3 = New Vector3(1059, 525, 94)
    Public fix13 As Vector3 = New Vector3(2374, 2830, 44)
    Public fix14 As Vector3 = New Vector3(2418, 2903, 49)
    Public fix15 As Vector3 = New Vector3(-600, -1733, 37)
    Public fix16 As Vector3 = New Vector3(2092, 4985, 40)
    Public fix17 As Vector3 = New Vector3(2375, 4668, 36)
    Public fix18 As Vector3 = New Vector3(-569, 6067, 16)
    Public fix19 As Vector3 = New Vector3(1776, 4574, 38)
    Public fix20 As Vector3 = New Vector3(97, -476, 34)
    Public fix21 As Vector3 = New Vector3(-690, -1706, 34)
    Public fix22 As Vector3 = New Vector3(-716, -1967, 25)
    Public fix23 As Vector3 = New Vector3(1694, 4690, 42)
    Public fix24 As Vector3 = New Vector3(2299, 2993, 46)
    Public fix25 As Vector3 = New Vector3(2292, 2858, 41)
    Public fix26 As Vector3 = New Vector3(960, 827, 199)
    Public fix27 As Vector3 = New Vector3(475, -579, 28)
    Public fix28 As Vector3 = New Vector3(-526, -1693, 36)
    Public fix29 As Vector3 = New Vector3(-200, 1498, 288)
    Public fix30 As Vector3 = New Vector3(-422, 1425, 291)
    Public fix31 As Vector3 = New Vector3(-182, 1392, 293)
    Public fix32 As Vector3 = New Vector3(-520, 6054, 25)
    Public fix33 As Vector3 = New Vector3(-418, 6042, 31)
    Public fix34 As Vector3 = New Vector3(-249, -479, 25)
    Public fix35 As Vector3 = New Vector3(-513, -1656, 37)
    Public fix36 As Vector3 = New Vector3(507, -675, 25)

    ''' <summary>
    ''' Tick counter that Update advances once per tick after settings load. All scheduling runs off
    ''' it: the refresh steps when Timer Mod RefreshTime is 0, the two start thresholds, the
    ''' blinking of both boards, and the blip refresh every 15 ticks. It is wound back once it
    ''' passes 9999999.
    ''' </summary>
    Public Timer As Integer = 0

    'SETTINGS

    Public DrivingStyle As Integer = 427
    ''' <summary>
    ''' Driving-style flags handed to DriveTo. LoadSettings writes the same DRIVINGSTYLE value into
    ''' DrivingStyle, DrivingStyleNear and DrivingStyleForFix. FixTrack uses DrivingStyleForFix on
    ''' waypoint legs and DrivingStyle on the final approach to a stop.
    ''' </summary>
    Public DrivingStyleNear As Integer = 427
    Public DrivingStyleNearWait As Integer = 259
    Public DrivingStyleForFix As Integer = 427
    ''' <summary>
    ''' Speed for DriveTo tasks, read from SPEED. FixTrack replaces it with fixed speeds of 15, 10
    ''' or 5 on a few waypoint legs.
    ''' </summary>
    Public Speed As Integer = 30
    Public SpeedNear As Integer = 4
    ''' <summary>
    ''' Arrival radius passed to DriveTo for stop approaches. RadiusForFix is the one used for fix
    ''' waypoints. FixTrack's own test for moving to the next stage uses a fixed 32-unit range, not
    ''' these radii.
    ''' </summary>
    Public Radius As Short = 2
    Public RadiusForFix As Short = 2
    ''' <summary>
    ''' Distances from the player. Within VisionDistance a position counts as in range for
    ''' IsInRange, and DeleteUnusedBuses scans this radius. SpawnClientsInBus fills empty buses only
    ''' between VisionDistance and PersistentDistance, which is 250 to 350 units with these
    ''' defaults.
    ''' </summary>
    Public VisionDistance As Short = 250
    Public PersistentDistance As Short = 350
    ''' <summary>
    ''' Radius in which ClientEnterBus picks up waiting peds around the driver and
    ''' CheckClientEnteringBus watches them around the bus.
    ''' </summary>
    Public EnterRadius As Short = 50
    ''' <summary>
    ''' Read from DELETEUNUSEDBUSES. When True, each refresh deletes driven coaches near the player
    ''' that are not in WorkingBuses.
    ''' </summary>
    Public DeleteUnusedBuses2 As Boolean = True
    ''' <summary>
    ''' When the Enable flags are False, the game's Enter control boards a coach and the Context
    ''' control toggles the station board. When they are True, CustomEnterKey and CustomDisplayKey
    ''' are polled instead.
    ''' </summary>
    Public EnableCustomEnterKey As Boolean = False
    Public CustomEnterKey As System.Windows.Forms.Keys = System.Windows.Forms.Keys.E
    Public EnableCustomDisplayKey As Boolean = False
    Public CustomDisplayKey As System.Windows.Forms.Keys = System.Windows.Forms.Keys.D
    Public NextStationTimeOut As Integer = 340
    ''' <summary>
    ''' Largest gap in stops, either way, that DeleteNotInRithmeBuses tolerates between a bus and
    ''' its slot behind bl1n1 before deleting the bus.
    ''' </summary>
    Public DefaultDifference As Integer = 3
    ''' <summary>
    ''' Gates both the reading of the display settings in LoadSettings and the drawing of both
    ''' boards in Update.
    ''' </summary>
    Public IsPremuim As Boolean = True
    ''' <summary>
    ''' Distance from a stop within which an on-foot player gets the station board. DisplayRadius +
    ''' 11 is the range in which a stopped closest bus's blip flashes.
    ''' </summary>
    Public DisplayRadius As Short = 12
    ''' <summary>
    ''' Top-left corner, in pixels, of both the station board and the on-board sign. Every row and
    ''' text item is placed relative to it.
    ''' </summary>
    Public DisplayX As Integer = 13
    Public DisplayY As Integer = 13
    ''' <summary>
    ''' Start delay in units of 30 ticks. The scheduled block in Update begins once Timer passes
    ''' FeatureBegin × 30, which is 1500 ticks with the default 50, and the player features begin
    ''' RefreshTime + 120 ticks after that.
    ''' </summary>
    Public FeatureBegin As Integer = 50
    ''' <summary>
    ''' Dwell setting applied after a bus's passengers finish leaving: ClientExitBus sets Interval
    ''' to WaitTime × 30 − 300, clamped at 0. The default 14 gives 420 − 300 = 120.
    ''' </summary>
    Public WaitTime As Integer = 14
    ''' <summary>
    ''' Set once the fare has been taken for the current ride; BusFare clears it whenever the player
    ''' is on foot.
    ''' </summary>
    Public FarePayed As Boolean = False
    ''' <summary>
    ''' Ticks between refresh passes in Update. Each refresh step runs on ticks where Timer is a
    ''' multiple of this value.
    ''' </summary>
    Public RefreshTime As Integer = 30
    Public MaxSpawnedBuses As Integer = 59

    ''' <summary>
    ''' Per-bus flags behind the IsStopped property; bus n uses IsStoppedl1n n. They start True.
    ''' BusDisplay and BusDisplayInBus read them to decide whether to count from a bus's current
    ''' stop or its next one.
    ''' </summary>
    Public IsStoppedl1n1 As Boolean = True, IsStoppedl1n2 As Boolean = True, IsStoppedl1n3 As Boolean = True, IsStoppedl1n4 As Boolean = True, IsStoppedl1n5 As Boolean = True, IsStoppedl1n6 As Boolean = True, IsStoppedl1n7 As Boolean = True, IsStoppedl1n8 As Boolean = True, IsStoppedl1n9 As Boolean = True, IsStoppedl1n10 As Boolean = True
    ''' <summary>
    ''' Per-bus flags behind IsTasked. FixTrack and FixDriverDespawn set them True once a drive to
    ''' the stop itself, or to its approach point, has been issued.
    ''' </summary>
    Public IsTaskedl1n1 As Boolean = False, IsTaskedl1n2 As Boolean = False, IsTaskedl1n3 As Boolean = False, IsTaskedl1n4 As Boolean = False, IsTaskedl1n5 As Boolean = False, IsTaskedl1n6 As Boolean = False, IsTaskedl1n7 As Boolean = False, IsTaskedl1n8 As Boolean = False, IsTaskedl1n9 As Boolean = False, IsTaskedl1n10 As Boolean = False

    ''' <summary>
    ''' Per-bus stage of the FixTrack waypoint chain. 0 means no waypoint has been issued yet on
    ''' this leg; any other value is the number of the waypoint last handed to the driver.
    ''' </summary>
    Public LastTaskedFixIndexl1n1 As Integer = 0, LastTaskedFixIndexl1n2 As Integer = 0, LastTaskedFixIndexl1n3 As Integer = 0, LastTaskedFixIndexl1n4 As Integer = 0, LastTaskedFixIndexl1n5 As Integer = 0, LastTaskedFixIndexl1n6 As Integer = 0, LastTaskedFixIndexl1n7 As Integer = 0, LastTaskedFixIndexl1n8 As Integer = 0, LastTaskedFixIndexl1n9 As Integer = 0, LastTaskedFixIndexl1n10 As Integer = 0

    ''' <summary>
    ''' Per-bus route index, 0 to 23, of the stop being driven to. CurrentStationIndex derives the
    ''' stop just left from it.
    ''' </summary>
    Public NextStationIndexl1n1 As Integer = 0, NextStationIndexl1n2 As Integer = 0, NextStationIndexl1n3 As Integer = 0, NextStationIndexl1n4 As Integer = 0, NextStationIndexl1n5 As Integer = 0, NextStationIndexl1n6 As Integer = 0, NextStationIndexl1n7 As Integer = 0, NextStationIndexl1n8 As Integer = 0, NextStationIndexl1n9 As Integer = 0, NextStationIndexl1n10 As Integer = 0
    ''' <summary>
    ''' Per-bus values behind TimerSet. Update winds Timer back only when every working bus holds 0
    ''' here.
    ''' </summary>
    Public TimerSetl1n1 As Integer = 0, TimerSetl1n2 As Integer = 0, TimerSetl1n3 As Integer = 0, TimerSetl1n4 As Integer = 0, TimerSetl1n5 As Integer = 0, TimerSetl1n6 As Integer = 0, TimerSetl1n7 As Integer = 0, TimerSetl1n8 As Integer = 0, TimerSetl1n9 As Integer = 0, TimerSetl1n10 As Integer = 0

    ''' <summary>
    ''' Per-bus counters behind the Interval property. ClientEnterBus and ClientExitBus start work
    ''' only when the counter is 0. ClientExitBus lets a passenger off only on multiples of 240 and
    ''' sets the counter to the post-alighting wait.
    ''' </summary>
    Public il1n1 As Integer = 0, il1n2 As Integer = 0, il1n3 As Integer = 0, il1n4 As Integer = 0, il1n5 As Integer = 0, il1n6 As Integer = 0, il1n7 As Integer = 0, il1n8 As Integer = 0, il1n9 As Integer = 0, il1n10 As Integer = 0
    ''' <summary>
    ''' Per-bus count of passengers still to get off. ClientExitBus sets it at Interval 0 and lowers
    ''' it by one per exit round.
    ''' </summary>
    Public ExitNumberl1n1 As Integer = 0, ExitNumberl1n2 As Integer = 0, ExitNumberl1n3 As Integer = 0, ExitNumberl1n4 As Integer = 0, ExitNumberl1n5 As Integer = 0, ExitNumberl1n6 As Integer = 0, ExitNumberl1n7 As Integer = 0, ExitNumberl1n8 As Integer = 0, ExitNumberl1n9 As Integer = 0, ExitNumberl1n10 As Integer = 0

    ''' <summary>
    ''' All ten bus fields, rebuilt by AddBuses on every refresh, including fields that are Nothing
    ''' or hold vehicles that no longer exist.
    ''' </summary>
    Public Buses As List(Of Vehicle)

    ''' <summary>
    ''' Buses that still exist, rebuilt by SetBusesList on every refresh. It starts as an empty
    ''' list, so the loops over it in BusDisplay, FixDriverDespawn, the Timer wind-back and
    ''' ScriptAborted can run before the first refresh.
    ''' </summary>
    Public WorkingBuses As New List(Of Vehicle)
    Public WorkingBuses1 As List(Of Vehicle)
    Public WorkingBuses2 As List(Of Vehicle)
    Public WorkingBuses3 As List(Of Vehicle)
    ''' <summary>
    ''' Pointed at WorkingBuses in Update just before TaskBusesToFollowStationSeries is called.
    ''' </summary>
    Public WorkingBusesCurrent As List(Of Vehicle)

    ''' <summary>
    ''' Per-bus boarding flags behind ClientsEntering. ClientEnterBus sets them when it sends peds
    ''' to the doors, and CheckClientEnteringBus clears them once none of those peds is still on the
    ''' way.
    ''' </summary>
    Public ClientsEnteringl1n1 As Boolean = False, ClientsEnteringl1n2 As Boolean = False, ClientsEnteringl1n3 As Boolean = False, ClientsEnteringl1n4 As Boolean = False, ClientsEnteringl1n5 As Boolean = False, ClientsEnteringl1n6 As Boolean = False, ClientsEnteringl1n7 As Boolean = False, ClientsEnteringl1n8 As Boolean = False, ClientsEnteringl1n9 As Boolean = False, ClientsEnteringl1n10 As Boolean = False

    ''' <summary>
    ''' Every ped ClientEnterBus has picked, across all buses. It stays Nothing until the first
    ''' pick, and ClientEnterBus only ever adds to it. CheckClientEnteringBus uses it to tell
    ''' boarders from bystanders.
    ''' </summary>
    Public AllEnteringClients As List(Of Ped)

    ''' <summary>
    ''' Becomes True at the end of LoadSettings. Until then, Update calls LoadSettings on every tick
    ''' and does nothing else.
    ''' </summary>
    Public SettingsLoaded As Boolean = False
    ''' <summary>
    ''' The last bicycle the player rode. SaveBike keeps it and AttachDettachBike carries it on a
    ''' coach.
    ''' </summary>
    Public LastBike As Vehicle

    Public counts As Integer = 0

    ''' <summary>
    ''' Closest bus found by BusDisplay for the stop being scanned. Because it is a field, it keeps
    ''' its value between scans and between ticks.
    ''' </summary>
    Public ClosestBus As Vehicle


    'Methods


    Function Line(Bus As Vehicle) As Integer
        ' Line number of a bus: 1 for any of the ten line-1 fields and 0 for any other vehicle.
        ' BusDisplayInBus uses the 0 result to ignore ordinary coaches.
        If Bus = bl1n1 Then
            Return 1
        ElseIf Bus = bl1n2 Then
            Return 1
        ElseIf Bus = bl1n3 Then
            Return 1
        ElseIf Bus = bl1n4 Then
            Return 1
        ElseIf Bus = bl1n5 Then
            Return 1
        ElseIf Bus = bl1n6 Then
            Return 1
        ElseIf Bus = bl1n7 Then
            Return 1
        ElseIf Bus = bl1n8 Then
            Return 1
        ElseIf Bus = bl1n9 Then
            Return 1
        ElseIf Bus = bl1n10 Then
            Return 1
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Position of the bus among the ten fields, 1 to 10, or 0 for any other vehicle. The checks
    ''' run from bl1n1 upward, so if two fields hold the same vehicle the lower number wins.
    ''' DeleteNotInRithmeBuses uses it to place the bus's slot, and BusDisplay runs its scan only
    ''' for Number 1.
    ''' </summary>
    Function Number(Bus As Vehicle) As Integer
        If Bus = bl1n1 Then
            Return 1
        ElseIf Bus = bl1n2 Then
            Return 2
        ElseIf Bus = bl1n3 Then
            Return 3
        ElseIf Bus = bl1n4 Then
            Return 4
        ElseIf Bus = bl1n5 Then
            Return 5
        ElseIf Bus = bl1n6 Then
            Return 6
        ElseIf Bus = bl1n7 Then
            Return 7
        ElseIf Bus = bl1n8 Then
            Return 8
        ElseIf Bus = bl1n9 Then
            Return 9
        ElseIf Bus = bl1n10 Then
            Return 10
        Else
            Return 0
        End If
    End Function

    Function MaxBusNumber(Line As Integer) As Integer
        If Line = 1 Then
            Return 10
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Stop the bus last served, derived from its next stop. A bus heading for index 0 counts as
    ''' being at 23; both indexes are LSIA1. Example: next stop 5 gives current stop 4, and next
    ''' stop 0 gives 23.
    ''' </summary>
    Function CurrentStationIndex(Bus As Vehicle) As Integer
        If NextStationIndex(Bus) <> 0 Then
            Return NextStationIndex(Bus) - 1
        Else
            Return TerminalStationIndex(Line(Bus))
        End If
    End Function

    Function IsTerminal(ByVal StationIndex As Integer, Line As Integer) As Boolean
        If Line = 1 Then
            If StationIndex = 11 Or StationIndex = 23 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Function TerminalStationIndex(Line As Integer) As Integer
        If Line = 1 Then
            Return 23
        Else
            Return Nothing
        End If
    End Function

    Function IsTrackInProblem(NextStationIndex As Integer, Line As Integer) As Boolean
        If Line = 1 Then
            If NextStationIndex = 3 Or NextStationIndex = 6 Or NextStationIndex = 9 Or NextStationIndex = 10 Or NextStationIndex = 11 Or NextStationIndex = 14 Or NextStationIndex = 15 Or NextStationIndex = 18 Or NextStationIndex = 2 Then
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If
    End Function

    Function IsNear(Bus As Vehicle, Station As Vector3) As Boolean
        ' Straight 3D distance from the bus to the stop, inclusive at 90 units.
        If Bus.Position.DistanceTo(Station) <= 90 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Driver ped of the given bus. Any vehicle that is not one of the ten falls through to dl1n1
    ''' rather than to Nothing.
    ''' </summary>
    Function Driver(Bus As Vehicle) As Ped
        If Bus = bl1n1 Then
            Return dl1n1
        ElseIf Bus = bl1n2 Then
            Return dl1n2
        ElseIf Bus = bl1n3 Then
            Return dl1n3
        ElseIf Bus = bl1n4 Then
            Return dl1n4
        ElseIf Bus = bl1n5 Then
            Return dl1n5
        ElseIf Bus = bl1n6 Then
            Return dl1n6
        ElseIf Bus = bl1n7 Then
            Return dl1n7
        ElseIf Bus = bl1n8 Then
            Return dl1n8
        ElseIf Bus = bl1n9 Then
            Return dl1n9
        ElseIf Bus = bl1n10 Then
            Return dl1n10
        Else
            Return dl1n1
        End If
    End Function

    Function IsInRange(ByVal Pos As Vector3) As Boolean
        ' In range means within VisionDistance of the player, 250 units by default, and the test
        ' is inclusive at exactly that distance.
        If Pos.DistanceTo(Game.Player.Character.Position) > VisionDistance Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Heading in degrees that a coach should face at each stop; FixTrack converts it to radians to
    ''' place the approach point. Any vector not listed returns Nothing, which is 0 for an Integer.
    ''' </summary>
    Function StationHeading(Station As Vector3) As Integer
        Select Case Station

            Case StationFix1
                Return 92
            Case StationFix2
                Return 211
            Case StationFix3
                Return 75
            Case LSIA1
                Return 240
            Case Downtown1
                Return 339
            Case VinewoodSign1
                Return 329
            Case GalileoObservatory1
                Return 75
            Case TataviamMountains1
                Return 336
            Case Airfield1
                Return 31
            Case SandyShores2
                Return 297
            Case Grapeseed2
                Return 316
            Case MountGordo1
                Return 60
            Case ProcopioBeach1
                Return 87
            Case PaletoBay1
                Return 135
            Case PaletoForest1
                Return 16
            Case PaletoForest2
                Return 16
            Case PaletoBay2
                Return 317
            Case ProcopioBeach2
                Return 249
            Case MountGordo2
                Return 195
            Case Grapeseed1
                Return 137
            Case SandyShores1
                Return 119
            Case Airfield2
                Return 212
            Case TataviamMountains2
                Return 149
            Case GalileoObservatory2
                Return 255
            Case VinewoodSign2
                Return 195
            Case Downtown2
                Return 162
            Case Else
                Return Nothing

        End Select

    End Function

    ''' <summary>
    ''' Display text for a stop. Paired stops share a name, and any vector that is not a route stop,
    ''' including the StationFix points and MazeBankArena1, reads as Bus Stop.
    ''' </summary>
    Function StationName(Station As Vector3) As String
        Select Case Station

            Case LSIA1
                Return "LSIA"
            Case Downtown1
                Return "Downtown"
            Case VinewoodSign1
                Return "Vinewood Sign"
            Case GalileoObservatory1
                Return "Galileo Observatory"
            Case TataviamMountains1
                Return "Tataviam Mountains"
            Case Airfield1
                Return "Airfield"
            Case SandyShores2
                Return "Sandy Shores"
            Case Grapeseed2
                Return "Grapeseed"
            Case MountGordo1
                Return "Mount Gordo"
            Case ProcopioBeach1
                Return "Procopio Beach"
            Case PaletoBay1
                Return "Paleto Bay"
            Case PaletoForest1
                Return "Paleto Forest"
            Case PaletoForest2
                Return "Paleto Forest"
            Case PaletoBay2
                Return "Paleto Bay"
            Case ProcopioBeach2
                Return "Procopio Beach"
            Case MountGordo2
                Return "Mount Gordo"
            Case Grapeseed1
                Return "Grapeseed"
            Case SandyShores1
                Return "Sandy Shores"
            Case Airfield2
                Return "Airfield"
            Case TataviamMountains2
                Return "Tataviam Mountains"
            Case GalileoObservatory2
                Return "Galileo Observatory"
            Case VinewoodSign2
                Return "Vinewood Sign"
            Case Downtown2
                Return "Downtown"
            Case Else
                Return "Bus Stop"
        End Select
    End Function

    Function FreeNextSpawnStationIndex(Line As Integer) As Integer

        Dim RND As New Random
        Return RND.Next(0, TerminalStationIndex(Line) + 1)

    End Function

    ''' <summary>
    ''' Reference bus of a line. Every line gets bl1n1.
    ''' </summary>
    Function FirstBus(Line As Integer) As Vehicle
        If Line = 1 Then
            Return bl1n1
        Else
            Return bl1n1
        End If

    End Function

    Function NextStation(ByVal NextStationIndex As Integer, Line As Integer) As Vector3
        If Line = 1 Then
            Select Case NextStationIndex
                Case 0
                    Return LSIA1
                Case 1
                    Return Downtown1
                Case 2
                    Return VinewoodSign1
                Case 3
                    Return GalileoObservatory1
                Case 4
                    Return TataviamMountains1
                Case 5
                    Return Airfield1
                Case 6
                    Return SandyShores2
                Case 7
                    Return Grapeseed2
                Case 8
                    Return MountGordo1
                Case 9
                    Return ProcopioBeach1
                Case 10
                    Return PaletoBay1
                Case 11
                    Return PaletoForest1
                Case 12
                    Return PaletoForest2
                Case 13
                    Return PaletoBay2
                Case 14
                    Return ProcopioBeach2
                Case 15
                    Return MountGordo2
                Case 16
                    Return Grapeseed1
                Case 17
                    Return SandyShores1
                Case 18
                    Return Airfield2
                Case 19
                    Return TataviamMountains2
                Case 20
                    Return GalileoObservatory2
                Case 21
                    Return VinewoodSign2
                Case 22
                    Return Downtown2
                Case 23
                    Return LSIA1
                Case Else
                    Return MazeBankArena1
            End Select
        Else
            Return MazeBankArena1
        End If
    End Function

#Region "Bus Properties"


    ''' <summary>
    ''' Default indexed property, so an instance can be read as Me(bus). Like every property in this
    ''' region, the getter compares the bus with bl1n1 to bl1n10 in order and returns a neutral
    ''' value for any other vehicle (False here). The setter ignores vehicles it does not recognise,
    ''' so writing for a foreign coach has no effect.
    ''' </summary>
    Default Public Property IsStopped(ByVal Bus As Vehicle) As Boolean
        Get
            If Bus = bl1n1 Then
                Return IsStoppedl1n1
            ElseIf Bus = bl1n2 Then
                Return IsStoppedl1n2
            ElseIf Bus = bl1n3 Then
                Return IsStoppedl1n3
            ElseIf Bus = bl1n4 Then
                Return IsStoppedl1n4
            ElseIf Bus = bl1n5 Then
                Return IsStoppedl1n5
            ElseIf Bus = bl1n6 Then
                Return IsStoppedl1n6
            ElseIf Bus = bl1n7 Then
                Return IsStoppedl1n7
            ElseIf Bus = bl1n8 Then
                Return IsStoppedl1n8
            ElseIf Bus = bl1n9 Then
                Return IsStoppedl1n9
            ElseIf Bus = bl1n10 Then
                Return IsStoppedl1n10
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            ' The setters use separate Ifs rather than ElseIf. If two fields hold the same
            ' vehicle, both are written, while the getter reads only the first.
            If Bus = bl1n1 Then
                IsStoppedl1n1 = value
            End If
            If Bus = bl1n2 Then
                IsStoppedl1n2 = value
            End If
            If Bus = bl1n3 Then
                IsStoppedl1n3 = value
            End If
            If Bus = bl1n4 Then
                IsStoppedl1n4 = value
            End If
            If Bus = bl1n5 Then
                IsStoppedl1n5 = value
            End If
            If Bus = bl1n6 Then
                IsStoppedl1n6 = value
            End If
            If Bus = bl1n7 Then
                IsStoppedl1n7 = value
            End If
            If Bus = bl1n8 Then
                IsStoppedl1n8 = value
            End If
            If Bus = bl1n9 Then
                IsStoppedl1n9 = value
            End If
            If Bus = bl1n10 Then
                IsStoppedl1n10 = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Boarding flag of a bus; any other vehicle reads False.
    ''' </summary>
    Public Property ClientsEntering(ByVal Bus As Vehicle) As Boolean

        Get
            If Bus = bl1n1 Then
                Return ClientsEnteringl1n1
            ElseIf Bus = bl1n2 Then
                Return ClientsEnteringl1n2
            ElseIf Bus = bl1n3 Then
                Return ClientsEnteringl1n3
            ElseIf Bus = bl1n4 Then
                Return ClientsEnteringl1n4
            ElseIf Bus = bl1n5 Then
                Return ClientsEnteringl1n5
            ElseIf Bus = bl1n6 Then
                Return ClientsEnteringl1n6
            ElseIf Bus = bl1n7 Then
                Return ClientsEnteringl1n7
            ElseIf Bus = bl1n8 Then
                Return ClientsEnteringl1n8
            ElseIf Bus = bl1n9 Then
                Return ClientsEnteringl1n9
            ElseIf Bus = bl1n10 Then
                Return ClientsEnteringl1n10
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If Bus = bl1n1 Then
                ClientsEnteringl1n1 = value
            End If
            If Bus = bl1n2 Then
                ClientsEnteringl1n2 = value
            End If
            If Bus = bl1n3 Then
                ClientsEnteringl1n3 = value
            End If
            If Bus = bl1n4 Then
                ClientsEnteringl1n4 = value
            End If
            If Bus = bl1n5 Then
                ClientsEnteringl1n5 = value
            End If
            If Bus = bl1n6 Then
                ClientsEnteringl1n6 = value
            End If
            If Bus = bl1n7 Then
                ClientsEnteringl1n7 = value
            End If
            If Bus = bl1n8 Then
                ClientsEnteringl1n8 = value
            End If
            If Bus = bl1n9 Then
                ClientsEnteringl1n9 = value
            End If
            If Bus = bl1n10 Then
                ClientsEnteringl1n10 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-bus timer value; any other vehicle reads 0. Update checks it across WorkingBuses before
    ''' it winds Timer back.
    ''' </summary>
    Public Property TimerSet(ByVal Bus As Vehicle) As Integer

        Get
            If Bus = bl1n1 Then
                Return TimerSetl1n1
            ElseIf Bus = bl1n2 Then
                Return TimerSetl1n2
            ElseIf Bus = bl1n3 Then
                Return TimerSetl1n3
            ElseIf Bus = bl1n4 Then
                Return TimerSetl1n4
            ElseIf Bus = bl1n5 Then
                Return TimerSetl1n5
            ElseIf Bus = bl1n6 Then
                Return TimerSetl1n6
            ElseIf Bus = bl1n7 Then
                Return TimerSetl1n7
            ElseIf Bus = bl1n8 Then
                Return TimerSetl1n8
            ElseIf Bus = bl1n9 Then
                Return TimerSetl1n9
            ElseIf Bus = bl1n10 Then
                Return TimerSetl1n10
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If Bus = bl1n1 Then
                TimerSetl1n1 = value
            End If
            If Bus = bl1n2 Then
                TimerSetl1n2 = value
            End If
            If Bus = bl1n3 Then
                TimerSetl1n3 = value
            End If
            If Bus = bl1n4 Then
                TimerSetl1n4 = value
            End If
            If Bus = bl1n5 Then
                TimerSetl1n5 = value
            End If
            If Bus = bl1n6 Then
                TimerSetl1n6 = value
            End If
            If Bus = bl1n7 Then
                TimerSetl1n7 = value
            End If
            If Bus = bl1n8 Then
                TimerSetl1n8 = value
            End If
            If Bus = bl1n9 Then
                TimerSetl1n9 = value
            End If
            If Bus = bl1n10 Then
                TimerSetl1n10 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Passengers still to leave. Any other vehicle reads 0, so ClientExitBus does nothing for it
    ''' past the Interval 0 step.
    ''' </summary>
    Public Property ExitNumber(ByVal Bus As Vehicle) As Integer
        Get
            If Bus = bl1n1 Then
                Return ExitNumberl1n1
            ElseIf Bus = bl1n2 Then
                Return ExitNumberl1n2
            ElseIf Bus = bl1n3 Then
                Return ExitNumberl1n3
            ElseIf Bus = bl1n4 Then
                Return ExitNumberl1n4
            ElseIf Bus = bl1n5 Then
                Return ExitNumberl1n5
            ElseIf Bus = bl1n6 Then
                Return ExitNumberl1n6
            ElseIf Bus = bl1n7 Then
                Return ExitNumberl1n7
            ElseIf Bus = bl1n8 Then
                Return ExitNumberl1n8
            ElseIf Bus = bl1n9 Then
                Return ExitNumberl1n9
            ElseIf Bus = bl1n10 Then
                Return ExitNumberl1n10
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If Bus = bl1n1 Then
                ExitNumberl1n1 = value
            End If
            If Bus = bl1n2 Then
                ExitNumberl1n2 = value
            End If
            If Bus = bl1n3 Then
                ExitNumberl1n3 = value
            End If
            If Bus = bl1n4 Then
                ExitNumberl1n4 = value
            End If
            If Bus = bl1n5 Then
                ExitNumberl1n5 = value
            End If
            If Bus = bl1n6 Then
                ExitNumberl1n6 = value
            End If
            If Bus = bl1n7 Then
                ExitNumberl1n7 = value
            End If
            If Bus = bl1n8 Then
                ExitNumberl1n8 = value
            End If
            If Bus = bl1n9 Then
                ExitNumberl1n9 = value
            End If
            If Bus = bl1n10 Then
                ExitNumberl1n10 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Per-bus counter stored in the il1n fields. Any other vehicle reads 0, so ClientEnterBus and
    ''' ClientExitBus treat it as ready to start.
    ''' </summary>
    Public Property Interval(ByVal Bus As Vehicle) As Integer
        Get
            If Bus = bl1n1 Then
                Return il1n1
            ElseIf Bus = bl1n2 Then
                Return il1n2
            ElseIf Bus = bl1n3 Then
                Return il1n3
            ElseIf Bus = bl1n4 Then
                Return il1n4
            ElseIf Bus = bl1n5 Then
                Return il1n5
            ElseIf Bus = bl1n6 Then
                Return il1n6
            ElseIf Bus = bl1n7 Then
                Return il1n7
            ElseIf Bus = bl1n8 Then
                Return il1n8
            ElseIf Bus = bl1n9 Then
                Return il1n9
            ElseIf Bus = bl1n10 Then
                Return il1n10
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If Bus = bl1n1 Then
                il1n1 = value
            End If
            If Bus = bl1n2 Then
                il1n2 = value
            End If
            If Bus = bl1n3 Then
                il1n3 = value
            End If
            If Bus = bl1n4 Then
                il1n4 = value
            End If
            If Bus = bl1n5 Then
                il1n5 = value
            End If
            If Bus = bl1n6 Then
                il1n6 = value
            End If
            If Bus = bl1n7 Then
                il1n7 = value
            End If
            If Bus = bl1n8 Then
                il1n8 = value
            End If
            If Bus = bl1n9 Then
                il1n9 = value
            End If
            If Bus = bl1n10 Then
                il1n10 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Route index the bus is heading for. Any other vehicle reads 0, which CurrentStationIndex
    ''' turns into 23.
    ''' </summary>
    Public Property NextStationIndex(Bus As Vehicle) As Integer
        Get
            If Bus = bl1n1 Then
                Return NextStationIndexl1n1
            ElseIf Bus = bl1n2 Then
                Return NextStationIndexl1n2
            ElseIf Bus = bl1n3 Then
                Return NextStationIndexl1n3
            ElseIf Bus = bl1n4 Then
                Return NextStationIndexl1n4
            ElseIf Bus = bl1n5 Then
                Return NextStationIndexl1n5
            ElseIf Bus = bl1n6 Then
                Return NextStationIndexl1n6
            ElseIf Bus = bl1n7 Then
                Return NextStationIndexl1n7
            ElseIf Bus = bl1n8 Then
                Return NextStationIndexl1n8
            ElseIf Bus = bl1n9 Then
                Return NextStationIndexl1n9
            ElseIf Bus = bl1n10 Then
                Return NextStationIndexl1n10
            Else
                Return 0
            End If


        End Get
        Set(value As Integer)
            If Bus = bl1n1 Then
                NextStationIndexl1n1 = value
            End If
            If Bus = bl1n2 Then
                NextStationIndexl1n2 = value
            End If
            If Bus = bl1n3 Then
                NextStationIndexl1n3 = value
            End If
            If Bus = bl1n4 Then
                NextStationIndexl1n4 = value
            End If
            If Bus = bl1n5 Then
                NextStationIndexl1n5 = value
            End If
            If Bus = bl1n6 Then
                NextStationIndexl1n6 = value
            End If
            If Bus = bl1n7 Then
                NextStationIndexl1n7 = value
            End If
            If Bus = bl1n8 Then
                NextStationIndexl1n8 = value
            End If
            If Bus = bl1n9 Then
                NextStationIndexl1n9 = value
            End If
            If Bus = bl1n10 Then
                NextStationIndexl1n10 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Whether a drive to the stop, or to its approach point, has been issued; any other vehicle
    ''' reads False.
    ''' </summary>
    Public Property IsTasked(Bus As Vehicle) As Boolean
        Get
            If Bus = bl1n1 Then
                Return IsTaskedl1n1
            ElseIf Bus = bl1n2 Then
                Return IsTaskedl1n2
            ElseIf Bus = bl1n3 Then
                Return IsTaskedl1n3
            ElseIf Bus = bl1n4 Then
                Return IsTaskedl1n4
            ElseIf Bus = bl1n5 Then
                Return IsTaskedl1n5
            ElseIf Bus = bl1n6 Then
                Return IsTaskedl1n6
            ElseIf Bus = bl1n7 Then
                Return IsTaskedl1n7
            ElseIf Bus = bl1n8 Then
                Return IsTaskedl1n8
            ElseIf Bus = bl1n9 Then
                Return IsTaskedl1n9
            ElseIf Bus = bl1n10 Then
                Return IsTaskedl1n10
            Else
                Return False
            End If
        End Get
        Set(value As Boolean)
            If Bus = bl1n1 Then
                IsTaskedl1n1 = value
            End If
            If Bus = bl1n2 Then
                IsTaskedl1n2 = value
            End If
            If Bus = bl1n3 Then
                IsTaskedl1n3 = value
            End If
            If Bus = bl1n4 Then
                IsTaskedl1n4 = value
            End If
            If Bus = bl1n5 Then
                IsTaskedl1n5 = value
            End If
            If Bus = bl1n6 Then
                IsTaskedl1n6 = value
            End If
            If Bus = bl1n7 Then
                IsTaskedl1n7 = value
            End If
            If Bus = bl1n8 Then
                IsTaskedl1n8 = value
            End If
            If Bus = bl1n9 Then
                IsTaskedl1n9 = value
            End If
            If Bus = bl1n10 Then
                IsTaskedl1n10 = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' FixTrack stage of a bus. Any other vehicle reads 0, and writes for it are dropped.
    ''' </summary>
    Public Property LastTaskedFixIndex(Bus As Vehicle) As Integer
        Get
            If Bus = bl1n1 Then
                Return LastTaskedFixIndexl1n1
            ElseIf Bus = bl1n2 Then
                Return LastTaskedFixIndexl1n2
            ElseIf Bus = bl1n3 Then
                Return LastTaskedFixIndexl1n3
            ElseIf Bus = bl1n4 Then
                Return LastTaskedFixIndexl1n4
            ElseIf Bus = bl1n5 Then
                Return LastTaskedFixIndexl1n5
            ElseIf Bus = bl1n6 Then
                Return LastTaskedFixIndexl1n6
            ElseIf Bus = bl1n7 Then
                Return LastTaskedFixIndexl1n7
            ElseIf Bus = bl1n8 Then
                Return LastTaskedFixIndexl1n8
            ElseIf Bus = bl1n9 Then
                Return LastTaskedFixIndexl1n9
            ElseIf Bus = bl1n10 Then
                Return LastTaskedFixIndexl1n10
            Else
                Return 0
            End If
        End Get
        Set(value As Integer)
            If Bus = bl1n1 Then
                LastTaskedFixIndexl1n1 = value
            End If
            If Bus = bl1n2 Then
                LastTaskedFixIndexl1n2 = value
            End If
            If Bus = bl1n3 Then
                LastTaskedFixIndexl1n3 = value
            End If
            If Bus = bl1n4 Then
                LastTaskedFixIndexl1n4 = value
            End If
            If Bus = bl1n5 Then
                LastTaskedFixIndexl1n5 = value
            End If
            If Bus = bl1n6 Then
                LastTaskedFixIndexl1n6 = value
            End If
            If Bus = bl1n7 Then
                LastTaskedFixIndexl1n7 = value
            End If
            If Bus = bl1n8 Then
                LastTaskedFixIndexl1n8 = value
            End If
            If Bus = bl1n9 Then
                LastTaskedFixIndexl1n9 = value
            End If
            If Bus = bl1n10 Then
                LastTaskedFixIndexl1n10 = value
            End If
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Reads the SETTINGS section of the script's settings into the fields above, then sets
    ''' SettingsLoaded. Boolean keys change their field only on the exact text True or False; any
    ''' other text leaves the default. Numeric keys are assigned from the text by implicit
    ''' conversion. A value that is not a number therefore throws before SettingsLoaded is set, and
    ''' Update calls this method again on the next tick.
    ''' </summary>
    Public Sub LoadSettings()
        Dim Value As String = ""

        Value = Settings.GetValue("SETTINGS", "DELETEUNUSEDBUSES")

        If Value = "True" Then
            DeleteUnusedBuses2 = True
        End If

        If Value = "False" Then
            DeleteUnusedBuses2 = False
        End If

        Value = Settings.GetValue("SETTINGS", "ENABLECUSTOMENTERKEY")

        If Value = "True" Then
            EnableCustomEnterKey = True
        End If

        If Value = "False" Then
            EnableCustomEnterKey = False
        End If

        ' The key names A to Z, F1 to F12 and 0 to 9 map to the matching Keys value, with digits
        ' going to the top-row D0 to D9 keys. Any other text selects L rather than keeping the
        ' default key.
        Value = Settings.GetValue("SETTINGS", "CUSTOMENTERKEY")

        Select Case Value
            Case "A"
                CustomEnterKey = System.Windows.Forms.Keys.A
            Case "B"
                CustomEnterKey = System.Windows.Forms.Keys.B
            Case "C"
                CustomEnterKey = System.Windows.Forms.Keys.C
            Case "D"
                CustomEnterKey = System.Windows.Forms.Keys.D
            Case "E"
                CustomEnterKey = System.Windows.Forms.Keys.E
            Case "F"
                CustomEnterKey = System.Windows.Forms.Keys.F
            Case "G"
                CustomEnterKey = System.Windows.Forms.Keys.G
            Case "H"
                CustomEnterKey = System.Windows.Forms.Keys.H
            Case "I"
                CustomEnterKey = System.Windows.Forms.Keys.I
            Case "J"
                CustomEnterKey = System.Windows.Forms.Keys.J
            Case "K"
                CustomEnterKey = System.Windows.Forms.Keys.K
            Case "L"
                CustomEnterKey = System.Windows.Forms.Keys.L
            Case "M"
                CustomEnterKey = System.Windows.Forms.Keys.M
            Case "N"
                CustomEnterKey = System.Windows.Forms.Keys.N
            Case "O"
                CustomEnterKey = System.Windows.Forms.Keys.O
            Case "P"
                CustomEnterKey = System.Windows.Forms.Keys.P
            Case "Q"
                CustomEnterKey = System.Windows.Forms.Keys.Q
            Case "R"
                CustomEnterKey = System.Windows.Forms.Keys.R
            Case "S"
                CustomEnterKey = System.Windows.Forms.Keys.S
            Case "T"
                CustomEnterKey = System.Windows.Forms.Keys.T
            Case "U"
                CustomEnterKey = System.Windows.Forms.Keys.U
            Case "V"
                CustomEnterKey = System.Windows.Forms.Keys.V
            Case "W"
                CustomEnterKey = System.Windows.Forms.Keys.W
            Case "X"
                CustomEnterKey = System.Windows.Forms.Keys.X
            Case "Y"
                CustomEnterKey = System.Windows.Forms.Keys.Y
            Case "Z"
                CustomEnterKey = System.Windows.Forms.Keys.Z
            Case "F1"
                CustomEnterKey = System.Windows.Forms.Keys.F1
            Case "F2"
                CustomEnterKey = System.Windows.Forms.Keys.F2
            Case "F3"
                CustomEnterKey = System.Windows.Forms.Keys.F3
            Case "F4"
                CustomEnterKey = System.Windows.Forms.Keys.F4
            Case "F5"
                CustomEnterKey = System.Windows.Forms.Keys.F5
            Case "F6"
                CustomEnterKey = System.Windows.Forms.Keys.F6
            Case "F7"
                CustomEnterKey = System.Windows.Forms.Keys.F7
            Case "F8"
                CustomEnterKey = System.Windows.Forms.Keys.F8
            Case "F9"
                CustomEnterKey = System.Windows.Forms.Keys.F9
            Case "F10"
                CustomEnterKey = System.Windows.Forms.Keys.F10
            Case "F11"
                CustomEnterKey = System.Windows.Forms.Keys.F11
            Case "F12"
                CustomEnterKey = System.Windows.Forms.Keys.F12
            Case "1"
                CustomEnterKey = System.Windows.Forms.Keys.D1
            Case "2"
                CustomEnterKey = System.Windows.Forms.Keys.D2
            Case "3"
                CustomEnterKey = System.Windows.Forms.Keys.D3
            Case "4"
                CustomEnterKey = System.Windows.Forms.Keys.D4
            Case "5"
                CustomEnterKey = System.Windows.Forms.Keys.D5
            Case "6"
                CustomEnterKey = System.Windows.Forms.Keys.D6
            Case "7"
                CustomEnterKey = System.Windows.Forms.Keys.D7
            Case "8"
                CustomEnterKey = System.Windows.Forms.Keys.D8
            Case "9"
                CustomEnterKey = System.Windows.Forms.Keys.D9
            Case "0"
                CustomEnterKey = System.Windows.Forms.Keys.D0
            Case Else
                CustomEnterKey = System.Windows.Forms.Keys.L
        End Select

        ' One DRIVINGSTYLE value feeds all three driving styles. DrivingStyleNearWait is not read
        ' from the settings and keeps its default.
        Value = Settings.GetValue("SETTINGS", "DRIVINGSTYLE")

        DrivingStyle = Value
        DrivingStyleForFix = Value
        DrivingStyleNear = Value

        Value = Settings.GetValue("SETTINGS", "SPEED")

        Speed = Value

        Value = Settings.GetValue("SETTINGS", "WAITTIME")

        WaitTime = Value

        ' TIMEBEFORESTART is stored in FeatureBegin, which Update counts in units of 30 ticks.
        Value = Settings.GetValue("SETTINGS", "TIMEBEFORESTART")

        FeatureBegin = Value

        ' The display position and the display key are read only while IsPremuim is True;
        ' otherwise their defaults stay in place.
        If IsPremuim Then

            Value = Settings.GetValue("SETTINGS", "DISPLAYX")

            DisplayX = Value

            Value = Settings.GetValue("SETTINGS", "DISPLAYY")

            DisplayY = Value

            Value = Settings.GetValue("SETTINGS", "ENABLECUSTOMDISPLAYKEY")

            If Value = "True" Then
                EnableCustomDisplayKey = True
            End If

            If Value = "False" Then
                EnableCustomDisplayKey = False
            End If

            Value = Settings.GetValue("SETTINGS", "CUSTOMDISPLAYKEY")

            ' Same mapping as the enter key: unknown names select L.
            Select Case Value
                Case "A"
                    CustomDisplayKey = System.Windows.Forms.Keys.A
                Case "B"
                    CustomDisplayKey = System.Windows.Forms.Keys.B
                Case "C"
                    CustomDisplayKey = System.Windows.Forms.Keys.C
                Case "D"
                    CustomDisplayKey = System.Windows.Forms.Keys.D
                Case "E"
                    CustomDisplayKey = System.Windows.Forms.Keys.E
                Case "F"
                    CustomDisplayKey = System.Windows.Forms.Keys.F
                Case "G"
                    CustomDisplayKey = System.Windows.Forms.Keys.G
                Case "H"
                    CustomDisplayKey = System.Windows.Forms.Keys.H
                Case "I"
                    CustomDisplayKey = System.Windows.Forms.Keys.I
                Case "J"
                    CustomDisplayKey = System.Windows.Forms.Keys.J
                Case "K"
                    CustomDisplayKey = System.Windows.Forms.Keys.K
                Case "L"
                    CustomDisplayKey = System.Windows.Forms.Keys.L
                Case "M"
                    CustomDisplayKey = System.Windows.Forms.Keys.M
                Case "N"
                    CustomDisplayKey = System.Windows.Forms.Keys.N
                Case "O"
                    CustomDisplayKey = System.Windows.Forms.Keys.O
                Case "P"
                    CustomDisplayKey = System.Windows.Forms.Keys.P
                Case "Q"
                    CustomDisplayKey = System.Windows.Forms.Keys.Q
                Case "R"
                    CustomDisplayKey = System.Windows.Forms.Keys.R
                Case "S"
                    CustomDisplayKey = System.Windows.Forms.Keys.S
                Case "T"
                    CustomDisplayKey = System.Windows.Forms.Keys.T
                Case "U"
                    CustomDisplayKey = System.Windows.Forms.Keys.U
                Case "V"
                    CustomDisplayKey = System.Windows.Forms.Keys.V
                Case "W"
                    CustomDisplayKey = System.Windows.Forms.Keys.W
                Case "X"
                    CustomDisplayKey = System.Windows.Forms.Keys.X
                Case "Y"
                    CustomDisplayKey = System.Windows.Forms.Keys.Y
                Case "Z"
                    CustomDisplayKey = System.Windows.Forms.Keys.Z
                Case "F1"
                    CustomDisplayKey = System.Windows.Forms.Keys.F1
                Case "F2"
                    CustomDisplayKey = System.Windows.Forms.Keys.F2
                Case "F3"
                    CustomDisplayKey = System.Windows.Forms.Keys.F3
                Case "F4"
                    CustomDisplayKey = System.Windows.Forms.Keys.F4
                Case "F5"
                    CustomDisplayKey = System.Windows.Forms.Keys.F5
                Case "F6"
                    CustomDisplayKey = System.Windows.Forms.Keys.F6
                Case "F7"
                    CustomDisplayKey = System.Windows.Forms.Keys.F7
                Case "F8"
                    CustomDisplayKey = System.Windows.Forms.Keys.F8
                Case "F9"
                    CustomDisplayKey = System.Windows.Forms.Keys.F9
                Case "F10"
                    CustomDisplayKey = System.Windows.Forms.Keys.F10
                Case "F11"
                    CustomDisplayKey = System.Windows.Forms.Keys.F11
                Case "F12"
                    CustomDisplayKey = System.Windows.Forms.Keys.F12
                Case "1"
                    CustomDisplayKey = System.Windows.Forms.Keys.D1
                Case "2"
                    CustomDisplayKey = System.Windows.Forms.Keys.D2
                Case "3"
                    CustomDisplayKey = System.Windows.Forms.Keys.D3
                Case "4"
                    CustomDisplayKey = System.Windows.Forms.Keys.D4
                Case "5"
                    CustomDisplayKey = System.Windows.Forms.Keys.D5
                Case "6"
                    CustomDisplayKey = System.Windows.Forms.Keys.D6
                Case "7"
                    CustomDisplayKey = System.Windows.Forms.Keys.D7
                Case "8"
                    CustomDisplayKey = System.Windows.Forms.Keys.D8
                Case "9"
                    CustomDisplayKey = System.Windows.Forms.Keys.D9
                Case "0"
                    CustomDisplayKey = System.Windows.Forms.Keys.D0
                Case Else
                    CustomDisplayKey = System.Windows.Forms.Keys.L
            End Select
        End If

        SettingsLoaded = True
    End Sub

    Sub FixTrack(Bus As Vehicle)

        ' Approach point 13 units from the stop along its heading: the sine term YAxis is added to
        ' X and the cosine term XAxis is subtracted from Y. Example for Downtown1 (351, −714, 29)
        ' with heading 339: sin = −0.358 and cos = 0.934, giving roughly (346.3, −726.1, 29).
        Dim YAxis As Single = Convert.ToSingle(System.Math.Sin((StationHeading(NextStation(NextStationIndex(Bus), Line(Bus))) * System.Math.PI) / 180.0)) * 13
        Dim XAxis As Single = Convert.ToSingle(System.Math.Cos((StationHeading(NextStation(NextStationIndex(Bus), Line(Bus))) * System.Math.PI) / 180.0)) * 13

        Dim InvertorPos As New Vector3(NextStation(NextStationIndex(Bus), Line(Bus)).X + YAxis, NextStation(NextStationIndex(Bus), Line(Bus)).Y - XAxis, NextStation(NextStationIndex(Bus), Line(Bus)).Z)

        ' The stage tests are separate Ifs, not ElseIf, so one call can advance several stages
        ' when the bus is already near the following waypoints. For example, issuing fix1 at stage
        ' 0 and finding the bus already within 32 units of fix1 issues fix2 in the same call.
        If Line(Bus) = 1 Then

            ' Next stops 0 and 12 need no waypoints. The driver is sent to the stop itself, not to
            ' the offset InvertorPos, using the fix driving style.
            If NextStationIndex(Bus) = 0 Then
                Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, NextStation(NextStationIndex(Bus), Line(Bus)), Radius, Speed, DrivingStyleForFix)
                IsTasked(Bus) = True
            End If

            ' Downtown leg (index 1): fix1, fix2, fix3 and then fix15, followed by the approach
            ' point.
            If NextStationIndex(Bus) = 1 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix1, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix1) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix2, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix2) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix3, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 3
                End If

                If Bus.Position.DistanceTo(fix3) <= 32 And LastTaskedFixIndex(Bus) = 3 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix15, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 4
                End If

                If Bus.Position.DistanceTo(fix15) <= 32 And LastTaskedFixIndex(Bus) = 4 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Vinewood Sign leg (index 2): fix5, fix6 and fix7, then the approach point.
            If NextStationIndex(Bus) = 2 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix5, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix5) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix6, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix6) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix7, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 3
                End If

                If Bus.Position.DistanceTo(fix7) <= 32 And LastTaskedFixIndex(Bus) = 3 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Tataviam Mountains leg (index 4): five waypoints. The legs to fix10 and to fix12 run
            ' at a fixed speed of 15 instead of Speed.
            If NextStationIndex(Bus) = 4 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix8, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix8) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix9, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix9) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix10, RadiusForFix, 15, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 3
                End If

                If Bus.Position.DistanceTo(fix10) <= 32 And LastTaskedFixIndex(Bus) = 3 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix11, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 4
                End If

                If Bus.Position.DistanceTo(fix11) <= 32 And LastTaskedFixIndex(Bus) = 4 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix12, RadiusForFix, 15, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 5
                End If

                If Bus.Position.DistanceTo(fix12) <= 32 And LastTaskedFixIndex(Bus) = 5 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Airfield leg (index 5): fix13, then fix14 at a fixed speed of 5.
            If NextStationIndex(Bus) = 5 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix13, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix13) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix14, RadiusForFix, 5, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix14) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Grapeseed leg (index 7): one waypoint, fix19, before the approach point.
            If NextStationIndex(Bus) = 7 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix19, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix19) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Mount Gordo leg (index 8): fix16, then fix17.
            If NextStationIndex(Bus) = 8 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix16, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix16) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix17, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix17) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            If NextStationIndex(Bus) = 12 Then
                Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, NextStation(NextStationIndex(Bus), Line(Bus)), Radius, Speed, DrivingStyleForFix)
                IsTasked(Bus) = True
            End If

            ' Paleto Bay leg (index 13): fix6, fix18, fix32 and fix33. fix6 also starts the second
            ' stage of the index 2 chain.
            If NextStationIndex(Bus) = 13 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix6, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix6) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix18, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix18) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix32, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 3
                End If

                If Bus.Position.DistanceTo(fix32) <= 32 And LastTaskedFixIndex(Bus) = 3 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix33, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 4
                End If

                If Bus.Position.DistanceTo(fix33) <= 32 And LastTaskedFixIndex(Bus) = 4 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Grapeseed leg (index 16): fix5 only. The index 2 chain also begins at fix5.
            If NextStationIndex(Bus) = 16 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix5, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix5) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Sandy Shores leg (index 17): one waypoint, fix23.
            If NextStationIndex(Bus) = 17 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix23, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix23) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Tataviam Mountains leg (index 19): fix24, then fix25 at a fixed speed of 10.
            If NextStationIndex(Bus) = 19 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix24, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix24) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix25, RadiusForFix, 10, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix25) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Galileo Observatory leg (index 20): fix26, fix29 and fix30.
            If NextStationIndex(Bus) = 20 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix26, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix26) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix29, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix29) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix30, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 3
                End If

                If Bus.Position.DistanceTo(fix30) <= 32 And LastTaskedFixIndex(Bus) = 3 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Vinewood Sign leg (index 21): fix31, then fix10 at a fixed speed of 15, the same
            ' point used in the index 4 chain.
            If NextStationIndex(Bus) = 21 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix31, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix31) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix10, RadiusForFix, 15, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix10) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' Downtown leg (index 22): fix11, then fix12 at 15, the last two waypoints of the
            ' index 4 chain.
            If NextStationIndex(Bus) = 22 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix11, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix11) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix12, RadiusForFix, 15, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix12) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

            ' LSIA leg (index 23): five waypoints, fix20, fix34, fix35, fix21 and fix22, before
            ' the approach point.
            If NextStationIndex(Bus) = 23 Then

                If LastTaskedFixIndex(Bus) = 0 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix20, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 1
                End If

                If Bus.Position.DistanceTo(fix20) <= 32 And LastTaskedFixIndex(Bus) = 1 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix34, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 2
                End If

                If Bus.Position.DistanceTo(fix34) <= 32 And LastTaskedFixIndex(Bus) = 2 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix35, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 3
                End If

                If Bus.Position.DistanceTo(fix35) <= 32 And LastTaskedFixIndex(Bus) = 3 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix21, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 4
                End If

                If Bus.Position.DistanceTo(fix21) <= 32 And LastTaskedFixIndex(Bus) = 4 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, fix22, RadiusForFix, Speed, DrivingStyleForFix)
                    LastTaskedFixIndex(Bus) = 5
                End If

                If Bus.Position.DistanceTo(fix22) <= 32 And LastTaskedFixIndex(Bus) = 5 Then
                    Bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(Bus, InvertorPos, Radius, Speed, DrivingStyle)
                    IsTasked(Bus) = True
                End If

            End If

        End If

    End Sub


    ''' <summary>
    ''' Starts boarding at a stop when Interval(Bus) is 0. It opens the front-left door and prompts
    ''' a nearby on-foot player. It then picks up to two standing peds near the driver and sends
    ''' them to the rear seats. Picked peds are appended to AllEnteringClients so
    ''' CheckClientEnteringBus can follow them, and ClientsEntering(Bus) is set once at least one
    ''' ped has been sent.
    ''' </summary>
    Public Sub ClientEnterBus(ByVal Bus As Vehicle)

        If Interval(Bus) = 0 Then

            Bus.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)

            ' The prompt shows only within 10 units and while the player is on foot.
            ' PlayerEnterBus does the actual boarding, using a 16-unit search and the open door as
            ' its cue.
            If Bus.Position.DistanceTo(Game.Player.Character.Position) < 10 And Not Game.Player.Character.IsInVehicle Then
                DisplayHelpTextThisFrame("Press ~INPUT_ENTER~ to enter the bus")
            End If

            Dim nearbypeds As New List(Of GTA.Ped)
            Dim AllNearbypeds As New List(Of GTA.Ped)

            ' AllNearbypeds becomes the same list object as AllEnteringClients, so adding to it
            ' adds to the shared list. Before the first pick it is a new list, which is then
            ' stored.
            If AllEnteringClients IsNot Nothing Then
                AllNearbypeds = AllEnteringClients
            End If

            For Each ped As Ped In World.GetNearbyPeds(Bus.GetPedOnSeat(VehicleSeat.Driver).Position, EnterRadius)

                ' Seat check. With RightRear free, up to two peds are taken; with only LeftRear
                ' free, one. With both rear seats taken, nobody is picked. The count is read from
                ' nearbypeds, so peds found after the limit is reached are skipped.
                If (nearbypeds.Count < 2 And Bus.IsSeatFree(VehicleSeat.RightRear)) Or (nearbypeds.Count < 1 And Bus.IsSeatFree(VehicleSeat.LeftRear)) Then
                    If Entity.Exists(ped) Then
                        ' Only standing peds qualify: horizontal speed under 0.1 on both axes, on
                        ' foot, human, and not the player.
                        If System.Math.Abs(ped.Velocity.X) < 0.1 And System.Math.Abs(ped.Velocity.Y) < 0.1 And Not ped.IsInVehicle And ped <> Game.Player.Character And ped.IsHuman Then
                            nearbypeds.Add(ped)
                            AllNearbypeds.Add(ped)
                            AllEnteringClients = AllNearbypeds

                        End If

                    End If

                End If

            Next

            ' Each picked ped drops its current task, keeps the next task it is given, and has
            ' event reactions and fleeing turned off through StopPedFlee before it is sent to the
            ' door.
            For Each client As Ped In nearbypeds
                client.Task.ClearAll()
                client.AlwaysKeepTask = True
                StopPedFlee(client)
            Next

            ' With two peds, the first goes to RightRear and the second to LeftRear, each with a
            ' 60000 ms timeout.
            If nearbypeds.Count = 2 Then
                nearbypeds(0).Task.EnterVehicle(Bus, VehicleSeat.RightRear, 60000, 1)
                nearbypeds(1).Task.EnterVehicle(Bus, VehicleSeat.LeftRear, 60000, 1)

                For Each client As Ped In nearbypeds
                    client.AlwaysKeepTask = True
                Next

                ClientsEntering(Bus) = True
            ElseIf nearbypeds.Count = 1 Then
                ' A single ped takes RightRear if that seat is free, otherwise LeftRear.
                If Bus.IsSeatFree(VehicleSeat.RightRear) Then
                    nearbypeds(0).Task.EnterVehicle(Bus, VehicleSeat.RightRear, 60000, 1)
                Else
                    nearbypeds(0).Task.EnterVehicle(Bus, VehicleSeat.LeftRear, 60000, 1)
                End If
                nearbypeds(0).AlwaysKeepTask = True
                ClientsEntering(Bus) = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Decides whether boarding at this bus is still going on. The flag is set True first and
    ''' cleared only if a scan of peds within EnterRadius of the bus finds no picked ped still
    ''' heading in. A picked ped on foot counts as boarding if it moves faster than 0.1 on either
    ''' axis, is within 1.5 units of the driver, is trying to enter this bus, or is getting into any
    ''' vehicle.
    ''' </summary>
    Public Sub CheckClientEnteringBus(Bus As Vehicle)
        ClientsEntering(Bus) = True

        Dim NoneBoarding As Boolean = True

        For Each ped As Ped In World.GetNearbyPeds(Bus.Position, EnterRadius)
            ' Peds that are not in AllEnteringClients are ignored, so bystanders walking past do
            ' not hold the bus.
            If Entity.Exists(ped) And AllEnteringClients IsNot Nothing Then
                If AllEnteringClients.Contains(ped) Then
                    If (System.Math.Abs(ped.Velocity.X) > 0.1) Or (System.Math.Abs(ped.Velocity.Y) > 0.1) Or ped.Position.DistanceTo(Bus.Driver.Position) < 1.5 Or ped.GetVehicleIsTryingToEnter = Bus Or ped.IsGettingIntoAVehicle Then
                        ' A picked ped that is already seated counts as done.
                        If Not ped.IsInVehicle Then
                            NoneBoarding = False
                        End If

                    End If
                End If

            End If

        Next

        If NoneBoarding Then
            ClientsEntering(Bus) = False
        End If

    End Sub

    ''' <summary>
    ''' Lets passengers off at a stop. At Interval 0 it decides how many will leave. Then, while
    ''' some remain and Interval is a multiple of 240, one passenger per call is moved to
    ''' ExtraSeat1, told to leave with the door left open, and handed back to the game. When the
    ''' count reaches 0, Interval is set to the post-alighting wait.
    ''' </summary>
    Public Sub ClientExitBus(Bus As Vehicle)

        If Interval(Bus) = 0 Then

            Dim rand As New System.Random
            ' Random count from 0 to PassengerCount − 1, because Next excludes its upper bound. At
            ' a terminal, every passenger leaves.
            ExitNumber(Bus) = rand.Next(0, Bus.PassengerCount)

            If IsTerminal(CurrentStationIndex(Bus), Line(Bus)) Then
                ExitNumber(Bus) = Bus.PassengerCount
            End If

            ' An occupied RightFront seat, the seat PlayerEnterBus puts the player in, is taken
            ' off the count, and the clamp below keeps the count from going negative. Example: 4
            ' passengers with RightFront taken at a terminal give 4 − 1 = 3. Away from a terminal,
            ' a roll of 0 gives −1, which is clamped to 0.
            If Not Bus.IsSeatFree(VehicleSeat.RightFront) Then
                ExitNumber(Bus) = ExitNumber(Bus) - 1
            End If

            If ExitNumber(Bus) < 0 Then
                ExitNumber(Bus) = 0
            End If

        End If

        If ExitNumber(Bus) > 0 Then

            Bus.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)

            ' Interval Mod 240 = 0 also holds at Interval 0, so the first passenger can leave in
            ' the same call that set the count.
            If Interval(Bus) Mod 240 = 0 Then

                Dim exitped As Ped


                ' The passenger index follows ExitNumber, minus one when RightFront is free, so
                ' successive exits take decreasing indexes of Passengers.
                If Not Bus.IsSeatFree(VehicleSeat.RightFront) Then

                    If Bus.PassengerCount > ExitNumber(Bus) Then
                        exitped = Bus.Passengers(ExitNumber(Bus))
                        exitped.SetIntoVehicle(Bus, VehicleSeat.ExtraSeat1)
                        Bus.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                        exitped.Task.LeaveVehicle(Bus, LeaveVehicleFlags.LeaveDoorOpen)
                        exitped.MarkAsNoLongerNeeded()
                    End If

                Else

                    If Bus.PassengerCount > ExitNumber(Bus) Then
                        exitped = Bus.Passengers(ExitNumber(Bus) - 1)
                        exitped.SetIntoVehicle(Bus, VehicleSeat.ExtraSeat1)
                        Bus.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                        exitped.Task.LeaveVehicle(Bus, LeaveVehicleFlags.LeaveDoorOpen)
                        exitped.MarkAsNoLongerNeeded()
                    End If

                End If

                ExitNumber(Bus) = ExitNumber(Bus) - 1

                ' At a terminal, once the count is used up and passengers remain, the last one in
                ' the Passengers list also leaves in the same round unless it is the player. Both
                ' branches below do the same thing.
                If ExitNumber(Bus) = 0 And Bus.PassengerCount > 0 And IsTerminal(CurrentStationIndex(Bus), Line(Bus)) Then

                    If Not Bus.IsSeatFree(VehicleSeat.RightFront) Then

                        If Not Bus.Passengers.Last Is Game.Player.Character Then
                            exitped = Bus.Passengers.Last
                            exitped.SetIntoVehicle(Bus, VehicleSeat.ExtraSeat1)
                            Bus.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                            exitped.Task.LeaveVehicle(Bus, LeaveVehicleFlags.LeaveDoorOpen)
                            exitped.MarkAsNoLongerNeeded()
                        End If


                    Else

                        If Not Bus.Passengers.Last Is Game.Player.Character Then
                            exitped = Bus.Passengers.Last
                            exitped.SetIntoVehicle(Bus, VehicleSeat.ExtraSeat1)
                            Bus.OpenDoor(VehicleDoor.FrontLeftDoor, False, False)
                            exitped.Task.LeaveVehicle(Bus, LeaveVehicleFlags.LeaveDoorOpen)
                            exitped.MarkAsNoLongerNeeded()
                        End If

                    End If

                End If

                ' Wait after the last exit: WaitTime × 30 − 300. The default 14 gives 120, while a
                ' WaitTime of 8 gives −60, which is clamped to 0.
                If ExitNumber(Bus) = 0 Then
                    Interval(Bus) = ((WaitTime * 30) - 300)

                    If Interval(Bus) < 0 Then

                        Interval(Bus) = 0

                    End If
                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Warps a ped into the first free seat among ExtraSeat2 to ExtraSeat6, in that order, and
    ''' turns off its flee reactions. If all five seats are taken, the ped stays where it is.
    ''' </summary>
    Public Sub SetClientInFreeSeat(ByVal Bus As Vehicle, Client As Ped)

        Dim FreeSeats As New List(Of VehicleSeat) From {VehicleSeat.ExtraSeat2, VehicleSeat.ExtraSeat3, VehicleSeat.ExtraSeat4, VehicleSeat.ExtraSeat5, VehicleSeat.ExtraSeat6}

        For Each seat In FreeSeats

            If Bus.IsSeatFree(seat) Then
                Client.SetIntoVehicle(Bus, seat)
                StopPedFlee(Client)
                Exit For
            End If

        Next

    End Sub

    ''' <summary>
    ''' Moves riders out of the two rear seats, which ClientEnterBus uses for boarding, into the
    ''' extra seats. If LeftRear is still occupied because no extra seat was free, and RightRear is
    ''' free, the LeftRear rider moves across, leaving LeftRear free.
    ''' </summary>
    Public Sub RegroupBusSeats(ByVal Bus As Vehicle)

        If Not Bus.IsSeatFree(VehicleSeat.LeftRear) Then
            SetClientInFreeSeat(Bus, Bus.GetPedOnSeat(VehicleSeat.LeftRear))
        End If

        If Not Bus.IsSeatFree(VehicleSeat.RightRear) Then
            SetClientInFreeSeat(Bus, Bus.GetPedOnSeat(VehicleSeat.RightRear))
        End If

        If Not Bus.IsSeatFree(VehicleSeat.LeftRear) And Bus.IsSeatFree(VehicleSeat.RightRear) Then
            Bus.GetPedOnSeat(VehicleSeat.LeftRear).SetIntoVehicle(Bus, VehicleSeat.RightRear)
        End If

    End Sub

    ''' <summary>
    ''' Gives an empty bus random passengers while it is beyond VisionDistance but still within
    ''' PersistentDistance and its current stop is not a terminal. RNDpers is 0 to 5, and that many
    ''' random peds are created from ExtraSeat2 onward. For example, 3 fills ExtraSeat2, ExtraSeat3
    ''' and ExtraSeat4.
    ''' </summary>
    Public Sub SpawnClientsInBus(ByVal Bus As Vehicle)

        If Bus.Position.DistanceTo(Game.Player.Character.Position) > VisionDistance And Bus.Position.DistanceTo(Game.Player.Character.Position) < PersistentDistance And Not IsTerminal(CurrentStationIndex(Bus), Line(Bus)) Then
            If Bus.PassengerCount = 0 Then

                Dim FreeSeats As New List(Of VehicleSeat) From {VehicleSeat.ExtraSeat2, VehicleSeat.ExtraSeat3, VehicleSeat.ExtraSeat4, VehicleSeat.ExtraSeat5, VehicleSeat.ExtraSeat6}

                Dim RND As New Random
                Dim RNDpers As Integer
                Dim pers As Integer = 0
                RNDpers = RND.Next(0, 6)

                For Each seat In FreeSeats
                    If pers < RNDpers Then
                        Bus.CreateRandomPedOnSeat(seat)
                        StopPedFlee(Bus.GetPedOnSeat(seat))
                        pers = pers + 1
                    End If
                Next

            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes the peds in ExtraSeat2 to ExtraSeat6 once the bus is more than PersistentDistance +
    ''' 6 units from the player (356 by default). The rear seats and the front passenger seat are
    ''' left alone. In the band from 350 to 356, neither this method nor SpawnClientsInBus acts.
    ''' </summary>
    Public Sub ClearBusOutOfRange(ByVal Bus As Vehicle)

        If Bus.Position.DistanceTo(Game.Player.Character.Position) > (PersistentDistance + 6) Then
            If Bus.PassengerCount <> 0 Then

                Dim reserve As New List(Of VehicleSeat) From {VehicleSeat.ExtraSeat2, VehicleSeat.ExtraSeat3, VehicleSeat.ExtraSeat4, VehicleSeat.ExtraSeat5, VehicleSeat.ExtraSeat6}

                For Each seat In reserve
                    If Entity.Exists(Bus.GetPedOnSeat(seat)) Then
                        Bus.GetPedOnSeat(seat).Delete()
                    End If
                Next

            End If

        End If

    End Sub

    ''' <summary>
    ''' Creates a new coach at the given position and heading and stores it in whichever of the ten
    ''' fields currently equals bus, so callers pass a field's current value to choose the slot. The
    ''' old vehicle is only dropped from the field, not deleted here. A vehicle that matches no
    ''' field creates nothing.
    ''' </summary>
    Public Sub SpawnBus(ByVal bus As Vehicle, SpawnPosition As Vector3, Heading As Integer)
        If bus = bl1n1 Then
            bl1n1 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n1
        ElseIf bus = bl1n2 Then
            bl1n2 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n2
        ElseIf bus = bl1n3 Then
            bl1n3 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n3
        ElseIf bus = bl1n4 Then
            bl1n4 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n4
        ElseIf bus = bl1n5 Then
            bl1n5 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n5
        ElseIf bus = bl1n6 Then
            bl1n6 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n6
        ElseIf bus = bl1n7 Then
            bl1n7 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n7
        ElseIf bus = bl1n8 Then
            bl1n8 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n8
        ElseIf bus = bl1n9 Then
            bl1n9 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n9
        ElseIf bus = bl1n10 Then
            bl1n10 = World.CreateVehicle(VehicleHash.Coach, SpawnPosition, Heading)
            SpawnedBus = bl1n10
        End If

    End Sub

    Public Sub ToggleBlinker(ByVal Bus As Vehicle, state As Boolean)
        ' Only the right indicator is switched.
        Bus.RightIndicatorLightOn = state
    End Sub

    ''' <summary>
    ''' Three natives: block non-temporary events so the ped does not react to events around it,
    ''' clear its flee attributes, and set combat attribute 17 to 1.
    ''' </summary>
    Public Sub StopPedFlee(ByVal ped As Ped)
        [Function].Call(Native.Hash.SET_BLOCKING_OF_NON_TEMPORARY_EVENTS, ped, True)
        [Function].Call(Native.Hash.SET_PED_FLEE_ATTRIBUTES, ped, 0, 0)
        [Function].Call(Native.Hash.SET_PED_COMBAT_ATTRIBUTES, ped, 17, 1)
    End Sub

    ''' <summary>
    ''' Rebuilds Buses from the ten fields on each refresh, so it reflects vehicles that SpawnBus
    ''' has replaced. Entries can be Nothing or deleted vehicles.
    ''' </summary>
    Public Sub AddBuses()


        Buses = New List(Of Vehicle) From {bl1n1, bl1n2, bl1n3, bl1n4, bl1n5, bl1n6, bl1n7, bl1n8, bl1n9, bl1n10}

    End Sub

    ''' <summary>
    ''' Replaces WorkingBuses with a new list of the buses that still exist, in number order. Any
    ''' list taken from WorkingBuses earlier keeps its old contents.
    ''' </summary>
    Public Sub SetBusesList()
        Dim ExistingBuses As New List(Of Vehicle)

        If Entity.Exists(bl1n1) Then
            ExistingBuses.Add(bl1n1)
        End If

        If Entity.Exists(bl1n2) Then
            ExistingBuses.Add(bl1n2)
        End If

        If Entity.Exists(bl1n3) Then
            ExistingBuses.Add(bl1n3)
        End If

        If Entity.Exists(bl1n4) Then
            ExistingBuses.Add(bl1n4)
        End If


        If Entity.Exists(bl1n5) Then
            ExistingBuses.Add(bl1n5)
        End If

        If Entity.Exists(bl1n6) Then
            ExistingBuses.Add(bl1n6)
        End If


        If Entity.Exists(bl1n7) Then
            ExistingBuses.Add(bl1n7)
        End If

        If Entity.Exists(bl1n8) Then
            ExistingBuses.Add(bl1n8)
        End If


        If Entity.Exists(bl1n9) Then
            ExistingBuses.Add(bl1n9)
        End If

        If Entity.Exists(bl1n10) Then
            ExistingBuses.Add(bl1n10)
        End If

        WorkingBuses = ExistingBuses
    End Sub

    ''' <summary>
    ''' Puts a new driver into any working bus that is in range of the player and has an empty
    ''' driver seat, then re-issues its drive. Buses out of range stay driverless here until they
    ''' come within VisionDistance.
    ''' </summary>
    Public Sub FixDriverDespawn()

        For Each bus As Vehicle In WorkingBuses

            If Entity.Exists(bus) Then
                If bus.IsSeatFree(VehicleSeat.Driver) And IsInRange(bus.Position) Then
                    ' The new driver is created at origin and then put in the seat.
                    Dim newdriver As Ped = World.CreatePed(PedHash.GentransportSMM, origin, 20)
                    newdriver.SetIntoVehicle(bus, VehicleSeat.Driver)
                    ' The new driver cannot be dragged out of the seat and keeps the task it is
                    ' given next.
                    newdriver.CanBeDraggedOutOfVehicle = False
                    newdriver.AlwaysKeepTask = True
                    StopPedFlee(newdriver)

                    ' The two IsTrackInProblem tests are complementary, so exactly one of the
                    ' direct drive and FixTrack runs.
                    If Not IsTrackInProblem(NextStationIndex(bus), Line(bus)) Then
                        IsTasked(bus) = True
                        bus.GetPedOnSeat(VehicleSeat.Driver).Task.DriveTo(bus, NextStation(NextStationIndex(bus), Line(bus)), Radius, Speed, DrivingStyle)
                    End If

                    If IsTrackInProblem(NextStationIndex(bus), Line(bus)) Then
                        FixTrack(bus)
                    End If

                End If

            End If

        Next

    End Sub

    Public Sub DeleteNotInRithmeBuses()

        For Each bus As Vehicle In WorkingBuses

            If Entity.Exists(bus) Then


                ' bl1n1 is the reference and is never checked. Buses in range of the player, or
                ' whose current stop is a terminal, are skipped as well.
                If Not bus Is FirstBus(Line(bus)) And Not IsInRange(bus.Position) And Not IsTerminal(CurrentStationIndex(bus), Line(bus)) Then

                    ' Slot of this bus: one less than bl1n1's next-stop index, plus (Number − 1) ×
                    ' 23 / 10 stops. The / gives a Double that is rounded on assignment, and the
                    ' result is wrapped once past 23. Example: bl1n1 heading for 5 and bus 4 give
                    ' 4 + 3 × 2.3 = 10.9, rounded to 11. Bus 10 with bl1n1 heading for 20 gives 19
                    ' + 20.7 = 39.7, rounded to 40 and wrapped to 17.
                    Dim TargetStationIndex As Integer = NextStationIndex(FirstBus(Line(bus))) - 1 + (Number(bus) - 1) * (TerminalStationIndex(Line(bus)) / MaxBusNumber(Line(bus)))
                    If TargetStationIndex > TerminalStationIndex(Line(bus)) Then
                        TargetStationIndex = TargetStationIndex - TerminalStationIndex(Line(bus))
                    End If
                    Dim delta As Integer = TargetStationIndex - CurrentStationIndex(bus)

                    ' A gap of more than 11.5 (23 / 2) stops either way is counted the short way
                    ' round, across LSIA. Example: target 22 and current stop 0 give 22 − 23 = −1;
                    ' target 1 and current stop 22 give −21 + 23 = 2.
                    If delta > (TerminalStationIndex(Line(bus)) / 2) Then
                        delta = delta - TerminalStationIndex(Line(bus))
                    ElseIf delta < 0 - (TerminalStationIndex(Line(bus)) / 2) Then
                        delta = delta + TerminalStationIndex(Line(bus))
                    End If

                    ' A bus more than DefaultDifference stops off its slot (3 by default) is
                    ' deleted along with its passengers, its blip and its driver.
                    If delta > DefaultDifference Or delta < 0 - DefaultDifference Then

                        For Each passenger In bus.Passengers
                            passenger.Delete()
                        Next

                        bus.CurrentBlip.Remove()
                        bus.GetPedOnSeat(VehicleSeat.Driver).Delete()
                        bus.Delete()

                    End If

                End If
            End If


        Next

    End Sub

    ''' <summary>
    ''' Deletes every coach within VisionDistance of the player that has a driver other than the
    ''' player and is not in WorkingBuses, together with its passengers and driver. The model test
    ''' matches any coach, including ones the game spawns. Empty coaches and coaches the player
    ''' drives are kept.
    ''' </summary>
    Public Sub DeleteUnusedBuses()

        For Each bus As Vehicle In World.GetNearbyVehicles(Game.Player.Character.Position, VisionDistance)

            If bus.Model = "coach" And Not bus.IsSeatFree(VehicleSeat.Driver) Then

                If bus.GetPedOnSeat(VehicleSeat.Driver) <> Game.Player.Character Then

                    If Not WorkingBuses.Contains(bus) Then

                        For Each passenger In bus.Passengers
                            passenger.Delete()
                        Next


                        bus.GetPedOnSeat(VehicleSeat.Driver).Delete()
                        bus.Delete()

                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Lets the on-foot player board a coach within 16 units whose front-left door is open, as
    ''' ClientEnterBus and ClientExitBus leave it at stops, by pressing Enter or the custom enter
    ''' key. The player is tasked to the front passenger seat.
    ''' </summary>
    Public Sub PlayerEnterBus()

        If Not Game.Player.Character.IsInVehicle() Then

            For Each bus As Vehicle In World.GetNearbyVehicles(Game.Player.Character.Position, 16)

                If bus.Model = "coach" And bus.IsDoorOpen(VehicleDoor.FrontLeftDoor) Then

                    If Not EnableCustomEnterKey Then

                        ' IsControlPressed reads a held control, so the enter task is issued again
                        ' on every tick the key stays down.
                        If Game.IsControlPressed(2, GTA.Control.Enter) Then
                            Game.Player.Character.Task.ClearAll()
                            Game.Player.Character.Task.EnterVehicle(bus, VehicleSeat.Passenger)
                        End If

                    Else
                        If Game.IsKeyPressed(CustomEnterKey) Then
                            Game.Player.Character.Task.ClearAll()
                            Game.Player.Character.Task.EnterVehicle(bus, VehicleSeat.Passenger)
                        End If
                    End If
                End If

            Next

        End If

        ' While the player is heading for a coach, any movement input clears the enter task, so
        ' walking away cancels boarding.
        If Game.Player.Character.GetVehicleIsTryingToEnter.Model = "coach" Then
            If Game.IsControlPressed(2, GTA.Control.MoveUp) Or Game.IsControlPressed(2, GTA.Control.MoveDown) Or Game.IsControlPressed(2, GTA.Control.MoveRight) Or Game.IsControlPressed(2, GTA.Control.MoveLeft) Or Game.IsControlPressed(2, GTA.Control.MoveUpOnly) Or Game.IsControlPressed(2, GTA.Control.MoveDownOnly) Or Game.IsControlPressed(2, GTA.Control.MoveRightOnly) Or Game.IsControlPressed(2, GTA.Control.MoveLeftOnly) Then
                Game.Player.Character.Task.ClearAll()
            End If
        End If


    End Sub

    Public Sub DisplayHelpTextThisFrame(ByVal text As String)

        [Function].Call(Native.Hash._SET_TEXT_COMPONENT_FORMAT, "STRING")
        [Function].Call(Native.Hash._ADD_TEXT_COMPONENT_STRING, text)
        [Function].Call(Native.Hash._DISPLAY_HELP_TEXT_FROM_STRING_LABEL, 0, 0, 10, -1)

    End Sub

    ''' <summary>
    ''' Remembers the player's last vehicle when it is a bicycle. Any other vehicle leaves LastBike
    ''' unchanged, so riding a coach keeps the bike remembered.
    ''' </summary>
    Public Sub SaveBike()
        If Entity.Exists(Game.Player.Character.LastVehicle) Then
            If Game.Player.Character.LastVehicle.ClassType = VehicleClass.Cycles Then
                LastBike = Game.Player.Character.LastVehicle
            End If
        End If
    End Sub

    ''' <summary>
    ''' True while LastBike is attached to a coach.
    ''' </summary>
    Public BikeAttached As Boolean = False

    ''' <summary>
    ''' Carries the player's bicycle on the coach. When the player is in a coach and the bike is
    ''' within 13 units of its driver, the bike is attached to the coach. When the player is back on
    ''' foot, the bike is set down beside the coach and the player is sent to ride it. Movement
    ''' input cancels that ride task.
    ''' </summary>
    Public Sub AttachDettachBike()

        If Not BikeAttached And Entity.Exists(LastBike) Then
            If Game.Player.Character.IsInVehicle Then
                ' While the player is in a vehicle, LastVehicle is that vehicle, so this tests the
                ' coach the player is sitting in.
                If Game.Player.Character.LastVehicle.Model = "coach" And LastBike.Position.DistanceTo(Game.Player.Character.LastVehicle.Driver.Position) < 13 Then

                    ' A bmx sits lower (z −1.15) than other bikes (z −0.9). Both use the same x
                    ' and y offset and a 180° turn.
                    If LastBike.Model = "bmx" Then
                        LastBike.AttachTo(Game.Player.Character.LastVehicle, 0, New Vector3(-0.8, -0.8, -1.15), New Vector3(0, 0, 180))
                        BikeAttached = True
                    Else
                        LastBike.AttachTo(Game.Player.Character.LastVehicle, 0, New Vector3(-0.8, -0.8, -0.9), New Vector3(0, 0, 180))
                        BikeAttached = True
                    End If

                End If
            End If
        End If

        If BikeAttached And Entity.Exists(LastBike) Then
            If Not Game.Player.Character.IsInVehicle Then
                ' Attaching at (2.2, 5.0, 0) turned 270° and detaching at once places the bike
                ' beside the coach with a set heading, both taken in the coach's frame.
                LastBike.AttachTo(Game.Player.Character.LastVehicle, 0, New Vector3(2.2, 5.0, 0), New Vector3(0, 0, 270))

                LastBike.Detach()
                BikeAttached = False

                Game.Player.Character.Task.EnterVehicle(LastBike, VehicleSeat.Driver)

            End If
        End If

        If Game.Player.Character.GetVehicleIsTryingToEnter = LastBike Then
            If Game.IsControlPressed(2, GTA.Control.MoveUp) Or Game.IsControlPressed(2, GTA.Control.MoveDown) Or Game.IsControlPressed(2, GTA.Control.MoveRight) Or Game.IsControlPressed(2, GTA.Control.MoveLeft) Or Game.IsControlPressed(2, GTA.Control.MoveUpOnly) Or Game.IsControlPressed(2, GTA.Control.MoveDownOnly) Or Game.IsControlPressed(2, GTA.Control.MoveRightOnly) Or Game.IsControlPressed(2, GTA.Control.MoveLeftOnly) Then
                Game.Player.Character.Task.ClearAll()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Station board switch. Update toggles it with the display key, and BusDisplay turns it off
    ''' when the player is not at a stop.
    ''' </summary>
    Public DisplayBD As Boolean = False
    ''' <summary>
    ''' Draws the board for stops within DisplayRadius of an on-foot player. For each such stop it
    ''' finds the line's closest approaching bus, counted in stops, and fills the next of eight rows
    ''' with the line, the destination terminal and the stop count. It also gives the closest buses
    ''' map blips. With no stop in range, it turns DisplayBD off and removes all bus blips, so the
    ''' board must be switched on again at the next stop.
    ''' </summary>
    Public Sub BusDisplay()

        Dim Display As Boolean = False


        Dim ClosestBuses As New List(Of Vehicle)

        Dim CurrentStationName As String = ""
        Dim OneDestination As String = "", TwoDestination As String = "", ThreeDestination As String = "", FourDestination As String = "", FiveDestination As String = "", SixDestination As String = "", SevenDestination As String = "", EightDestination As String = ""
        Dim OneDistance, TwoDistance, ThreeDistance, FourDistance, FiveDistance, SixDistance, SevenDistance, EightDistance As Short
        Dim OneLine, TwoLine, ThreeLine, FourLine, FiveLine, SixLine, SevenLine, EightLine As Short

        Dim OneAtStation, TwoAtStation, ThreeAtStation, FourAtStation, FiveAtStation, SixAtStation, SevenAtStation, EightAtStation As Boolean

        OneLine = 0
        TwoLine = 0
        ThreeLine = 0
        FourLine = 0
        FiveLine = 0
        SixLine = 0
        SevenLine = 0
        EightLine = 0

        OneAtStation = False
        TwoAtStation = False
        ThreeAtStation = False
        FourAtStation = False
        FiveAtStation = False
        SixAtStation = False
        SevenAtStation = False
        EightAtStation = False


        ClosestBuses.Clear()

        Dim ClosestTravelDistance As Single

        For Each bus As Vehicle In WorkingBuses


            If Not WorkingBuses Is Nothing Then
                ' Only the pass for bus number 1 does the scan, so rows are built once per tick
                ' rather than once per bus. Nothing is shown while bl1n1 is missing from
                ' WorkingBuses.
                If Number(bus) = 1 Then


                    ' Stops that share coordinates match together. At LSIA (indexes 0 and 23) or
                    ' Paleto Forest (11 and 12), two rows appear: one bound for the far terminal
                    ' and one reading Terminal.
                    For CurrentStation = 0 To TerminalStationIndex(Line(bus))

                        If Game.Player.Character.Position.DistanceTo(NextStation(CurrentStation, Line(bus))) < DisplayRadius Then

                            If Not Game.Player.Character.IsInVehicle Then


                                CurrentStationName = StationName(NextStation(CurrentStation, Line(bus)))
                                Dim TerminalStation As Integer = CurrentStation


                                ' Terminal ahead of this stop: indexes 0 to 10 give 11, and 12 to
                                ' 22 give 23. At 11 or 23 the stop is itself the terminal.
                                Do While Not IsTerminal(TerminalStation, Line(bus))
                                    TerminalStation = TerminalStation + 1
                                Loop

                                ' 999 is larger than any wrapped stop count, which is at most 23,
                                ' so the first bus of the line examined always becomes the
                                ' closest.
                                Dim closestdistance As Integer = 999
                                Dim ClosestBusIsAtStation As Boolean = False

                                For Each bu As Vehicle In WorkingBuses
                                    If Line(bu) = Line(bus) Then
                                        Dim distancetothestation

                                        ' Stops away: a stopped bus counts from the stop it is at,
                                        ' a moving one from the stop it is heading for, and a
                                        ' negative result wraps by adding 24. Example for stop 5:
                                        ' a bus heading for 3 is 2 away, one heading for 7 gives
                                        ' −2 + 24 = 22, and one stopped at 5 gives 0.
                                        If IsStopped(bu) Then
                                            distancetothestation = CurrentStation - CurrentStationIndex(bu)
                                        Else
                                            distancetothestation = CurrentStation - NextStationIndex(bu)
                                        End If

                                        If distancetothestation < 0 Then
                                            distancetothestation = distancetothestation + TerminalStationIndex(Line(bus)) + 1
                                        End If

                                        If distancetothestation < closestdistance Then
                                            closestdistance = distancetothestation

                                            ' ClosestBuses keeps only the current winner: the
                                            ' previous winner is removed before the new one is
                                            ' added, and the list then decides which buses get
                                            ' blips.
                                            If ClosestBuses.Contains(ClosestBus) Then
                                                ClosestBuses.Remove(ClosestBus)
                                            End If

                                            ClosestBus = bu
                                            ClosestTravelDistance = World.CalculateTravelDistance(bu.Position, NextStation(CurrentStation, Line(bu)))

                                            If Not ClosestBuses.Contains(bu) Then
                                                ClosestBuses.Add(bu)
                                            End If

                                        End If

                                        ' Buses heading for the same stop as the current closest
                                        ' are compared by road travel distance to this stop, and
                                        ' the nearer one takes over.
                                        If NextStationIndex(bu) = NextStationIndex(ClosestBus) And Not bu Is ClosestBus Then
                                            If World.CalculateTravelDistance(bu.Position, NextStation(CurrentStation, Line(bu))) < ClosestTravelDistance Then

                                                If ClosestBuses.Contains(ClosestBus) Then
                                                    ClosestBuses.Remove(ClosestBus)
                                                End If

                                                ClosestBus = bu
                                                ClosestTravelDistance = World.CalculateTravelDistance(bu.Position, NextStation(CurrentStation, Line(bu)))

                                                If Not ClosestBuses.Contains(bu) Then
                                                    ClosestBuses.Add(bu)
                                                End If
                                            End If
                                        End If

                                        ' A bus stopped at this stop always wins, with travel
                                        ' distance 0, and its row is marked to blink.
                                        If IsStopped(bu) And CurrentStationIndex(bu) = CurrentStation Then
                                            ClosestBusIsAtStation = True

                                            If ClosestBuses.Contains(ClosestBus) Then
                                                ClosestBuses.Remove(ClosestBus)
                                            End If

                                            ClosestBus = bu
                                            ClosestTravelDistance = 0
                                            If Not ClosestBuses.Contains(bu) Then
                                                ClosestBuses.Add(bu)
                                            End If
                                        End If

                                    End If

                                Next

                                ' Rows fill in order. Once all eight are in use, further matching
                                ' stops are not shown.
                                If OneLine = 0 Then
                                    OneLine = Line(bus)
                                    OneDistance = closestdistance
                                    OneAtStation = ClosestBusIsAtStation
                                    ' The destination is the terminal's name, or the word Terminal
                                    ' when this stop is itself the terminal; the drawing code
                                    ' shows that word in red.
                                    If Not TerminalStation = CurrentStation Then
                                        OneDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        OneDestination = "Terminal"
                                    End If
                                ElseIf TwoLine = 0 Then
                                    TwoLine = Line(bus)
                                    TwoDistance = closestdistance
                                    TwoAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        TwoDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        TwoDestination = "Terminal"
                                    End If
                                ElseIf ThreeLine = 0 Then
                                    ThreeLine = Line(bus)
                                    ThreeDistance = closestdistance
                                    ThreeAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        ThreeDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        ThreeDestination = "Terminal"
                                    End If
                                ElseIf FourLine = 0 Then
                                    FourLine = Line(bus)
                                    FourDistance = closestdistance
                                    FourAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        FourDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        FourDestination = "Terminal"
                                    End If
                                ElseIf FiveLine = 0 Then
                                    FiveLine = Line(bus)
                                    FiveDistance = closestdistance
                                    FiveAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        FiveDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        FiveDestination = "Terminal"
                                    End If
                                ElseIf SixLine = 0 Then
                                    SixLine = Line(bus)
                                    SixDistance = closestdistance
                                    SixAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        SixDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        SixDestination = "Terminal"
                                    End If
                                ElseIf SevenLine = 0 Then
                                    SevenLine = Line(bus)
                                    SevenDistance = closestdistance
                                    SevenAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        SevenDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        SevenDestination = "Terminal"
                                    End If
                                ElseIf EightLine = 0 Then
                                    EightLine = Line(bus)
                                    EightDistance = closestdistance
                                    EightAtStation = ClosestBusIsAtStation
                                    If Not TerminalStation = CurrentStation Then
                                        EightDestination = StationName(NextStation(TerminalStation, Line(bus)))
                                    Else
                                        EightDestination = "Terminal"
                                    End If
                                End If

                                Display = True

                            End If

                        End If

                    Next

                End If
            End If

        Next

        If Display Then

            ' Base panel: a 400 × 163 translucent black box holding the logo, the centred stop
            ' name and a Stops heading. Each further row sits 40 pixels lower than the one before.
            Dim OneRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY), New Size(400, 163), Color.FromArgb(150, 0, 0, 0))
            OneRectangle.Draw()

            UI.DrawTexture(".\\scripts\\Coach2\\Images\\Dashound_Logo.png", 0, 1, 100, New Point(DisplayX + 148, DisplayY + 17), New Size(102, 34))

            Dim UIText As UIText = New UIText(CurrentStationName, New Point(DisplayX + 200, DisplayY + 66), 1, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, True)
            UIText.Draw()

            UIText = New UIText("Stops", New Point(DisplayX + 370, DisplayY + 116), 0.25, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, True)
            UIText.Draw()

            If OneLine <> 0 Then
                ' Rows for a bus at the stop blink. CInt rounds Timer / 30 to the nearest whole
                ' number, so the phase flips near ticks 15, 45, 75 and so on. Timer 44 gives 1 and
                ' hides the row; Timer 46 gives 2 and shows it.
                If Not OneAtStation Or (OneAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 114), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(OneLine, New Point(DisplayX + 71, DisplayY + 114), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If OneDestination = "Terminal" Then
                        UIText = New UIText(OneDestination, New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(OneDestination, New Point(DisplayX + 112, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(OneDistance, New Point(DisplayX + 360, DisplayY + 127), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If TwoLine <> 0 Then
                Dim TwoRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 163), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                TwoRectangle.Draw()
                If Not TwoAtStation Or (TwoAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 154), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(TwoLine, New Point(DisplayX + 71, DisplayY + 154), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If TwoDestination = "Terminal" Then
                        UIText = New UIText(TwoDestination, New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(TwoDestination, New Point(DisplayX + 112, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(TwoDistance, New Point(DisplayX + 360, DisplayY + 167), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If ThreeLine <> 0 Then
                If Not ThreeAtStation Or (ThreeAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    Dim ThreeRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 203), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                    ThreeRectangle.Draw()

                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 194), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(ThreeLine, New Point(DisplayX + 71, DisplayY + 194), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If ThreeDestination = "Terminal" Then
                        UIText = New UIText(ThreeDestination, New Point(DisplayX + 112, DisplayY + 207), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(ThreeDestination, New Point(DisplayX + 112, DisplayY + 207), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(ThreeDistance, New Point(DisplayX + 360, DisplayY + 207), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If FourLine <> 0 Then
                If Not FourAtStation Or (FourAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    Dim FourRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 243), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                    FourRectangle.Draw()

                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 234), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(FourLine, New Point(DisplayX + 71, DisplayY + 234), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If FourDestination = "Terminal" Then
                        UIText = New UIText(FourDestination, New Point(DisplayX + 112, DisplayY + 247), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(FourDestination, New Point(DisplayX + 112, DisplayY + 247), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(FourDistance, New Point(DisplayX + 360, DisplayY + 247), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If FiveLine <> 0 Then
                If Not FiveAtStation Or (FiveAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    Dim FiveRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 283), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                    FiveRectangle.Draw()

                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 274), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(FiveLine, New Point(DisplayX + 71, DisplayY + 274), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If FiveDestination = "Terminal" Then
                        UIText = New UIText(FiveDestination, New Point(DisplayX + 112, DisplayY + 287), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(FiveDestination, New Point(DisplayX + 112, DisplayY + 287), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(FiveDistance, New Point(DisplayX + 360, DisplayY + 287), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If SixLine <> 0 Then
                If Not SixAtStation Or (SixAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    Dim SixRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 323), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                    SixRectangle.Draw()

                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 314), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(SixLine, New Point(DisplayX + 71, DisplayY + 314), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If SixDestination = "Terminal" Then
                        UIText = New UIText(SixDestination, New Point(DisplayX + 112, DisplayY + 327), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(SixDestination, New Point(DisplayX + 112, DisplayY + 327), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(SixDistance, New Point(DisplayX + 360, DisplayY + 327), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If SevenLine <> 0 Then
                If Not SevenAtStation Or (SevenAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    Dim SevenRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 363), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                    SevenRectangle.Draw()

                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 354), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(SevenLine, New Point(DisplayX + 71, DisplayY + 354), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If SevenDestination = "Terminal" Then
                        UIText = New UIText(SevenDestination, New Point(DisplayX + 112, DisplayY + 367), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(SevenDestination, New Point(DisplayX + 112, DisplayY + 367), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If
                    UIText = New UIText(SevenDistance, New Point(DisplayX + 360, DisplayY + 367), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If EightLine <> 0 Then
                If Not EightAtStation Or (EightAtStation And CInt(Timer / 30) Mod 2 = 0) Then
                    Dim EightRectangle As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY + 403), New Size(400, 40), Color.FromArgb(150, 0, 0, 0))
                    EightRectangle.Draw()

                    UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 394), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    UIText = New UIText(EightLine, New Point(DisplayX + 71, DisplayY + 394), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                    UIText.Draw()

                    If EightDestination = "Terminal" Then
                        UIText = New UIText(EightDestination, New Point(DisplayX + 112, DisplayY + 407), 0.5, Color.FromArgb(255, 255, 0, 0), GTA.Font.Monospace, False)
                        UIText.Draw()
                    Else
                        UIText = New UIText(EightDestination, New Point(DisplayX + 112, DisplayY + 407), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UIText.Draw()
                    End If

                    UIText = New UIText(EightDistance, New Point(DisplayX + 360, DisplayY + 407), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UIText.Draw()
                End If
            End If

            If Not ClosestBuses Is Nothing Then
                ' Blips are refreshed every 15 ticks. Each closest bus without a blip gets a bus
                ' sprite at scale 0.8, and the blip flashes when that bus is stopped within
                ' DisplayRadius + 11 units of the player (23 by default).
                If Timer Mod 15 = 0 Then

                    For Each bus In ClosestBuses
                        If Not bus.CurrentBlip.Exists Then
                            bus.AddBlip()
                            bus.CurrentBlip.Sprite = BlipSprite.Bus
                            bus.CurrentBlip.Scale = 0.8
                            bus.CurrentBlip.Color = CType(54, BlipColor)
                            If IsStopped(bus) And bus.Position.DistanceTo2D(Game.Player.Character.Position) < (DisplayRadius + 11) Then
                                bus.CurrentBlip.IsFlashing = True
                            End If
                        End If
                    Next


                    ' Working buses that are not among the closest lose their blip.
                    For Each bus In WorkingBuses

                        If ClosestBuses.Contains(bus) Then
                            If IsStopped(bus) And bus.Position.DistanceTo2D(Game.Player.Character.Position) < (DisplayRadius + 11) Then
                                bus.CurrentBlip.IsFlashing = True
                            End If
                        Else
                            bus.CurrentBlip.Remove()
                        End If

                    Next
                End If
            End If

        Else
            DisplayBD = False

            For Each bus In WorkingBuses
                bus.CurrentBlip.Remove()
            Next
        End If
    End Sub

    ''' <summary>
    ''' On-board sign for a player in a line coach. It shows the line number, the destination terminal at
    ''' the top and the coming stops below.
    ''' </summary>
    Public Sub BusDisplayInBus()
        If Game.Player.Character.IsInVehicle Then
            ' Line(...) <> 0 limits the sign to the ten line coaches; any other coach shows
            ' nothing.
            If Game.Player.Character.LastVehicle.Model = "coach" And Line(Game.Player.Character.LastVehicle) <> 0 Then
                Dim bus As Vehicle = Game.Player.Character.LastVehicle


                ' Two terminal searches: one from the next stop, used while driving, and one from
                ' the current stop, used while stopped. Example: a bus heading for 9 gives 11,
                ' while a bus heading for 0 gives 11 from its next stop and 23 from its current
                ' stop, which is itself a terminal.
                Dim TerminalFromNextStop As Integer = NextStationIndex(bus)
                Dim TerminalFromCurrentStop As Integer = CurrentStationIndex(bus)

                Do While Not IsTerminal(TerminalFromNextStop, Line(bus))
                    TerminalFromNextStop = TerminalFromNextStop + 1
                Loop


                Do While Not IsTerminal(TerminalFromCurrentStop, Line(bus))
                    TerminalFromCurrentStop = TerminalFromCurrentStop + 1
                Loop

                Dim rect As UIRectangle = New UIRectangle(New Point(DisplayX, DisplayY), New Size(400, 170), Color.FromArgb(150, 0, 0, 0))
                rect.Draw()

                Dim UITexts As UIText = New UIText("D", New Point(DisplayX + 50, DisplayY + 23), 1, Color.FromArgb(255, 76, 123, 191), GTA.Font.ChaletLondon, True)
                UITexts.Draw()

                UITexts = New UIText(Line(bus), New Point(DisplayX + 71, DisplayY + 23), 1, Color.FromArgb(255, 237, 54, 50), GTA.Font.ChaletLondon, True)
                UITexts.Draw()

                ' The headline names the terminal the bus is bound for, taken from the next stop
                ' while moving and from the current stop while stopped.
                If Not IsStopped(bus) Then
                    UITexts = New UIText(StationName(NextStation(TerminalFromNextStop, Line(bus))), New Point(DisplayX + 256, DisplayY + 25), 0.72, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, True)
                    UITexts.Draw()

                Else
                    UITexts = New UIText(StationName(NextStation(TerminalFromCurrentStop, Line(bus))), New Point(DisplayX + 256, DisplayY + 25), 0.72, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, True)
                    UITexts.Draw()
                End If

                UITexts = New UIText("Next Stop", New Point(DisplayX + 56, DisplayY + 150), 0.25, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, True)
                UITexts.Draw()

                Dim TerminalListed As Boolean = False

                ' While moving, up to four stops are listed upward from the next one in 20-pixel
                ' steps, ending with the terminal. Example: heading for 9 lists Procopio Beach,
                ' Paleto Bay and Paleto Forest, then stops.
                If Not IsStopped(bus) Then
                    UITexts = New UIText(StationName(NextStation(NextStationIndex(bus), Line(bus))), New Point(DisplayX + 112, DisplayY + 140), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                    UITexts.Draw()

                    ' TerminalListed ends the list at the terminal, so stops beyond it are never
                    ' shown.
                    If NextStationIndex(bus) = TerminalFromNextStop Then
                        TerminalListed = True
                    End If

                    If TerminalListed = False Then
                        UITexts = New UIText(StationName(NextStation(NextStationIndex(bus) + 1, Line(bus))), New Point(DisplayX + 112, DisplayY + 140 - 20), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()

                        If (NextStationIndex(bus) + 1) = TerminalFromNextStop Then
                            TerminalListed = True
                        End If
                    End If

                    If TerminalListed = False Then
                        UITexts = New UIText(StationName(NextStation(NextStationIndex(bus) + 2, Line(bus))), New Point(DisplayX + 112, DisplayY + 140 - 40), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()

                        If (NextStationIndex(bus) + 2) = TerminalFromNextStop Then
                            TerminalListed = True
                        End If
                    End If

                    If TerminalListed = False Then
                        UITexts = New UIText(StationName(NextStation(NextStationIndex(bus) + 3, Line(bus))), New Point(DisplayX + 112, DisplayY + 140 - 60), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()
                    End If

                Else
                    ' While stopped, the current stop blinks with the same Timer / 30 phase as the
                    ' station board, and the list starts from that stop.
                    If CInt(Timer / 30) Mod 2 = 0 Then
                        UITexts = New UIText(StationName(NextStation(CurrentStationIndex(bus), Line(bus))), New Point(DisplayX + 112, DisplayY + 140), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()
                    End If

                    If CurrentStationIndex(bus) = TerminalFromCurrentStop Then
                        TerminalListed = True
                    End If

                    If TerminalListed = False Then
                        UITexts = New UIText(StationName(NextStation(CurrentStationIndex(bus) + 1, Line(bus))), New Point(DisplayX + 112, DisplayY + 140 - 20), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()

                        If (CurrentStationIndex(bus) + 1) = TerminalFromCurrentStop Then
                            TerminalListed = True
                        End If
                    End If

                    If TerminalListed = False Then
                        UITexts = New UIText(StationName(NextStation(CurrentStationIndex(bus) + 2, Line(bus))), New Point(DisplayX + 112, DisplayY + 140 - 40), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()

                        If (CurrentStationIndex(bus) + 2) = TerminalFromCurrentStop Then
                            TerminalListed = True
                        End If
                    End If

                    If TerminalListed = False Then
                        UITexts = New UIText(StationName(NextStation(CurrentStationIndex(bus) + 3, Line(bus))), New Point(DisplayX + 112, DisplayY + 140 - 60), 0.5, Color.FromArgb(255, 255, 255, 255), GTA.Font.Monospace, False)
                        UITexts.Draw()
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes 15 from the player's money once per ride when the player sits in a coach's front
    ''' passenger seat. FarePayed blocks repeat charges until the player is on foot again. Any coach
    ''' counts, not only the ten line buses.
    ''' </summary>
    Public Sub BusFare()
        If Game.Player.Character.IsInVehicle Then
            If Game.Player.Character.LastVehicle.Model = "coach" Then
                If Game.Player.Character.LastVehicle.GetPedOnSeat(VehicleSeat.Passenger) = Game.Player.Character And Not FarePayed Then
                    Game.Player.Money = Game.Player.Money - 15
                    FarePayed = True
                End If
            End If
        Else
            FarePayed = False
        End If
    End Sub

    ''' <summary>
    ''' Nothing but LoadSettings runs until the settings load. After that, Timer advances every
    ''' tick. The scheduled block runs once Timer passes FeatureBegin × 30, and the player features
    ''' start RefreshTime + 120 ticks later (1650 with defaults). Once ScriptAborted has set
    ''' deleted, only Timer keeps counting.
    ''' </summary>
    Public Sub Update(sender As Object, e As EventArgs) Handles MyBase.Tick

        If SettingsLoaded = False Then

            Call LoadSettings()
        End If

        If SettingsLoaded Then

            If Timer > 30 * FeatureBegin And Not deleted Then

                ' The refresh steps run on the same tick in this order: AddBuses, SpawnBuses,
                ' SetBusesList, tasking, FixDriverDespawn, DeleteUnusedBuses and
                ' DeleteNotInRithmeBuses. SetBusesList runs before DeleteUnusedBuses, which
                ' deletes driven coaches missing from WorkingBuses, so buses created earlier in
                ' the tick are already listed by the time it runs.
                If Timer Mod RefreshTime = 0 Then
                    Call AddBuses()
                End If

                If Timer Mod RefreshTime = 0 Then
                    Call SpawnBuses()
                End If

                If Timer Mod RefreshTime = 0 Then
                    Call SetBusesList()
                End If

                ' TaskingEnabled gates only the tasking step. WorkingBusesCurrent is pointed at the
                ' same list just before tasking.
                If Timer Mod RefreshTime = 0 And Not WorkingBuses Is Nothing And TaskingEnabled Then
                    If Not WorkingBuses Is Nothing Then
                        WorkingBusesCurrent = WorkingBuses
                        Call TaskBusesToFollowStationSeries()
                    End If
                End If

                If Timer Mod RefreshTime = 0 Then
                    Call FixDriverDespawn()
                End If

                If Timer Mod RefreshTime = 0 Then
                    If DeleteUnusedBuses2 Then
                        Call DeleteUnusedBuses()
                    End If
                End If

                If Timer Mod RefreshTime = 0 Then
                    Call DeleteNotInRithmeBuses()
                End If

                ' From here, the player features run on every tick: the boards, boarding,
                ' SkipTrack, bike handling and the fare.
                If Timer > (FeatureBegin * 30 + RefreshTime + 120) Then
                    If IsPremuim Then

                        ' The station board draws only while DisplayBD is on. The in-bus sign
                        ' draws whenever the player is in a line coach.
                        If DisplayBD Then
                            Call BusDisplay()
                        End If

                        Call BusDisplayInBus()
                    End If
                    Call PlayerEnterBus()
                    Call SkipTrack()
                    Call SaveBike()
                    Call AttachDettachBike()
                    Call BusFare()
                End If

                ' The Context control uses IsControlJustPressed, which fires once per press. The
                ' custom key uses IsKeyPressed, which is True on every tick it is held.
                If (Not EnableCustomDisplayKey And Game.IsControlJustPressed(2, GTA.Control.Context)) Or (EnableCustomDisplayKey And Game.IsKeyPressed(CustomDisplayKey)) Then

                    ' DisplayKeyReady debounces the toggle. It is cleared on every toggle and set
                    ' again only on every fourth tick, so a press changes the board at most once
                    ' per 4 ticks. Clearing it in this first block also stops the second block
                    ' from switching the board straight back off on the same press.
                    If Not DisplayBD And DisplayKeyReady Then
                        DisplayBD = True
                        DisplayKeyReady = False
                    End If

                    ' Turning the board off also removes every working bus's blip at once.
                    If DisplayBD And DisplayKeyReady Then
                        DisplayBD = False
                        If Not WorkingBuses Is Nothing Then
                            For Each bus In WorkingBuses
                                bus.CurrentBlip.Remove()
                            Next
                        End If
                        DisplayKeyReady = False
                    End If
                End If
            End If

            Timer = Timer + 1

            If Timer Mod 4 = 0 Then
                DisplayKeyReady = True
            End If

            ' Wind-back: once Timer passes 9999999 and no working bus holds a nonzero TimerSet,
            ' Timer jumps to FeatureBegin × 30 + 18001, which is 19501 with defaults. That value
            ' is above both start thresholds, so the features continue without a new start delay.
            If Timer > 9999999 Then
                Dim AnyTimerSet As Boolean = False

                For Each bus As Vehicle In WorkingBuses
                    If TimerSet(bus) = 0 Then

                    Else
                        AnyTimerSet = True
                    End If
                Next

                If Not AnyTimerSet Then
                    Timer = FeatureBegin * 30 + 18001
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Set by ScriptAborted. Update skips its whole scheduled block once this is True.
    ''' </summary>
    Public deleted As Boolean = False

    ''' <summary>
    ''' Runs when the script is aborted. It deletes each working bus with its passengers and driver,
    ''' then deletes every coach left in the world the same way, whoever spawned it, and sets
    ''' deleted.
    ''' </summary>
    Public Sub ScriptAborted(sender As Object, e As EventArgs) Handles MyBase.Aborted

        For Each bus In WorkingBuses
            For Each passenger In bus.Passengers
                passenger.Delete()
            Next

            bus.GetPedOnSeat(VehicleSeat.Driver).Delete()
            bus.Delete()
        Next

        For Each bus In World.GetAllVehicles()
            If bus.Model = "coach" Then
                For Each passenger In bus.Passengers
                    passenger.Delete()
                Next

                bus.GetPedOnSeat(VehicleSeat.Driver).Delete()
                bus.Delete()
            End If
        Next

        deleted = True
    End Sub

    ''' <summary>
    ''' Debounce flag for the display key. Update sets it on every fourth tick and clears it on each
    ''' toggle.
    ''' </summary>
    Public DisplayKeyReady As Boolean = False
    Public TaskingEnabled As Boolean = True
    Public Sub Pressed(ByVal sender As Object, ByVal k As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        If k.KeyCode = Keys.NumPad9 Then

        End If

        If k.KeyCode = Keys.NumPad7 Then

        End If

    End Sub
End Class
