Imports System.Drawing

''' <summary>Train hacks: the effect ring, stop / go / return, and the derail rebuild.</summary>
Public Class TrainTests
    ''' <summary>Ticks until the aimed icon shows the texture (vehicle targets come and go every 40 ticks).</summary>
    Private Function Shows(texture As String, Optional n As Integer = 80, Optional follow As Entity = Nothing) As Boolean
        For i As Integer = 1 To n
            If follow IsNot Nothing Then AimAtIcon(follow)
            Ticks(1)
            If Drawn("texture", texture) > 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>Presses cellphone-up as the aimed train's icon appears with the effect, then waits for the next one.</summary>
    Private Sub Cycle(shown As String, [next] As String)
        For i As Integer = 1 To 40
            If Drawn("texture", "train_" & shown & ".png") = 0 Then Exit For
            Ticks(1)
        Next
        Assert.True(Shows("train_" & shown & ".png"), shown)
        Press(CellphoneUp)
        Assert.True(Shows("train_" & [next] & ".png"), [next])
    End Sub

    Private Function TrainCars() As List(Of Vehicle)
        Return StandIn.Entities.OfType(Of Vehicle)().Where(Function(v) v.Model.IsTrain).ToList()
    End Function

    ''' <summary>An engine with a driver and a coupled car behind it, derailed with the controller.</summary>
    Private Function DerailTrain(engine As Vehicle, car As Vehicle) As Ped
        Dim driver As Ped = DirectCast(Spawn("ped", "s_m_m_lsmetro_01", 0, 12), Ped)
        StandIn.Seat(driver, engine, -1)
        StandIn.UsingController = True
        AimAtIcon(engine)
        Cycle("stop", "go")
        Cycle("go", "return")
        Cycle("return", "derail")
        HoldControl(VehAttack, 120)
        Assert.Equal(1000.0F, engine.CruiseSpeed)
        Return driver
    End Function

    <Fact>
    Public Sub CellphoneUpCyclesTheTrainEffectOnlyWithAControllerAndKeepsIt()
        StartScript()
        Dim first As Entity = Spawn("vehicle", "freight", 0, 12)
        AimAtIcon(first)
        Assert.True(Shows("train_stop.png"))
        Press(CellphoneUp)
        Assert.False(Shows("train_go.png", 40))
        StandIn.UsingController = True
        Cycle("stop", "go")
        Cycle("go", "return")
        Cycle("return", "derail")
        Cycle("derail", "stop")
        Cycle("stop", "go")
        ' Another train is registered with the last chosen effect.
        Dim second As Entity = Spawn("vehicle", "metrotrain", 20, 12)
        AimAtIcon(second)
        Assert.True(Shows("train_go.png"))
    End Sub

    <Fact>
    Public Sub StopGoAndReturnSetTheTrainsCruiseSpeed()
        StartScript()
        Dim stopped As Vehicle = DirectCast(Spawn("vehicle", "freight", -8, 12), Vehicle)
        Dim going As Vehicle = DirectCast(Spawn("vehicle", "metrotrain", 0, 12), Vehicle)
        Dim back As Vehicle = DirectCast(Spawn("vehicle", "tankercar", 8, 12), Vehicle)
        Hack(stopped)
        Assert.Equal(0.0F, stopped.CruiseSpeed)
        StandIn.UsingController = True
        AimAtIcon(going)
        Cycle("stop", "go")
        HoldControl(VehAttack, 120)
        Assert.Equal(15.0F, going.CruiseSpeed)
        AimAtIcon(back)
        Cycle("go", "return")
        HoldControl(VehAttack, 120)
        Assert.Equal(-15.0F, back.CruiseSpeed)
        Assert.True(going.Position.Y > 12 AndAlso back.Position.Y < 12)
        Assert.Equal(New Vector3(-8, 12, 0), stopped.Position)
    End Sub

    <Fact>
    Public Sub DerailRebuildsTheTrainsCarsWhenItKeepsTurning()
        StartScript()
        Dim engine As Vehicle = DirectCast(Spawn("vehicle", "freight", 0, 12), Vehicle)
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "freightcar", 0, -8), Vehicle)
        engine.Livery = 2 : engine.PrimaryColor = CType(27, VehicleColor) : engine.CustomSecondaryColor = Color.Red
        car.Livery = 3 : car.SecondaryColor = CType(12, VehicleColor) : car.CustomPrimaryColor = Color.Blue
        Dim rider As Ped = DirectCast(Spawn("ped", "a_m_y_business_01", 0, -8), Ped)
        StandIn.Seat(rider, car, 0)
        Dim driver As Ped = DerailTrain(engine, car)
        ' Running straight at speed is not enough.
        Ticks(40)
        Assert.True(engine.Exists() AndAlso car.Exists())
        engine.TurnRate = 2
        Ticks(20)
        Assert.True(engine.Exists())
        Ticks(10)
        Assert.False(engine.Exists() OrElse car.Exists())
        Dim cars As List(Of Vehicle) = TrainCars()
        Assert.Equal({"freight", "freightcar"}, cars.Select(Function(v) StandIn.ModelName(v.Model.Hash)))
        Assert.Equal({2, 3}, cars.Select(Function(v) v.Livery))
        Assert.Equal(CType(27, VehicleColor), cars(0).PrimaryColor)
        Assert.Equal(Color.Red, cars(0).CustomSecondaryColor)
        Assert.Equal(CType(12, VehicleColor), cars(1).SecondaryColor)
        Assert.Equal(Color.Blue, cars(1).CustomPrimaryColor)
        ' Free vehicles moving on with one velocity; each occupant is put back into its own car and
        ' killed.
        Assert.True(cars.All(Function(v) Not v.CruiseSpeed.HasValue AndAlso v.Velocity = cars(0).Velocity AndAlso v.Speed > 60))
        Assert.Same(cars(0), driver.CurrentVehicle)
        Assert.Same(cars(1), rider.CurrentVehicle)
        Assert.True(driver.IsDead AndAlso driver.IsVisible AndAlso rider.IsDead)
    End Sub

    <Fact>
    Public Sub RebuiltTrainIsNoTargetAgainAndFarCarsAreDeletedAfter30s()
        StartScript()
        Dim engine As Vehicle = DirectCast(Spawn("vehicle", "freight", 0, 12), Vehicle)
        Dim car As Vehicle = DirectCast(Spawn("vehicle", "freightcar", 0, -8), Vehicle)
        engine.TurnRate = 2
        DerailTrain(engine, car)
        Ticks(400)
        Dim cars As List(Of Vehicle) = TrainCars()
        Assert.Equal(2, cars.Count)
        ' The player walks up to the rebuilt engine: it is no target, a new train beside it is.
        Dim rebuilt As Vehicle = cars(0)
        Game.Player.Character.Position = rebuilt.GetOffsetInWorldCoords(New Vector3(-15, 0, 0))
        Assert.False(Shows("train_derail.png", 100, rebuilt))
        Dim beside As Vector3 = rebuilt.GetOffsetInWorldCoords(New Vector3(0, 10, 0))
        AimAtIcon(Spawn("vehicle", "freight", beside.X, beside.Y, rebuilt.Heading))
        Assert.True(Shows("train_derail.png"))
        ' After 30 s a rebuilt car over 75 m from the camera is deleted, a nearer one is kept.
        Dim away As Vector3 = Vector3.Normalize(rebuilt.Position - cars(1).Position)
        Game.Player.Character.Position = rebuilt.Position + away * 65
        Threading.Thread.Sleep(30500)
        Ticks(210)
        Assert.True(rebuilt.Exists())
        Assert.False(cars(1).Exists())
    End Sub
End Class
