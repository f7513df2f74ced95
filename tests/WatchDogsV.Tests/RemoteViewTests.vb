''' <summary>Driving a hacked car remotely and looking through a hacked camera.</summary>
Public Class RemoteViewTests
    ''' <summary>
    ''' Each recorded call carries the driver ped in argument 0, the vehicle in argument 1 and the
    ''' action in argument 2.
    ''' </summary>
    Const TempAction As Hash = Hash.TASK_VEHICLE_TEMP_ACTION

    ''' <summary>Cycles the aimed car's effect with the controller up to car_remote_control (kept for the next cars).</summary>
    Private Sub ChooseRemoteControl(car As Entity)
        ' Six controller presses step the aimed car's effect to remote control. The controller is
        ' switched off afterwards so the following Hack uses the keyboard.
        StandIn.UsingController = True
        AimAtIcon(car)
        Ticks(25)
        For i As Integer = 1 To 6
            Press(CellphoneUp)
        Next
        StandIn.UsingController = False
    End Sub

    ''' <summary>Holds the controller's hack control on the entity's icon until the hack triggers.</summary>
    Private Sub HackWithController(e As Entity)
        AimAtIcon(e)
        Ticks(25)
        HoldControl(VehAttack, 120)
    End Sub

    ''' <summary>The action of the last temp action issued on the car.</summary>
    Private Function LastAction(car As Entity) As Integer
        ' Last fails if no temp action was issued, and the handle check makes sure the action went
        ' to this car.
        Dim c As StandIn.NativeCall = StandIn.CallsOf(TempAction).Last()
        Assert.Equal(car.Handle, DirectCast(c.Args(1), Entity).Handle)
        Return CInt(c.Args(2))
    End Function

    Private Sub AssertNear(expected As Vector3, actual As Vector3)
        Assert.True(expected.DistanceTo(actual) < 0.01, $"expected {expected}, got {actual}")
    End Sub

    <Fact>
    Public Sub RemoteCarIsDrivenWithKeysThroughItsWindscreenAndLeftWithR()
        StartScript()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "adder", 0, 8), Vehicle)
        ChooseRemoteControl(car)
        Hack(car)
        Assert.Contains("subtitle: Press R to cancel", StandIn.Events)
        Dim cam As Camera = World.RenderingCamera
        Assert.NotNull(cam)
        ' The view rides within 1.5 m of the car with the car's rotation, and the player loses
        ' control.
        Assert.True(cam.Position.DistanceTo(car.Position) < 1.5)
        Assert.Equal(car.Rotation, cam.Rotation)
        Assert.False(Game.Player.CanControlCharacter)
        ' The car is 8 m away. This reading and the 79 m one below both fit (80 − d) / 80 in whole
        ' percent: 90, and 1.25 drawn as 1.
        Assert.Equal(1, Drawn("text", "Signal: 90 %"))
        ' A driver is created for the empty car and takes the keys.
        Dim driver As Ped = car.GetPedOnSeat(VehicleSeat.Driver)
        Assert.NotNull(driver)
        Assert.NotEqual(Game.Player.Character.Handle, driver.Handle)
        Dim cases = New(keys As Keys(), action As Integer)() {
            ({Keys.W}, 32), ({Keys.S}, 28), ({Keys.A}, 7), ({Keys.D}, 8),
            ({Keys.S, Keys.A}, 13), ({Keys.S, Keys.D}, 14), ({Keys.W, Keys.S}, 30), ({}, 1)}
        ' Keys are cleared after every tick, so each case is one tick of input. W with S gives 30,
        ' not the action of either key alone, and no key gives 1.
        For Each c In cases
            StandIn.KeysDown.UnionWith(c.keys)
            Ticks(1)
            StandIn.KeysDown.Clear()
            Assert.Equal(c.action, LastAction(car))
        Next
        ' Held forward, the car drives off and the camera rides along.
        Dim start As Vector3 = car.Position
        StandIn.KeysDown.Add(Keys.W)
        Ticks(30)
        StandIn.KeysDown.Clear()
        Assert.True(car.Position.Y > start.Y + 3)
        Assert.True(World.RenderingCamera.Position.DistanceTo(car.Position) < 1.5)
        ' R gives the view and control back and deletes the created driver.
        HoldKey(Keys.R, 1)
        Assert.Null(World.RenderingCamera)
        Assert.True(Game.Player.CanControlCharacter)
        Assert.False(driver.Exists())
    End Sub

    <Fact>
    Public Sub SignalEndsAt80MetresAndTheCarsOwnDriverStays()
        StartScript()
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "sultan", 0, 8), Vehicle)
        Dim owner As Ped = DirectCast(Spawn("ped", "a_m_y_business_01", 3, 3), Ped)
        StandIn.Seat(owner, car, -1)
        ChooseRemoteControl(car)
        Hack(car)
        ' With the car's own driver seated, no ped is created and the temp action goes through the
        ' owner.
        Assert.Equal(0, Called(Hash.CREATE_PED_INSIDE_VEHICLE))
        StandIn.KeysDown.Add(Keys.D)
        Ticks(1)
        StandIn.KeysDown.Clear()
        Assert.Equal(owner.Handle, DirectCast(StandIn.CallsOf(TempAction).Last().Args(0), Ped).Handle)
        Assert.Equal(8, LastAction(car))
        ' 79 m away: 1 % and still driving; 81 m: the signal is gone and so is the view.
        Game.Player.Character.Position = car.Position + New Vector3(0, -79, 0)
        Ticks(1)
        Assert.Equal(1, Drawn("text", "Signal: 1 %"))
        Assert.NotNull(World.RenderingCamera)
        Game.Player.Character.Position = car.Position + New Vector3(0, -81, 0)
        ' Two ticks at 81 m end the view, and the owner stays in the driver seat.
        Ticks(2)
        Assert.Null(World.RenderingCamera)
        Assert.True(Game.Player.CanControlCharacter)
        Assert.True(owner.Exists())
        Assert.Equal(owner.Handle, car.GetPedOnSeat(VehicleSeat.Driver).Handle)
    End Sub

    <Fact>
    Public Sub WreckedCarRefusesRemoteControl()
        StartScript()
        Dim car As Entity = Spawn("vehicle", "adder", 0, 8)
        ChooseRemoteControl(car)
        ' 1000 damage before the hack wrecks the car, so remote control is refused with a
        ' subtitle, no view and no temp action.
        StandIn.Damage(car, 1000)
        Hack(car)
        Assert.Contains("subtitle: This vehicle engine is destroyed...", StandIn.Events)
        Assert.Null(World.RenderingCamera)
        Assert.Equal(0, Called(TempAction))
        Assert.True(Game.Player.CanControlCharacter)
    End Sub

    <Fact>
    Public Sub ControllerDrivesWithMoveControlsAndLeavesOnArrest()
        StartScript()
        Dim car As Entity = Spawn("vehicle", "adder", 0, 8)
        ChooseRemoteControl(car)
        StandIn.UsingController = True
        HackWithController(car)
        Assert.Contains("subtitle: Press Y to cancel", StandIn.Events)
        Assert.NotNull(World.RenderingCamera)
        ' Control stays with the player, who waits.
        Assert.True(Game.Player.CanControlCharacter)
        Assert.StartsWith("Wait", Game.Player.Character.TaskName)
        ' These four controls give the same actions as W, S, A and D above: 32, 28, 7 and 8.
        For Each c In {(32, 32), (33, 28), (34, 7), (35, 8)}
            StandIn.ControlsDown.Add(c.Item1)
            Ticks(1)
            StandIn.ControlsDown.Remove(c.Item1)
            Assert.Equal(c.Item2, LastAction(car))
        Next
        Press(Arrest)
        Assert.Null(World.RenderingCamera)
    End Sub

    <Fact>
    Public Sub CctvViewFacesAwayFromItsMountTurnsWithTheMouseAndLeavesOnR()
        StartScript()
        Dim cctv As Entity = StandIn.Spawn("prop", "prop_cctv_cam_01a", New Vector3(0, 8, 3), 0)
        Hack(cctv)
        Assert.Contains("subtitle: Press R to cancel", StandIn.Events)
        Dim cam As Camera = World.RenderingCamera
        Assert.NotNull(cam)
        ' The view sits 0.1 m in front of and 0.05 m below the mount at (0, 8, 3). It is turned
        ' 180 from the prop's heading of 0, with a pitch of -25.
        AssertNear(New Vector3(0, 7.9F, 2.95F), cam.Position)
        AssertNear(New Vector3(-25, 0, 180), cam.Rotation)
        ' The camera prop is hidden while the player looks through it and shown again after R.
        ' HeistLocate starts and stops with the view.
        Assert.False(cctv.IsVisible)
        Assert.Equal("HeistLocate", StandIn.CallsOf(Hash._START_SCREEN_EFFECT).First().Args(0))
        Assert.Equal("scanline_cam", StandIn.CallsOf(Hash.SET_TIMECYCLE_MODIFIER).Last().Args(0))
        Assert.Equal(1, Drawn("texture", "crosshair_cam.png"))
        Assert.Equal(1, Drawn("texture", "cambackg.png"))
        StandIn.MouseX = 100 : StandIn.MouseY = -100
        Ticks(1)
        ' A mouse move of (100, -100) for one tick changes each axis by 7 degrees: the pitch goes
        ' from -25 to -18 and the heading from 180 to 173.
        AssertNear(New Vector3(-18, 0, 173), cam.Rotation)
        HoldKey(Keys.R, 1)
        Assert.Null(World.RenderingCamera)
        Assert.True(cctv.IsVisible)
        Assert.Equal("HeistLocate", StandIn.CallsOf(Hash._STOP_SCREEN_EFFECT).Last().Args(0))
    End Sub

    <Fact>
    Public Sub CctvLookStopsAtItsLimitsAndZoomScalesWithSprintAndDuck()
        StartScript()
        Dim cctv As Entity = StandIn.Spawn("prop", "prop_cctv_cam_01a", New Vector3(0, 8, 3), 0)
        Hack(cctv)
        Dim cam As Camera = World.RenderingCamera
        For i As Integer = 1 To 3
            StandIn.MouseX = 1000 : StandIn.MouseY = 1000
            Ticks(1)
        Next
        ' At 7 degrees per 100, three ticks of 1000 would take the pitch to -235 and the heading
        ' to -30; the stops hold them at -95 and 80.
        AssertNear(New Vector3(-95, 0, 80), cam.Rotation)
        Dim basePos As New Vector3(0, 7.9F, 2.95F)
        ' The camera moves out along its view by the zoom of the tick before.
        Dim zoomBy = Function(controls As Integer(), n As Integer) As Double
                         StandIn.ControlsDown.UnionWith(controls)
                         Ticks(n)
                         StandIn.ControlsDown.Clear()
                         Ticks(1)
                         Return cam.Position.DistanceTo(basePos)
                     End Function
        ' Nothing sets the camera back between calls, so the offsets add up: +1, then +3 with 21,
        ' then +0.5 with 36. Ten ticks at +3 would pass 25, and ten ticks of 242 bring the offset
        ' back to 0.
        Assert.Equal(1, zoomBy({241}, 1), 2)
        Assert.Equal(4, zoomBy({241, 21}, 1), 2)
        Assert.Equal(4.5, zoomBy({241, 36}, 1), 2)
        Assert.Equal(25, zoomBy({241, 21}, 10), 2)
        Assert.Equal(0, zoomBy({242, 21}, 10), 2)
    End Sub

    <Fact>
    Public Sub TrafficLightCycledToCameraViewsWithoutZoom()
        StartScript()
        Dim light As Entity = StandIn.Spawn("prop", "prop_traffic_01a", New Vector3(0, 8, 0), 90)
        StandIn.UsingController = True
        AimAtIcon(light)
        Ticks(25)
        Press(CellphoneUp)
        HackWithController(light)
        Assert.Contains("subtitle: Press Y to cancel", StandIn.Events)
        Dim cam As Camera = World.RenderingCamera
        Assert.NotNull(cam)
        ' A light at heading 90 gives a view heading of 270, turned 180 as with the CCTV camera.
        Assert.Equal(270, cam.Rotation.Z, 2)
        Dim before As Vector3 = cam.Position
        StandIn.ControlsDown.Add(241)
        ' Three ticks of control 241 leave the position where it was, so this view has no zoom.
        Ticks(3)
        StandIn.ControlsDown.Remove(241)
        AssertNear(before, cam.Position)
        Press(Arrest)
        Assert.Null(World.RenderingCamera)
        Assert.Equal(-1, DirectCast(light, Prop).TrafficLightState)
    End Sub
End Class
