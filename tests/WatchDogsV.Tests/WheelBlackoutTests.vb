Imports System.Threading

''' <summary>The weapon wheel (Tab), the area hacks and the blackout of its hacker slot.</summary>
Public Class WheelBlackoutTests
    ''' <summary>
    ''' Compared with the current weapon hash after the wheel closes.
    ''' </summary>
    Private Const Pistol As UInteger = 453432689UI, CombatPistol As UInteger = 1593441988UI

    ''' <summary>
    ''' Lifting the select-weapon control closes the wheel and equips the highlighted weapon once a
    ''' tick has run.
    ''' </summary>
    Private Sub Release()
        StandIn.ControlsDown.Remove(SelectWeapon)
        Ticks(1)
    End Sub

    Private Function Label(text As String) As Boolean
        Return StandIn.Frame.Any(Function(d) d.Kind = "text" AndAlso d.Name = text)
    End Function

    Private Function Subtitled(text As String) As Boolean
        Return StandIn.Events.Contains("subtitle: " & text)
    End Function

    ''' <summary>Lines of the last tick drawn from the player's right hand (beams and sparks).</summary>
    Private Function FromHand() As Integer
        ' The point lies 0.18 to the right of the hand bone; lines match it within 0.01 in x and
        ' y, and z is not compared.
        Dim hand As Vector3 = Game.Player.Character.GetBoneCoord(Bone.SKEL_R_Hand, Vector3.RelativeLeft * -0.18F)
        Return StandIn.Frame.Where(Function(d) d.Kind = "line" AndAlso System.Math.Abs(d.X - hand.X) < 0.01 AndAlso System.Math.Abs(d.Y - hand.Y) < 0.01).Count()
    End Function

    Private Function Car(model As String, x As Single, y As Single, Optional heading As Single = 0) As Vehicle
        Return DirectCast(Spawn("vehicle", model, x, y, heading), Vehicle)
    End Function

    Private Function PhoneRaised() As Boolean
        ' True once any recorded call played the cellphone intro, not only in the last tick.
        Return StandIn.CallsOf(Hash.TASK_PLAY_ANIM).Any(Function(c) CStr(c.Args(2)) = "cellphone_cellphone_intro")
    End Function

    ''' <summary>The last value the script gave the police-ignore-player native.</summary>
    Private Function PoliceIgnore() As Object
        ' Args(1) is the native's second argument; Last() throws if the script never called it.
        Return StandIn.CallsOf(CType(&H32C62AA929C2DA6AUL, Hash)).Last().Args(1)
    End Function

    <Fact>
    Public Sub WheelDrawsSlotsPicksByMouseCyclesAndEquipsOnRelease()
        StartScript()
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_pistol", 60, 12)
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_combatpistol", 40, 12)
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_smg", 100, 30)
        Ticks(5)
        StandIn.ControlsDown.Add(SelectWeapon)
        Ticks(2)
        For n As Integer = 1 To 8
            Assert.True(Drawn("texture", "slot_" & n & "_border.png") > 0)
        Next
        ' Labels read clip, then the rest: 100 SMG rounds with 30 in the clip show "30 | 70"; the
        ' pistol's 60 with 12 show "12 | 48".
        Assert.True(Label("SMG") AndAlso Label("30 | 70"))
        ' The SMG's slot holds one weapon: the cycle control leaves it.
        Press(WheelNext)
        Assert.True(Label("SMG"))
        ' Up is the pistols' slot; the wheel is drawn before input is read, so one tick later.
        StandIn.MouseY = -150
        Ticks(2)
        Assert.True(Label("Pistol") AndAlso Label("12 | 48"))
        Assert.True(Drawn("texture", "weapon icons\pistol.png") > 0)
        ' Cycling within the pistols' slot moves to the combat pistol: 40 rounds, 12 in the clip,
        ' "12 | 28".
        Press(WheelNext)
        Assert.True(Label("Combat Pistol") AndAlso Label("12 | 28"))
        ' On release the highlighted combat pistol is equipped and the wheel's slots are no longer
        ' drawn.
        Release()
        Ticks(1)
        Assert.Equal(CombatPistol, CUInt(Game.Player.Character.Weapons.Current.Hash))
        Assert.Equal(0, Drawn("texture", "slot_1_border.png"))
    End Sub

    <Fact>
    Public Sub CursorOnASlotWithNothingOwnedChoosesNothing()
        StartScript()
        StandIn.GiveWeapon(StandIn.PlayerPed, "weapon_pistol", 60, 12)
        Ticks(5)
        StandIn.ControlsDown.Add(SelectWeapon)
        Ticks(2)
        ' Left is the launchers' slot, none of them owned.
        Dim moved As Task = Task.Run(Sub()
                                         StandIn.MouseX = -150
                                         Ticks(1)
                                     End Sub)
        Assert.True(moved.Wait(5000), "the tick did not end")
        Release()
        ' An empty slot under the cursor sets no weapon and the pistol stays in hand.
        Assert.Equal(0, Called(Hash.SET_CURRENT_PED_WEAPON))
        Assert.Equal(Pistol, CUInt(Game.Player.Character.Weapons.Current.Hash))
    End Sub

    <Fact>
    Public Sub AlarmHackTripsCarsWithin100ButNotHelicoptersForOneCharge()
        StartScript()
        Dim near As Vehicle = Car("adder", 0, 30), mid As Vehicle = Car("adder", 60, 0)
        Dim heli As Vehicle = Car("buzzard", 0, -20), far As Vehicle = Car("adder", 150, 0)
        Ticks(5)
        ' Row 4 is the alarm hack: the cars at 30 and 60 m sound, the helicopter at 20 m does not,
        ' nor the car at 150 m.
        UseHackerRow(4)
        Assert.True(PhoneRaised())
        ' The effect waits until 600 ms after the phone goes up.
        Thread.Sleep(600)
        Ticks(2)
        Assert.True(near.AlarmSounding AndAlso mid.AlarmSounding)
        Assert.False(heli.AlarmSounding OrElse far.AlarmSounding)
        Assert.True(FromHand() >= 2)
        ' One charge is used: of the three cells drawn at start, the third is gone.
        Assert.Equal(1, Drawn("texture", "battery_cell_2.png"))
        Assert.Equal(0, Drawn("texture", "battery_cell_3.png"))
        ' The beams last 1.5 s.
        Thread.Sleep(1000)
        Ticks(2)
        Assert.Equal(0, FromHand())
    End Sub

    <Fact>
    Public Sub BurstEngineHitsCarsThatComeWithinItsFiveSecondsOnly()
        StartScript()
        Dim first As Vehicle = Car("adder", 0, 30), heli As Vehicle = Car("maverick", 10, 0)
        Ticks(5)
        ' Row 3 bursts engines: the car drops to -500 engine health, the helicopter keeps 1000.
        UseHackerRow(3)
        Thread.Sleep(600)
        Ticks(2)
        Assert.Equal(-500.0F, first.EngineHealth)
        Assert.Equal(1000.0F, heli.EngineHealth)
        ' The cars around are scanned again every 100 ticks while the hack lasts.
        Dim second As Vehicle = Car("adder", 40, 0)
        ' 101 ticks cover one rescan, which catches the car spawned after the hack.
        Ticks(101)
        Assert.Equal(-500.0F, second.EngineHealth)
        ' With 600 + 4500 ms gone, the five seconds are over, so the next rescan spares the late
        ' car.
        Thread.Sleep(4500)
        Ticks(1)
        Dim late As Vehicle = Car("adder", -40, 0)
        Ticks(101)
        Assert.Equal(1000.0F, late.EngineHealth)
    End Sub

    <Fact>
    Public Sub AreaHackIsRefusedBelowOneCharge()
        StartScript()
        Dim target As Vehicle = Car("adder", 0, 30)
        Ticks(5)
        ' Three alarm hacks use the three charges without a refusal.
        For i As Integer = 1 To 3
            UseHackerRow(4)
        Next
        Assert.False(Subtitled("Insufficient battery..."))
        UseHackerRow(3)
        Assert.True(Subtitled("Insufficient battery..."))
        Thread.Sleep(600)
        Ticks(2)
        ' The alarms went off; the refused burst did not touch the engine.
        Assert.True(target.AlarmSounding)
        Assert.Equal(1000.0F, target.EngineHealth)
    End Sub

    <Fact>
    Public Sub BlackoutAtNightDarkensKeepsCarLightsScattersPeopleAndEnds()
        StartScript()
        ' 22:00 lies in the 9 PM to 3 AM window the blackout needs.
        StandIn.Clock = New TimeSpan(22, 0, 0)
        Dim civilian As Ped = DirectCast(Spawn("ped", "a_m_y_hipster_01", 5, 5), Ped)
        Dim cop As Ped = DirectCast(Spawn("ped", "s_m_y_cop_01", -5, 5), Ped)
        Car("adder", 0, 30)
        Ticks(5)
        UseHackerRow(5)
        Assert.True(PhoneRaised())
        ' It begins once the phone is up; sparks fly from the hand at first.
        Thread.Sleep(150)
        Ticks(30)
        Assert.True(FromHand() >= 10)
        Assert.StartsWith("RunTo", civilian.TaskName)
        ' Past the flicker it stays dark; cars still light the street; unseen, the police let go.
        Thread.Sleep(1600)
        ' After the flicker the blackout holds, the sparks stop, the car still casts at least two
        ' spotlights, the cop wanders and the police ignore the player.
        Ticks(101)
        Assert.True(StandIn.Blackout)
        Assert.Equal(0, FromHand())
        Assert.True(Drawn("spotlight", "") >= 2)
        Assert.Equal("WanderAround", cop.TaskName)
        Assert.Equal(True, PoliceIgnore())
        ' Some ten seconds after it began, the blackout is over and the police no longer ignore
        ' the player.
        Thread.Sleep(8500)
        Ticks(2)
        Assert.False(StandIn.Blackout)
        Assert.Equal(False, PoliceIgnore())
    End Sub

    ''' <summary>Starts the blackout at night and checks that the police still see the player.</summary>
    Private Sub AssertPoliceKeepSeeingThroughTheBlackout(cop As Ped)
        ' Starts the blackout and waits long enough for the police check that otherwise sets the
        ' ignore flag.
        Ticks(5)
        UseHackerRow(5)
        Thread.Sleep(150)
        Ticks(130)
        Assert.True(StandIn.Events.Contains("blackout on"))
        Assert.Equal(False, PoliceIgnore())
        Assert.NotEqual("WanderAround", cop.TaskName)
    End Sub

    <Fact>
    Public Sub PoliceKeepAPlayerSeenByACarDuringTheBlackout()
        StartScript()
        ' 1 AM is in the window; the car 5 m away is close enough to light the player.
        StandIn.Clock = New TimeSpan(1, 0, 0)
        Car("adder", 0, -5)
        AssertPoliceKeepSeeingThroughTheBlackout(DirectCast(Spawn("ped", "s_m_y_cop_01", -5, 5), Ped))
    End Sub

    <Fact>
    Public Sub PoliceKeepAPlayerSeenByACopFacingHimDuringTheBlackout()
        StartScript()
        StandIn.Clock = New TimeSpan(22, 0, 0)
        ' Heading 180 at y 3 faces the player at the origin.
        AssertPoliceKeepSeeingThroughTheBlackout(DirectCast(Spawn("ped", "s_m_y_cop_01", 0, 3, 180), Ped))
    End Sub

    <Fact>
    Public Sub BlackoutNeedsTheNightAndAFullBattery()
        StartScript()
        ' 4 AM is outside the window, so the hack is refused with the daylight message.
        StandIn.Clock = New TimeSpan(4, 0, 0)
        Ticks(5)
        UseHackerRow(5)
        Assert.True(Subtitled("Too much daylight for a good Blackout! Try between 9 PM and 3 AM..."))
        StandIn.Clock = New TimeSpan(21, 0, 0)
        ' Row 1 takes one charge without refusal, so the battery is no longer full and the
        ' blackout is refused for battery.
        UseHackerRow(1)
        Assert.False(Subtitled("Insufficient battery..."))
        UseHackerRow(5)
        Assert.True(Subtitled("Insufficient battery..."))
        Thread.Sleep(150)
        Ticks(40)
        ' The refused blackout never switches on, even after the usual delay.
        Assert.False(StandIn.Events.Contains("blackout on"))
    End Sub
End Class
