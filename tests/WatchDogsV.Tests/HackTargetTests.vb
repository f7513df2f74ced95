Imports System.Threading

''' <summary>Finding, aiming and hacking targets: devices, cars and helicopters.</summary>
Public Class HackTargetTests
    ''' <summary>Ticks until the aimed target's key prompt is drawn (False when it never is).</summary>
    Private Function TickUntilSelected(n As Integer) As Boolean
        ' Each pass runs one tick and then checks only that tick's frame. It returns True on the
        ' first tick the key prompt is drawn and False after n ticks without it, and callers use
        ' False to show a target can't be selected.
        For i As Integer = 1 To n
            Ticks(1)
            If Drawn("texture", "key_e") > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>With a controller: aims at the car, picks the effect that many cellphone-ups away and holds vehicle-attack.</summary>
    Private Sub ControllerHack(car As Entity, cycles As Integer)
        ' Fails the test here if the car is not selected within 60 ticks. After that, each
        ' CellphoneUp press takes two ticks (pressed, then released) and moves the car effect one
        ' step, and VehAttack is held for 120 ticks plus a release tick.
        AimAtIcon(car)
        Assert.True(TickUntilSelected(60))
        For i As Integer = 1 To cycles
            Press(CellphoneUp)
        Next
        HoldControl(VehAttack, 120)
    End Sub

    ''' <summary>
    ''' Counts only non-looped particle calls whose first argument is exactly this name, so other
    ''' effects started in the same test don't add to the count.
    ''' </summary>
    Private Function Ptfx(name As String) As Integer
        Return StandIn.CallsOf(Hash.START_PARTICLE_FX_NON_LOOPED_ON_ENTITY).Where(Function(c) CStr(c.Args(0)) = name).Count()
    End Function

    <Fact>
    Public Sub NearbyTargetsGetALineAndIconAndTheAimedOneItsEffectAndKey()
        StartScript()
        Dim car As Entity = Spawn("vehicle", "adder", 0, 8)
        StandIn.Spawn("prop", "prop_fire_hydrant_1", New Vector3(4, 8, 0.5F), 0)
        AimAtIcon(car)
        Ticks(25)
        ' Each line runs from 0.5 m above the entity to its icon, which is 2 m up and 0.1 m back.
        ' The car at z 0 gives 0.5 to 2, and the hydrant placed at z 0.5 gives 1 to 2.5.
        Assert.Equal(1, Drawn("line", "(0, 8, 0.5) - (0, 7.9, 2)"))
        Assert.Equal(1, Drawn("line", "(4, 8, 1) - (4, 7.9, 2.5)"))
        ' While the car is aimed, the hydrant's icon is drawn in its _i form. explode.png is not
        ' drawn until the hydrant itself is aimed.
        Assert.Equal(1, Drawn("texture", "\burst_i.png"))
        Assert.Equal(1, Drawn("texture", "\alarm.png"))
        Assert.Equal(1, Drawn("texture", "\key_e.png"))
        Assert.Equal(0, Drawn("texture", "\explode.png"))
        ' This point is the hydrant's icon, the end of its line above, so the selection moves from
        ' the car to the hydrant and the two icons swap forms.
        StandIn.AimAt(New Vector3(4, 7.9, 2.5))
        Ticks(2)
        Assert.Equal(1, Drawn("texture", "\explode.png"))
        Assert.Equal(1, Drawn("texture", "\alarm_i.png"))
        Assert.Equal(0, Drawn("texture", "\alarm.png"))
    End Sub

    <Fact>
    Public Sub HoldingEDrawsTheSpiralThenTriggersTheTarget()
        StartScript()
        Dim phone As Entity = StandIn.Spawn("prop", "prop_npc_phone", New Vector3(0, 6, 0.5F), 0)
        AimAtIcon(phone)
        Ticks(25)
        StandIn.KeysDown.Add(Keys.E)
        Ticks(5)
        Dim early As Integer = Drawn("texture", "blue_row.png")
        Ticks(5)
        ' The count after 5 held ticks must be at least one and strictly below the count after 10,
        ' so the spiral shows and grows while E stays down.
        Assert.InRange(early, 1, Drawn("texture", "blue_row.png") - 1)
        Assert.Equal(0, Called(Hash.ADD_EXPLOSION))
        Ticks(20)
        StandIn.KeysDown.Remove(Keys.E)
        ' No tick runs after the release, so the explosion must have come during the 30 held
        ' ticks.
        Assert.Equal(1, Called(Hash.ADD_EXPLOSION))
    End Sub

    <Fact>
    Public Sub ReleasedEarlyTheProgressDecays()
        StartScript()
        Dim phone As Entity = StandIn.Spawn("prop", "prop_npc_phone", New Vector3(0, 6, 0.5F), 0)
        AimAtIcon(phone)
        Ticks(25)
        ' 12 held ticks, the release tick and 9 idle ticks together give the 10 ticks of decay in
        ' the comment below.
        HoldKey(Keys.E, 12)
        Ticks(9)
        StandIn.KeysDown.Add(Keys.E)
        Ticks(1)
        StandIn.KeysDown.Remove(Keys.E)
        ' 48 % held, 10 ticks of decay, one more tick held: about 30 %, drawn shorter than 48 % and
        ' longer than a fresh start.
        Assert.InRange(Drawn("texture", "blue_row.png"), 10, 25)
        Assert.Equal(0, Called(Hash.ADD_EXPLOSION))
    End Sub

    <Fact>
    Public Sub HoldingEWithNoTargetAimedDoesNothing()
        StartScript()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "adder", 6, 8), Vehicle)
        ' This aim point mirrors the car's icon at (6, 7.9, 2) across the player, so nothing is
        ' selected and 120 ticks of E start no spiral.
        StandIn.AimAt(New Vector3(-6, 7.9F, 2))
        Ticks(25)
        StandIn.KeysDown.Add(Keys.E)
        Ticks(120)
        Assert.Equal(0, Drawn("texture", "blue_row.png"))
        StandIn.KeysDown.Remove(Keys.E)
        Assert.False(car.AlarmSounding)
        Assert.Equal(0, Called(Hash.SET_VEHICLE_ALARM))
    End Sub

    <Fact>
    Public Sub AUsedTargetIsIdleForFiveSeconds()
        StartScript()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "adder", 0, 8), Vehicle)
        Hack(car)
        Assert.True(car.AlarmSounding)
        Assert.Equal(1, Called(Hash.SET_VEHICLE_ALARM))
        ' Right after the hack the car is not selected for 60 ticks, and the held E below adds no
        ' second alarm call.
        Assert.False(TickUntilSelected(60))
        HoldKey(Keys.E, 120)
        Assert.Equal(1, Called(Hash.SET_VEHICLE_ALARM))
        ' The idle time runs in real time, not ticks, so the full five seconds are slept before
        ' the car can be selected again.
        Thread.Sleep(5000)
        Assert.True(TickUntilSelected(60))
        HoldKey(Keys.E, 120)
        ' A sounding alarm is switched off and on again.
        Assert.Equal(3, Called(Hash.SET_VEHICLE_ALARM))
    End Sub

    <Fact>
    Public Sub ABurstPhoneIsDroppedFromTheTargets()
        StartScript()
        Dim phone As Entity = StandIn.Spawn("prop", "prop_phone_ing", New Vector3(0, 6, 0.5F), 0)
        ' The lift holds on to the phone until something on it has been lifted.
        StandIn.Spawn("prop", "prop_box_wood01a", New Vector3(0, 6, 1.2F), 0)
        Hack(phone, 40)
        Assert.Equal(1, Called(Hash.ADD_EXPLOSION))
        Thread.Sleep(5000)
        Ticks(60)
        ' Even after the idle seconds, neither the phone's line (it starts 0.5 m above the phone,
        ' at z 1) nor its icon comes back.
        Assert.Equal(0, Drawn("line", "(0, 6, 1)"))
        Assert.Equal(0, Drawn("texture", "phone_i.png"))
    End Sub

    <Fact>
    Public Sub PhoneBurstHurtsThePedBesideItAndLiftsWhatLiesOnIt()
        StartScript()
        Dim phone As Entity = StandIn.Spawn("prop", "prop_npc_phone", New Vector3(0, 6, 0.5F), 0)
        ' The ped stands 1 m from the phone at (0, 6), and the box sits 0.7 m above the phone;
        ' after the burst the box must be above z 2.
        Dim ped As Ped = DirectCast(Spawn("ped", "a_m_y_hipster_01", 0, 5), Ped)
        Dim box As Entity = StandIn.Spawn("prop", "prop_box_wood01a", New Vector3(0, 6, 1.2F), 0)
        Hack(phone, 40)
        Assert.Equal(1, Called(Hash.ADD_EXPLOSION))
        Assert.Equal(1, Ptfx("scr_rcpap1_camera"))
        Assert.Equal(1, Called(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY))
        Assert.True(ped.Health < 100)
        Assert.True(ped.IsRagdoll)
        Assert.True(ped.Velocity.Length() > 1)
        Assert.True(box.Position.Z > 2)
    End Sub

    <Fact>
    Public Sub HydrantBurstsWaterAndBlastsThePedsAround()
        StartScript()
        Dim hydrant As Entity = StandIn.Spawn("prop", "prop_fire_hydrant_2", New Vector3(2, 8, 0), 0)
        ' The ped at (3, 6) is about 2.2 m from the hydrant at (2, 8), the root of 1 plus 4.
        Dim ped As Ped = DirectCast(Spawn("ped", "a_m_y_hipster_01", 3, 6), Ped)
        Hack(hydrant)
        Assert.Equal(1, Ptfx("scr_ojdg4_water_exp"))
        Assert.Equal(2, Called(Hash.ADD_EXPLOSION))
        Assert.Equal(0, Called(Hash.START_SCRIPT_FIRE))
        Assert.True(ped.Health < 100)
        Assert.True(ped.IsRagdoll)
    End Sub

    <Fact>
    Public Sub CarAlarmSoundsAndANearbyPedTurnsToLook()
        StartScript()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "blista", 0, 8), Vehicle)
        ' This ped is about 3.6 m from the car, and after the hack both its tasks point at the
        ' car's position (0, 8, 0).
        Dim ped As Ped = DirectCast(Spawn("ped", "a_m_y_hipster_01", 3, 10), Ped)
        Hack(car)
        Assert.True(car.AlarmSounding)
        Assert.Equal("TurnTo (0, 8, 0)", ped.TaskName)
        Assert.Equal("LookAt (0, 8, 0)", ped.SecondaryTask)
    End Sub

    <Fact>
    Public Sub ControllerCyclesTheCarEffectAndTheNextCarKeepsIt()
        StartScript()
        StandIn.UsingController = True
        Dim first As Vehicle = DirectCast(Spawn("vehicle", "adder", 0, 8), Vehicle)
        ' A lock status of 4 before and 1 after one press shows that this first effect unlocks the
        ' car, and it sounds no alarm.
        first.DoorLockStatus = 4
        ControllerHack(first, 1)
        Assert.Equal(1, first.DoorLockStatus)
        Assert.False(first.AlarmSounding)
        Dim second As Vehicle = DirectCast(Spawn("vehicle", "blista", 0, -8), Vehicle)
        ' The second car is behind the player. Its prompt shows car_unlock before any press, so
        ' the effect picked on the first car carries over, and one more press leaves this car at
        ' lock status 4.
        AimAtIcon(second)
        Assert.True(TickUntilSelected(60))
        Assert.Equal(1, Drawn("texture", "car_unlock.png"))
        ControllerHack(second, 1)
        Assert.Equal(4, second.DoorLockStatus)
    End Sub

    <Fact>
    Public Sub BurstEngineWrecksItAndFleeingPedsTurnToLook()
        StartScript()
        StandIn.UsingController = True
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "blista", 0, 8), Vehicle)
        Dim ped As Ped = DirectCast(Spawn("ped", "a_m_y_hipster_01", 0, -12), Ped)
        ControllerHack(car, 5)
        Assert.Equal(-500.0F, car.EngineHealth)
        ' The ped is first made to flee the player; within 45 ticks its tasks turn towards the
        ' wrecked car.
        ped.Task.FleeFrom(Game.Player.Character)
        Ticks(45)
        Assert.Equal("TurnTo (0, 8, 0)", ped.TaskName)
        Assert.Equal("LookAt (0, 8, 0)", ped.SecondaryTask)
    End Sub

    <Fact>
    Public Sub BurnoutAndAccelerateDriveTheCarThroughAHiddenDriver()
        StartScript()
        StandIn.UsingController = True
        Dim first As Vehicle = DirectCast(Spawn("vehicle", "adder", 0, 8), Vehicle)
        ' Three presses pick an effect that seats an invisible driver running temp action 30 and
        ' sets engine power to 100. One press further, the second car's driver runs action 32.
        ControllerHack(first, 3)
        Dim driver As Ped = first.GetPedOnSeat(VehicleSeat.Driver)
        Assert.NotNull(driver)
        Assert.False(driver.IsVisible)
        Assert.Equal("TempAction 30", driver.TaskName)
        Assert.Equal(100.0F, first.EnginePowerMultiplier)
        Dim second As Vehicle = DirectCast(Spawn("vehicle", "blista", 0, -8), Vehicle)
        ControllerHack(second, 1)
        Assert.Equal("TempAction 32", second.GetPedOnSeat(VehicleSeat.Driver).TaskName)
        Assert.Equal(4, second.DoorLockStatus)
    End Sub

    <Fact>
    Public Sub HelicopterEngineIsDestroyedAndItGoesOutOfControl()
        StartScript()
        Dim heli As Vehicle = DirectCast(StandIn.Spawn("vehicle", "buzzard", New Vector3(0, 20, 10), 0), Vehicle)
        AimAtIcon(heli)
        Ticks(25)
        Assert.Equal(1, Drawn("texture", "helicopter.png"))
        HoldKey(Keys.E, 120)
        ' The engine ends at -500, as with the car's engine burst, and the helicopter is also put
        ' out of control.
        Assert.Equal(-500.0F, heli.EngineHealth)
        Assert.True(heli.OutOfControl)
    End Sub
End Class
