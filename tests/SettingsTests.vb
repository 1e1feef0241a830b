''' <summary>
''' LoadSettings on Coach2.ini beside Coach2.dll, and the host's start of the script.
''' </summary>
Public Class SettingsTests

    <Fact>
    Sub TheSettingsFileIsReadIntoTheFields()
        Dim Line As Coach2.Coach2 = Start()
        ' One frame is enough for LoadSettings to read the shipped file.
        Run("tick 1")
        Assert.True(Line.SettingsLoaded)
        ' The shipped values are joined in field order, so a change to any one of them fails this
        ' single comparison.
        Assert.Equal("True False E 427 30 14 50 13 13 False D", String.Join(" ", Line.DeleteUnusedBuses2, Line.EnableCustomEnterKey, Line.CustomEnterKey, Line.DrivingStyle, Line.Speed, Line.WaitTime, Line.FeatureBegin, Line.DisplayX, Line.DisplayY, Line.EnableCustomDisplayKey, Line.CustomDisplayKey))

        ' Only the SPEED and CUSTOMENTERKEY lines are replaced. WithSettings restores the shipped
        ' file even if the assertions fail.
        WithSettings(Sub()
                         Dim Changed As Coach2.Coach2 = Start()
                         Run("tick 1")
                         Assert.Equal(45, Changed.Speed)
                         Assert.Equal(System.Windows.Forms.Keys.K, Changed.CustomEnterKey)
                     End Sub, "SPEED=45", "CUSTOMENTERKEY=K")
    End Sub

    <Fact>
    Sub ANumberThatIsNotANumberLeavesTheSettingsUnloadedAndTheHostAbortsTheScript()
        ' A non-numeric SPEED must leave SettingsLoaded false, and the host must report the abort
        ' and drop the script from its list.
        WithSettings(Sub()
                         Dim Line As Coach2.Coach2 = Start()
                         Dim output As String = Run("tick 1")
                         Assert.False(Line.SettingsLoaded)
                         Assert.Contains("aborted: Coach2", output)
                         Assert.Empty(Scripts)
                     End Sub, "SPEED=fast")
    End Sub

    <Fact>
    Sub TheHostLoadsCoach2FromTheScriptsFolderAndShowsItsFrames()
        World.Reset()
        ' Loading from the copied scripts folder must yield exactly one script, a Coach2.
        Scripts = Host.LoadScripts(Path.Combine(GameFolder(), "scripts"))
        Assert.IsType(Of Coach2.Coach2)(Scripts.Single())

        ' The run goes past the 1651 frames the line needs, then puts the player near the Downtown
        ' stop and opens the board. The board must show the logo, the stop name and at least one
        ' coach.
        Dim shown As String = Run("tick 1700", "player 351 -714 29", "control Context", "tick 2", "show")
        Assert.Contains("texture .\\scripts\\Coach2\\Images\\Dashound_Logo.png at 161,30 size 102x34 found", shown)
        Assert.Contains("text ""Downtown"" at 213,79", shown)
        Assert.Matches("vehicle \d+ coach at", shown)
        Assert.Contains("aborted: Coach2", Run("abort"))
    End Sub

End Class
