''' <summary>
''' Starts the script, checks the player begins at the origin, then after 300 ticks expects each
''' battery texture drawn exactly once and no missing texture.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub LoadedScriptRunsAndDrawsItsBattery()
        StartScript()
        Assert.Equal(New Vector3(0, 0, 0), Game.Player.Character.Position)
        Ticks(300)
        For Each part As String In {"battery_bg.png", "\battery.png", "battery_cell_1.png", "battery_cell_2.png", "battery_cell_3.png"}
            Assert.Equal(1, Drawn("texture", part))
        Next
        Assert.Equal(0, Drawn("texture", "(missing)"))
    End Sub
End Class
