''' <summary>
''' The custom enter and display keys of Coach2.ini.
''' </summary>
Public Class KeyTests

    ''' <summary>
    ''' With the custom enter key switched on, the Enter control must no longer start boarding,
    ''' while the configured K key must put the player in the passenger seat within ten refreshes
    ''' (300 frames).
    ''' </summary>
    <Fact>
    Sub TheCustomEnterKeyBoardsTheCoachInsteadOfEnter()
        WithSettings(Sub()
                         Dim Line As Coach2.Coach2 = Started(2)
                         Dim bus As Vehicle = BusAt(Line, 2)
                         Run("tick 30", "control Enter", "tick 1")
                         Assert.False(Game.Player.Character.IsGettingIntoAVehicle)
                         Run("key K")
                         Assert.True(Until(Function() bus.GetPedOnSeat(VehicleSeat.Passenger) = Game.Player.Character, 10))
                     End Sub, "ENABLECUSTOMENTERKEY=True", "CUSTOMENTERKEY=K")
    End Sub

    <Fact>
    Sub TheCustomDisplayKeySwitchesTheBoard()
        WithSettings(Sub()
                         Dim Line As Coach2.Coach2 = Started(2)
                         ' The Context control is pressed first to show that it no longer toggles
                         ' the board once the custom display key is enabled.
                         Run("control Context", "tick 4")
                         Assert.False(Line.DisplayBD)
                         Run("key K", "tick 4")
                         Assert.True(Line.DisplayBD)
                     End Sub, "ENABLECUSTOMDISPLAYKEY=True", "CUSTOMDISPLAYKEY=K")
    End Sub

End Class
