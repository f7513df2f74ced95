Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drives the script through the host stand-in, as the host program does.</summary>
Public Module Play
    Public Const Aim As Integer = 25, SelectWeapon As Integer = 37
    Public Const WheelNext As Integer = 14, WheelPrev As Integer = 15, CellphoneUp As Integer = 172
    Public Const VehAttack As Integer = 69, Arrest As Integer = 49, FrontendCancel As Integer = 202

    ''' <summary>
    ''' A new world with the player at the origin and a newly loaded script: its shared fields are
    ''' set back to what a freshly loaded DLL has, and the working directory is the host's folder.
    ''' </summary>
    Public Function StartScript() As Global.WatchDogsV.WatchDogsV
        StandIn.Reset()
        Dim script As Assembly = GetType(Global.WatchDogsV.WatchDogsV).Assembly
        Directory.SetCurrentDirectory(Path.GetDirectoryName(Path.GetDirectoryName(New Uri(script.CodeBase).LocalPath)))
        For Each t As Type In script.GetTypes()
            For Each f As FieldInfo In t.GetFields(BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
                If Not f.IsLiteral AndAlso Not f.IsInitOnly AndAlso Not t.ContainsGenericParameters Then f.SetValue(Nothing, If(f.FieldType.IsValueType, Activator.CreateInstance(f.FieldType), Nothing))
            Next
        Next
        For Each t As Type In script.GetTypes()
            If t.TypeInitializer IsNot Nothing AndAlso Not t.ContainsGenericParameters Then t.TypeInitializer.Invoke(Nothing, Nothing)
        Next
        Return New Global.WatchDogsV.WatchDogsV()
    End Function

    Public Sub Ticks(n As Integer)
        For i As Integer = 1 To n
            StandIn.RunTick()
        Next
        Assert.Empty(StandIn.Errors)
    End Sub

    ''' <summary>Holds a key for some ticks, then lets it go for one.</summary>
    Public Sub HoldKey(key As Keys, n As Integer)
        StandIn.KeysDown.Add(key)
        Ticks(n)
        StandIn.KeysDown.Remove(key)
        Ticks(1)
    End Sub

    ''' <summary>Holds a control for some ticks, then lets it go for one.</summary>
    Public Sub HoldControl(control As Integer, n As Integer)
        StandIn.ControlsDown.Add(control)
        Ticks(n)
        StandIn.ControlsDown.Remove(control)
        Ticks(1)
    End Sub

    ''' <summary>
    ''' Opens the weapon wheel (Tab), points it straight down at the hacker slot and steps back from
    ''' its start: 1 accelerate, 2 burnout, 3 burst engine, 4 alarm, 5 blackout; then lets Tab go.
    ''' </summary>
    Public Sub UseHackerRow(stepsBack As Integer)
        StandIn.ControlsDown.Add(SelectWeapon)
        Ticks(2)
        StandIn.MouseY = 150
        Ticks(1)
        For i As Integer = 1 To stepsBack
            Press(WheelPrev)
        Next
        StandIn.ControlsDown.Remove(SelectWeapon)
        Ticks(1)
    End Sub

    ''' <summary>Presses a control for one tick and lets it go for one.</summary>
    Public Sub Press(control As Integer)
        HoldControl(control, 1)
    End Sub

    Public Function Spawn(kind As String, model As String, x As Single, y As Single, Optional heading As Single = 0) As Entity
        Return StandIn.Spawn(kind, model, New Vector3(x, y, 0), heading)
    End Function

    ''' <summary>Textures, texts, rects and lines of the last tick whose name contains the text.</summary>
    Public Function Drawn(kind As String, text As String) As Integer
        Return StandIn.Frame.Where(Function(d) d.Kind = kind AndAlso d.Name.Contains(text)).Count()
    End Function

    Public Function Called(hash As Hash) As Integer
        Return StandIn.CallsOf(hash).Count
    End Function

    ''' <summary>Aims at the hack icon 2 m over an entity, as a player aims at a target.</summary>
    Public Sub AimAtIcon(e As Entity)
        StandIn.AimAt(e.GetOffsetInWorldCoords(New Vector3(0, -0.1F, 2)))
    End Sub

    ''' <summary>Aims at the entity's icon and holds E until the hack triggers (or the ticks run out).</summary>
    Public Sub Hack(e As Entity, Optional n As Integer = 120)
        AimAtIcon(e)
        Ticks(25)
        HoldKey(Keys.E, n)
    End Sub
End Module
