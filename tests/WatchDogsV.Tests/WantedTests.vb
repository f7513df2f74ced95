Imports System.Threading

''' <summary>Heat, witnesses and their calls, the police search and the wanted level; peds in a blackout.</summary>
Public Class WantedTests
    ''' <summary>
    ''' Read on every access, so it always returns the ped Game.Player.Character holds at that
    ''' moment, even after the player is moved or seated.
    ''' </summary>
    Private Shared ReadOnly Property Player As Ped
        Get
            Return Game.Player.Character
        End Get
    End Property

    ''' <summary>A civilian; heading 180 at positive y faces the player at the origin.</summary>
    Private Shared Function Civ(x As Single, y As Single, heading As Single, Optional model As String = "a_m_y_business_01") As Ped
        Return DirectCast(Spawn("ped", model, x, y, heading), Ped)
    End Function

    ''' <summary>
    ''' Counts star textures in the last frame; these show heat, which can differ from
    ''' Game.Player.WantedLevel, as the tests that draw one star at wanted level 0 show.
    ''' </summary>
    Private Shared Function Stars() As Integer
        Return Drawn("texture", "wanted_star.png")
    End Function

    ''' <summary>
    ''' Matches on exact position equality, so only a red blip sitting at the ped's current position
    ''' counts.
    ''' </summary>
    Private Shared Function RedBlipOn(p As Ped) As Boolean
        Return StandIn.Blips.Any(Function(b) b.Exists() AndAlso b.Color = BlipColor.Red AndAlso b.Position = p.Position)
    End Function

    ''' <summary>
    ''' A running police search is drawn as these yellow big-circle blips; the tests expect two of
    ''' them (an inner one with scale below 1 and an outer one) or none.
    ''' </summary>
    Private Shared Function SearchBlips() As Blip()
        Return StandIn.Blips.Where(Function(b) b.Exists() AndAlso b.Sprite = BlipSprite.BigCircle AndAlso b.Color = BlipColor.Yellow).ToArray()
    End Function

    ''' <summary>Lets the 10 s of a witness's sight (or of a call) pass, then runs a few ticks.</summary>
    Private Shared Sub TenSeconds()
        ' The extra 100 ms puts the real-time wait just past the ten seconds, and the ticks then
        ' let the script act on it.
        Thread.Sleep(10100)
        Ticks(3)
    End Sub

    <Fact>
    Public Sub HittingAPedAddsHeatAndHittingACopGivesOneStar()
        StartScript()
        Dim man As Ped = Civ(0, 10, 0)
        ' After the 25 ticks no wanted background is drawn yet, as nothing has raised heat.
        Ticks(25)
        Assert.Equal(0, Drawn("texture", "wanted_backg"))
        ' Hurting a civilian with no cop near shows one heat star but leaves the game's wanted
        ' level at 0.
        StandIn.Damage(man, 5)
        Ticks(5)
        Assert.Equal(1, Stars())
        Assert.Equal(0, Game.Player.WantedLevel)
        ' Beyond 25 m (no cop near the player) but in the 30 m pool and on screen.
        Dim cop As Ped = Civ(3, 28, 0, "s_m_y_cop_01")
        Ticks(10)
        StandIn.Damage(cop, 5)
        Ticks(5)
        ' Unlike the civilian hit, a hit on a cop turns straight into a real wanted star.
        Assert.Equal(1, Game.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub ExplosiveWeaponsTripleTheHeat()
        StartScript()
        StandIn.GiveWeapon(Player, "weapon_rpg", 5, 1)
        Dim man As Ped = Civ(0, 10, 0)
        Ticks(25)
        ' 1 (the least heat), 1.3, 1.6: two stars; a pistol's 1.2 shows one.
        For i As Integer = 1 To 3
            StandIn.Damage(man, 5)
            Ticks(5)
        Next
        Assert.Equal(2, Stars())
    End Sub

    <Fact>
    Public Sub HurtingSomeoneNearACopGivesTwoStarsAndAnEarlyDropIsUndone()
        StartScript()
        ' Heading 180 at negative y faces away from the player, so this cop 20 m off is near
        ' (within the 25 m of the test above) without seeing anything.
        Civ(0, -20, 180, "s_m_y_cop_01")
        Dim man As Ped = Civ(0, 10, 0)
        Ticks(25)
        StandIn.Damage(man, 5)
        Ticks(5)
        Assert.Equal(2, Game.Player.WantedLevel)
        ' Lowering the level from outside is undone on the next tick, which restores the two
        ' stars.
        Game.Player.WantedLevel = 0
        Ticks(1)
        Assert.Equal(2, Game.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub TheGameKeepsItsOwnRaiseOnlyFromThreeStarsUp()
        StartScript()
        Ticks(25)
        ' From outside, 2 is cleared back to 0, 3 is kept and 5 comes back as 3.
        Game.Player.WantedLevel = 2
        Ticks(1)
        Assert.Equal(0, Game.Player.WantedLevel)
        Game.Player.WantedLevel = 3
        Ticks(1)
        Assert.Equal(3, Game.Player.WantedLevel)
        Game.Player.WantedLevel = 5
        Ticks(1)
        Assert.Equal(3, Game.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub AimingArmedMakesArmedPedsFightAndOthersFlee()
        StartScript()
        StandIn.GiveWeapon(Player, "weapon_pistol", 60, 12)
        ' The gang member is armed so he fights; the unarmed man facing the player flees; the ped
        ' at heading 0 looks away and gets no task.
        Dim gang As Ped = Civ(5, 5, 135, "g_m_y_ballaeast_01")
        StandIn.GiveWeapon(gang, "weapon_pistol", 30, 12)
        Dim man As Ped = Civ(0, 10, 180)
        Dim turnedAway As Ped = Civ(-5, 5, 0)
        ' Holding aim with the pistol triggers the reactions within two ticks and adds one heat
        ' star without a wanted level.
        StandIn.ControlsDown.Add(Play.Aim)
        Ticks(2)
        Assert.Equal("FightAgainst #" & Player.Handle, gang.TaskName)
        Assert.Equal("FleeFrom #" & Player.Handle, man.TaskName)
        Assert.Equal("", turnedAway.TaskName)
        Assert.Equal(1, Stars())
        Assert.Equal(0, Game.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub ACopWhoSeesTheArmedPlayerGivesTwoStarsButNotWhenUnarmed()
        StartScript()
        Ticks(25)
        ' Heading 0 at negative y faces the player at the origin.
        Civ(0, -10, 0, "s_m_y_cop_01")
        Dim man As Ped = Civ(0, 10, 180)
        StandIn.ControlsDown.Add(Play.Aim)
        ' A second of unarmed aiming in the cop's sight gives no level and makes no one flee.
        Thread.Sleep(1000)
        Ticks(2)
        Assert.Equal(0, Game.Player.WantedLevel)
        Assert.Equal("", man.TaskName)
        StandIn.GiveWeapon(Player, "weapon_pistol", 60, 12)
        Ticks(20)
        ' Another second of aiming, now armed, in the cop's sight gives two stars.
        Thread.Sleep(1000)
        Ticks(2)
        Assert.Equal(2, Game.Player.WantedLevel)
        Assert.StartsWith("FleeFrom", man.TaskName)
    End Sub

    <Fact>
    Public Sub HeatDecaysOnlyAfterTenQuietSeconds()
        StartScript()
        Dim man As Ped = Civ(0, 10, 0)
        Ticks(25)
        StandIn.Damage(man, 5)
        ' Many ticks without any real-time wait keep the star, so the quiet period is measured in
        ' time, not ticks.
        Ticks(250)
        Assert.Equal(1, Stars())
        Thread.Sleep(10100)
        ' Past the ten quiet seconds the star is still drawn after 150 ticks and gone 60 ticks
        ' later, so the heat falls off over ticks rather than at once.
        Ticks(150)
        Assert.Equal(1, Stars())
        Ticks(60)
        Assert.Equal(0, Drawn("texture", "wanted_backg"))
    End Sub

    <Fact>
    Public Sub AWitnessCallsThePoliceWhoSearchAndGiveStarsRoundedUpFromHeat()
        StartScript()
        StandIn.GiveWeapon(Player, "weapon_rpg", 20, 1)
        Dim witness As Ped = Civ(0, 10, 180)
        Dim turnedAway As Ped = Civ(-5, 5, 0)
        Ticks(25)
        ' Ten seconds in the witness's sight start its call: red blip, phone as secondary task
        ' while fleeing, and the calling icon.
        TenSeconds()
        Assert.True(RedBlipOn(witness))
        Assert.False(RedBlipOn(turnedAway))
        Assert.Equal("UseMobilePhone", witness.SecondaryTask)
        Assert.StartsWith("FleeFrom", witness.TaskName)
        Assert.Equal(1, Drawn("texture", "wanted_calling"))
        Dim seen As New HashSet(Of String)
        ' Over 35 ticks both x9 and x9_black appear, so the call icon switches between the two
        ' textures.
        For i As Integer = 1 To 35
            Ticks(1)
            If Drawn("texture", "x9.png") = 1 Then seen.Add("x9")
            If Drawn("texture", "x9_black.png") = 1 Then seen.Add("black")
        Next
        Assert.Equal(2, seen.Count)
        ' Fled to 20-30 m: turns to the player; the player beyond 30 m: runs to him.
        Ticks(35)
        Assert.StartsWith("TurnTo", witness.TaskName)
        ' Rocket hits on a bystander: heat of at least 1, then four times 0.3 more, 2.2 or over.
        For i As Integer = 1 To 5
            StandIn.Damage(turnedAway, 5)
            Ticks(3)
        Next
        Player.Position = New Vector3(0, -30, 0)
        Ticks(2)
        Assert.StartsWith("RunTo", witness.TaskName)
        ' At heat 2.2 the call takes 10 s less 1.1 s.
        Thread.Sleep(9000)
        Ticks(3)
        ' The finished call drops the caller's blip and opens two search circles centred on the
        ' player.
        Assert.False(RedBlipOn(witness))
        Dim circles As Blip() = SearchBlips()
        Assert.Equal(2, circles.Length)
        Assert.All(circles, Sub(b) Assert.Equal(Player.Position, b.Position))
        Dim inner As Blip = circles.First(Function(b) b.Scale < 1)
        Dim scale As Single = inner.Scale
        ' The player is 80 m further off; the inner circle's scale grows during the 100 ticks.
        Player.Position = New Vector3(0, -110, 0)
        Ticks(100)
        Assert.True(inner.Scale > scale)
        Assert.Equal(0, Game.Player.WantedLevel)
        ' When the search circles go, the wanted level becomes 3, the heat of 2.2 or more rounded
        ' up.
        Ticks(320)
        Assert.Empty(SearchBlips())
        Assert.Equal(3, Game.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub LeavingTheSearchCircleEscapesItAndItIsWiderInAVehicle()
        StartScript()
        StandIn.GiveWeapon(Player, "weapon_pistol", 60, 12)
        Civ(0, 10, 180)
        ' The cars stand at y 5, -95 and -115; seating the player in one moves him there.
        Dim cars As Vehicle() = {5, -95, -115}.Select(Function(y) DirectCast(Spawn("vehicle", "adder", 5, y), Vehicle)).ToArray()
        Ticks(25)
        TenSeconds()
        StandIn.Seat(Player, cars(0), -1)
        TenSeconds()
        Assert.Equal(2, SearchBlips().Length)
        ' Moving to y -95 while in a vehicle still leaves both circles.
        StandIn.Seat(Player, cars(1), -1)
        Ticks(3)
        Assert.Equal(2, SearchBlips().Length)
        ' At y -115 the player is outside, and the circles vanish within a tick.
        StandIn.Seat(Player, cars(2), -1)
        Ticks(1)
        Assert.Empty(SearchBlips())
        ' An escaped search leaves no wanted level even after 700 ticks.
        Ticks(700)
        Assert.Equal(0, Game.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub HittingOrKillingTheCallerStopsTheCall()
        StartScript()
        StandIn.GiveWeapon(Player, "weapon_pistol", 60, 12)
        Dim first As Ped = Civ(0, 10, 180)
        Dim second As Ped = Civ(3, 10, 163)
        Ticks(25)
        TenSeconds()
        ' Either ped may become the caller, so it is found by its red blip.
        Dim caller As Ped = If(RedBlipOn(first), first, second)
        Dim other As Ped = If(caller Is first, second, first)
        ' Five damage on the caller ends the call at once: no blip, no calling icon, no x9 icon.
        StandIn.Damage(caller, 5)
        Ticks(2)
        Assert.False(RedBlipOn(caller))
        Assert.Equal(0, Drawn("texture", "wanted_calling"))
        Assert.Equal(0, Drawn("texture", "x9"))
        ' The other one calls next; it is killed while off screen.
        TenSeconds()
        Assert.True(RedBlipOn(other))
        ' Aiming toward negative y turns the view away from the other caller at positive y.
        StandIn.AimAt(New Vector3(0, -10, 1))
        Ticks(12)
        ' 250 damage kills the caller.
        StandIn.Damage(other, 250)
        Ticks(2)
        Assert.False(RedBlipOn(other))
        Assert.Equal(0, Drawn("texture", "wanted_calling"))
        ' A call cut short by the death starts no search.
        Assert.Empty(SearchBlips())
    End Sub

    <Fact>
    Public Sub InABlackoutNearbyPedsRunOrDriveOffAndSomeScream()
        StartScript()
        StandIn.Clock = New TimeSpan(22, 0, 0)
        ' Forty walkers on a 15 m circle, 0.157 rad apart: 40 × 0.157 ≈ 6.28, nearly a full turn
        ' around the player.
        Dim walkers As Ped() = Enumerable.Range(0, 40).Select(Function(n) Civ(CSng(15 * System.Math.Cos(n * 0.157)), CSng(15 * System.Math.Sin(n * 0.157)), 0)).ToArray()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "adder", 8, 25), Vehicle)
        Dim driver As Ped = Civ(8, 25, 0)
        StandIn.Seat(driver, car, -1)
        Dim cop As Ped = Civ(-8, 25, 0, "s_m_y_cop_01")
        Dim runner As Ped = Civ(0, 5, 0)
        ' This ped is already fleeing before the blackout and must keep that task.
        runner.Task.FleeFrom(Player)
        Ticks(25)
        Assert.All(walkers, Sub(p) Assert.Equal("", p.TaskName))
        ' The weapon wheel's blackout.
        UseHackerRow(5)
        ' Eleven ticks after the hack, civilians run, the driver cruises off, the cop is left
        ' alone and the fleeing ped keeps fleeing.
        Ticks(11)
        Assert.All(walkers, Sub(p) Assert.StartsWith("RunTo", p.TaskName))
        Assert.StartsWith("CruiseWithVehicle", driver.TaskName)
        Assert.Equal("", cop.TaskName)
        Assert.StartsWith("FleeFrom", runner.TaskName)
        ' Counts distinct first arguments of the ambient-speech calls, one per screaming ped; some
        ' but not all walkers must scream.
        Dim screamers As Integer = StandIn.CallsOf(Hash._PLAY_AMBIENT_SPEECH1).Select(Function(c) c.Args(0)).Distinct().Count()
        Assert.InRange(screamers, 1, walkers.Length - 1)
    End Sub
End Class
