Imports System.IO
Imports System.Threading

''' <summary>The player's HUD, the radio panel on the Q key, and the menu another script opens.</summary>
Public Class HudRadioMenuTests
    ''' <summary>
    ''' The path is relative to the working directory, which StartScript sets to the host's folder.
    ''' The menu tests edit this file and write the original text back in Finally.
    ''' </summary>
    Private Shared ReadOnly Ini As String = Path.Combine("scripts", "Watch Dogs mod", "settings.ini")

    ' ---- HUD ----

    <Fact>
    Public Sub WeaponBoxShowsClipAndReserveForGunsAndACountForThrowables()
        StartScript()
        Ticks(2)
        Assert.Equal(0, Drawn("texture", "weapon_backg.png"))
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_pistol", 60, 12)
        Ticks(2)
        Assert.Equal(1, Drawn("texture", "weapon_backg.png"))
        Assert.Equal(1, Drawn("texture", "weapon icons\pistol.png"))
        ' 12 in the clip and 60 in all give "12 | 48": the clip, then the rest of the ammunition.
        Assert.Equal(1, Drawn("text", "12 | 48"))
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_grenade", 5, 5)
        Ticks(2)
        Assert.Equal(1, Drawn("texture", "weapon icons\grenade.png"))
        ' Drawn matches any text containing the string, so the exact name is compared here to
        ' count only the "5" for the grenades. No separator is drawn for a throwable.
        Assert.Equal(1, StandIn.Frame.Where(Function(d) d.Kind = "text" AndAlso d.Name = "5").Count())
        Assert.Equal(0, Drawn("text", " | "))
    End Sub

    <Fact>
    Public Sub BatteryBelowOneChargeIsRedAndRechargesToACellAndNoFurtherThanThree()
        StartScript()
        StandIn.Clock = New TimeSpan(22, 0, 0)
        Ticks(2)
        ' The wheel's blackout spends all three charges; it fires once the phone is up.
        UseHackerRow(5)
        Ticks(24)
        Thread.Sleep(200)
        Ticks(2)
        Assert.Equal(System.Drawing.Color.Red.ToArgb(), BatteryFrame().Color.ToArgb())
        Assert.Equal(0, Drawn("texture", "battery_cell_"))
        ' 0.0015 a tick: one charge takes 667 ticks.
        Ticks(600)
        ' 600 ticks is 0.9 of a charge, so there is still no cell. 100 more make 700, past the 667
        ' needed for the first cell.
        Assert.Equal(0, Drawn("texture", "battery_cell_"))
        Ticks(100)
        Assert.Equal(System.Drawing.Color.White.ToArgb(), BatteryFrame().Color.ToArgb())
        Assert.Equal(1, Drawn("texture", "battery_cell_1.png"))
        Assert.Equal(0, Drawn("texture", "battery_cell_2.png"))
        ' 2700 ticks in all would be about four charges, yet only three cells are drawn and never
        ' a fourth.
        Ticks(2000)
        Assert.Equal(3, Drawn("texture", "battery_cell_"))
        Assert.Equal(0, Drawn("texture", "battery_cell_4"))
    End Sub

    <Fact>
    Public Sub BloodOverlayShowsOnADropOfHealthAndFadesOut()
        StartScript()
        Ticks(2)
        Assert.Equal(0, Drawn("texture", "bloodFX_"))
        StandIn.Damage(Game.Player.Character, 30)
        Ticks(1)
        Assert.Equal(2, Drawn("texture", "bloodFX_"))
        ' 700 less 5 a tick: gone after 140 ticks; the health that stays low does not restart it.
        Ticks(138)
        ' 139 ticks after the hit it still shows. Two more ticks make 141, past the 140 worked out
        ' above.
        Assert.Equal(2, Drawn("texture", "bloodFX_"))
        Ticks(2)
        Assert.Equal(0, Drawn("texture", "bloodFX_"))
    End Sub

    <Fact>
    Public Sub WantedPanelShowsHeatStarsThenTheWantedLevelInRed()
        StartScript()
        Ticks(2)
        Assert.Equal(0, Drawn("texture", "wanted_backg.png"))
        Game.Player.WantedLevel = 3
        ' The stars blink, so the highest count over 35 ticks is used: three white stars for level
        ' 3 and no red ones yet.
        Assert.Equal(3, MostDrawn("wanted_star.png", 35))
        Assert.Equal(0, Drawn("texture", "wanted_star_red.png"))
        ' The level itself is read every 201 ticks; then the stars and the frame turn red.
        Ticks(170)
        ' 2 + 35 + 170 = 207 ticks since start, past the read at 201.
        Assert.Equal(3, MostDrawn("wanted_star_red.png", 35))
        Assert.Equal(1, StandIn.Frame.Where(Function(d) d.Name.EndsWith("wanted_frame.png") AndAlso d.Color.ToArgb() = System.Drawing.Color.Red.ToArgb()).Count())
    End Sub

    <Fact>
    Public Sub WantedPanelShowsTheCallAndThenTheSearch()
        StartScript()
        ' A witness stands 5 m from the player, who is then armed; 60 ticks alone are too short
        ' for a call.
        Spawn("ped", "a_m_y_business_01", 0, 5, 180)
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_pistol", 60, 12)
        Ticks(60)
        Assert.Equal(0, Drawn("texture", "wanted_calling.png"))
        ' The witness calls after seeing the armed player for 10 s; the call lasts 9.5 s.
        Thread.Sleep(10500)
        Ticks(30)
        Assert.Equal(1, Drawn("texture", "wanted_calling.png"))
        Assert.Equal(0, Drawn("texture", "wanted_search.png"))
        ' The waits are in real time. 10.5 s passes the 10 s of sight, and 9.7 s more passes the
        ' 9.5 s call, after which the search shows with a percentage.
        Thread.Sleep(9700)
        Ticks(30)
        Assert.Equal(1, Drawn("texture", "wanted_search.png"))
        Assert.Equal(0, Drawn("texture", "wanted_calling.png"))
        Assert.Equal(1, Drawn("text", "%"))
    End Sub

    <Fact>
    Public Sub WaypointMarkersWithDistanceShowOnlyWhileAiming()
        StartScript()
        StandIn.AddWaypoint(10, 50)
        StandIn.AddWaypoint(-10, 40)
        Ticks(2)
        Assert.Equal(0, Drawn("texture", "waypoint.png"))
        StandIn.ControlsDown.Add(Play.Aim)
        Ticks(2)
        Assert.Equal(2, StandIn.Frame.Where(Function(d) d.Name.EndsWith("waypoint.png") AndAlso d.X > 0 AndAlso d.X < 1).Count())
        ' Whole metres from the player to the point 1 m over the ground under each blip.
        Assert.Equal(1, Drawn("text", "51"))
        ' From the origin, the distance to (10, 50, 1) is the root of 2601, which is 51. The
        ' distance to (-10, 40, 1) is the root of 1701, about 41.2, drawn as 41.
        Assert.Equal(1, Drawn("text", "41"))
        StandIn.ControlsDown.Remove(Play.Aim)
        Ticks(2)
        Assert.Equal(0, Drawn("texture", "waypoint.png"))
    End Sub

    ' ---- radio panel ----

    <Fact>
    Public Sub HoldingQShowsThePanelWhereTheMouseTunesAndSkips()
        StartScript()
        Ticks(2)
        StandIn.KeysDown.Add(Keys.Q)
        Ticks(1)
        ' The panel needs Q held for a while: it is not shown after one tick, but it is after 550
        ' ms.
        Assert.Equal(0, Drawn("text", "change station"))
        Thread.Sleep(550)
        Ticks(1)
        Assert.Equal(1, Drawn("text", "change station"))
        Assert.True(Drawn("line", "") > 200)
        ' Each 200 up steps the station by one: from 0 to 1 turns the radio on, then 2 follows.
        ' The two steps down bring it back to 0, which is off.
        Mouse(0, 200)
        Assert.True(StandIn.RadioOn)
        Assert.Equal(1, StandIn.RadioStation)
        Mouse(0, 200)
        Assert.Equal(2, StandIn.RadioStation)
        Mouse(300, 0)
        ' A sideways move makes exactly one call of this native.
        Assert.Equal(1, Called(CType(&H6DDBBDD98E2E9C25UL, Hash)))
        Mouse(0, -200)
        Mouse(0, -200)
        Assert.False(StandIn.RadioOn)
        ' Index 0 is off and stepping below it stays there.
        Mouse(0, -200)
        Assert.False(StandIn.RadioOn)
        Assert.Equal(3, StandIn.CallsOf(Hash.SET_RADIO_TO_STATION_INDEX).Count)
        StandIn.KeysDown.Remove(Keys.Q)
        Ticks(2)
        Assert.Equal(0, Drawn("text", "change station"))
    End Sub

    <Fact>
    Public Sub ATapOfQFiresTheSurfaceEffectButALongerPressDoesNot()
        StartScript()
        Dim car As Entity = Spawn("vehicle", "adder", 0, 6)
        StandIn.AimAt(car)
        Ticks(2)
        HoldKey(Keys.Q, 1)
        Assert.Equal(1, Called(CType(&HD5C12A75C7B9497FUL, Hash)))
        Dim bin As Entity = Spawn("prop", "prop_bin_05a", 3, -4)
        StandIn.AimAt(bin)
        Ticks(1)
        ' Clearing the calls makes the next tap's call the only one. Its first two arguments must
        ' lie within 1 m of the bin on the ground plane.
        StandIn.Calls.Clear()
        HoldKey(Keys.Q, 1)
        Dim hit As Object() = StandIn.CallsOf(CType(&HD5C12A75C7B9497FUL, Hash)).Single().Args
        Assert.True((New Vector3(CSng(hit(0)), CSng(hit(1)), 0) - New Vector3(bin.Position.X, bin.Position.Y, 0)).Length() < 1)
        StandIn.Calls.Clear()
        StandIn.KeysDown.Add(Keys.Q)
        Ticks(1)
        ' A 300 ms hold is too long for the tap effect but shorter than the 550 ms the panel
        ' needs, so neither happens.
        Thread.Sleep(300)
        StandIn.KeysDown.Remove(Keys.Q)
        Ticks(1)
        Assert.Equal(0, Called(CType(&HD5C12A75C7B9497FUL, Hash)))
        Assert.Equal(0, Drawn("text", "change station"))
    End Sub

    <Fact>
    Public Sub RadioPanelIsRefusedInAVehicleAndWhileACameraIsHacked()
        StartScript()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "adder", 0, 6), Vehicle)
        StandIn.Seat(StandIn.PlayerPed, car, -1)
        Assert.False(HoldQShowsPanel())
        ' A second StartScript gives a fresh world and script for the camera half of the test.
        StartScript()
        Dim cam As Entity = StandIn.Spawn("prop", "prop_cctv_cam_01a", New Vector3(0, 10, 4), 0)
        Ticks(60)
        Hack(cam)
        Assert.NotNull(World.RenderingCamera)
        Assert.False(HoldQShowsPanel())
        Assert.Equal(0, StandIn.CallsOf(Hash.SET_MOBILE_PHONE_RADIO_STATE).Count)
    End Sub

    ' ---- menu ----

    <Fact>
    Public Sub MenuOpensOnceForThisScriptsNameAndClosesOnCancel()
        StartScript()
        Dim original As String = File.ReadAllText(Ini)
        Try
            Ticks(1)
            SetDisplay("WatchDogsV")
            ' Polled once a second.
            Ticks(1)
            Assert.Equal(0, Drawn("text", "WatchDogsV"))
            ' 1050 ms covers the one-second poll. The menu then draws its title and one rect, and
            ' the display value in the file is emptied.
            Thread.Sleep(1050)
            Ticks(1)
            Assert.Equal(1, Drawn("text", "WatchDogsV"))
            Assert.Equal(1, Drawn("rect", ""))
            Assert.Matches("(?m)^display\s*=\s*$", File.ReadAllText(Ini))
            Press(FrontendCancel)
            ' Cancel closes the menu within the press's two ticks, and the emptied value keeps it
            ' from opening again at the next poll.
            Assert.Equal(0, Drawn("text", "WatchDogsV"))
            Thread.Sleep(1050)
            Ticks(2)
            Assert.Equal(0, Drawn("text", "WatchDogsV"))
        Finally
            ' This runs even when an assert fails, because every test reads the same settings.ini.
            File.WriteAllText(Ini, original)
        End Try
    End Sub

    <Fact>
    Public Sub MenuStaysClosedForAnotherScriptsName()
        StartScript()
        Dim original As String = File.ReadAllText(Ini)
        Try
            SetDisplay("OtherScript")
            Ticks(3)
            Assert.Equal(0, Drawn("text", "WatchDogsV"))
            Assert.Contains("display=OtherScript", File.ReadAllText(Ini))
        Finally
            File.WriteAllText(Ini, original)
        End Try
    End Sub

    ' ---- helpers ----

    Private Shared Function BatteryFrame() As StandIn.DrawItem
        ' Single fails unless the last frame drew exactly one battery.png item; the tests read
        ' that item's color.
        Return StandIn.Frame.Single(Function(d) d.Name.EndsWith("\battery.png"))
    End Function

    ''' <summary>The most textures of this name drawn in one of the next n ticks (the stars blink).</summary>
    Private Shared Function MostDrawn(name As String, n As Integer) As Integer
        Dim most As Integer = 0
        ' Each pass ticks before it samples, so the frame from before the call never counts.
        For i As Integer = 1 To n
            Ticks(1)
            most = System.Math.Max(most, Drawn("texture", name))
        Next
        Return most
    End Function

    Private Shared Sub Mouse(dx As Single, dy As Single)
        StandIn.MouseX = dx
        StandIn.MouseY = dy
        Ticks(1)
    End Sub

    Private Shared Function HoldQShowsPanel() As Boolean
        ' Q is held past the 550 ms the panel needs and the frame is sampled. Q is then released
        ' for a tick, so the next step starts with Q up.
        StandIn.KeysDown.Add(Keys.Q)
        Ticks(1)
        Thread.Sleep(550)
        Ticks(2)
        Dim shown As Boolean = Drawn("text", "change station") > 0
        StandIn.KeysDown.Remove(Keys.Q)
        Ticks(1)
        Return shown
    End Function

    Private Shared Sub SetDisplay(name As String)
        ' The multiline pattern rewrites every line that starts with "display =", whatever its
        ' value. A file with no such line is written back unchanged.
        File.WriteAllText(Ini, System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(Ini), "(?m)^display\s*=.*$", "display=" & name))
    End Sub
End Class
