Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports Xunit

' The host and its world are shared by the scripts, so tests take turns.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TrainScriptTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh Host; its constructor
    ''' sets Host.Current, which each script reads when it is created. The StringWriter log lets the
    ''' tests search every text, native call, attach and visibility change.
    ''' </summary>
    Private ReadOnly host As New Host() With {.Log = New StringWriter()}
    ''' <summary>
    ''' Character is a read-only field of the host's single Player, so this reference stays the one
    ''' that the scripts attach and detach.
    ''' </summary>
    Private ReadOnly player As Ped = host.Player.Character

    Public Sub New()
        ' Load creates and starts the script classes in that assembly against this host. The
        ' assembly-level switch above keeps another test from replacing Host.Current meanwhile.
        host.Load(GetType(Global.TrainScript.TrainScript).Assembly)
    End Sub

    ''' <summary>Presses a key held for that many frames, then runs the frames after it.</summary>
    Private Sub Press(key As Keys, Optional frames As Integer = 1, Optional after As Integer = 2)
        ' The press only takes effect on the first of the frames below, and the key then counts as
        ' held for exactly `frames` frames.
        host.Press(key, frames)
        ' The `after` frames give the scripts time after the key is released, so with the default
        ' of 2, Press(W, 20) runs 22 frames in all.
        host.Frames(frames + after)
    End Sub

    Private Sub Board(Optional line As Keys = Keys.F5)
        Press(Keys.MButton)
        ' The 520 frames after the line key add 10.4 s of host time (520 × 20 ms) before any
        ' assertion runs.
        Press(line, after:=520)
    End Sub

    Private ReadOnly Property Speed As Single
        Get
            ' The host adds the cars of a train in order, so index 0 is the lead car, and
            ' SET_TRAIN_SPEED gives every car the same speed.
            Return host.Vehicles(0).Speed
        End Get
    End Property

    Private ReadOnly Property Log As String
        Get
            Return host.Log.ToString()
        End Get
    End Property

    Private Sub AssertOnBoardAtLeftView()
        Assert.Same(host.Vehicles(0), player.AttachedTo)
        ' The left view is the offset (-1.2, 0, 1) beside the car; the test below shows V going
        ' from there to the top (0, 0, 3), then the right (1.2, 0, 1), then back to the left.
        Assert.Equal(New Vector3(-1.2F, 0, 1), player.Offset)
        Assert.False(player.Visible)
    End Sub

    <Theory>
    <InlineData(Keys.F5, 1016.1F, -568.29F, 30.79F, 0, "Hove beach - Algonquin selected")>
    <InlineData(Keys.F6, 1063.18F, -568.15F, 23.61F, 0, "Hove beach - Francis International selected")>
    <InlineData(Keys.F7, 737.46F, 1483.57F, 26.96F, 1, "Bohan - 1 selected")>
    <InlineData(Keys.F8, 701.19F, 1493.13F, 26.96F, 1, "Bohan - 2 selected")>
    Public Sub MiddleButtonThenLineCreatesTrainAndBoardsPlayer(line As Keys, x As Single, y As Single, z As Single, direction As Integer, text As String)
        Board(line)
        Assert.Contains(text, Log)
        ' Models collects each REQUEST_MODEL argument, so this checks that exactly these two
        ' models were requested.
        Assert.Equal({800869680L, 2340978762L}, host.Models)
        ' CREATE_MISSION_TRAIN in the host always builds three cars, so a count of 3 means exactly
        ' one train was made.
        Assert.Equal(3, host.Vehicles.Count)
        Assert.Equal(New Vector3(x, y, z), host.Vehicles(0).Position)
        Assert.Equal(direction, host.Vehicles(0).Direction)
        AssertOnBoardAtLeftView()
    End Sub

    <Fact>
    Public Sub F9AtThePromptCancelsAndMiddleButtonPromptsAgain()
        Press(Keys.MButton)
        Press(Keys.F9, after:=300)
        Assert.Contains("Cancelled! Press MMB again to start", Log)
        Assert.Empty(host.Vehicles)
        ' Idle needs an empty press queue and no script inside a handler, so no handler may still
        ' be waiting after the cancel.
        Assert.True(host.Idle)
        Press(Keys.MButton)
        ' Splitting on the prompt and subtracting one counts its occurrences: one from the first
        ' middle click and one from the second.
        Assert.Equal(2, Split(Log, "Press F5, F6, F7, F8").Length - 1)
    End Sub

    <Fact>
    Public Sub MiddleButtonLeavesAndBoardsTheTrain()
        Board()
        Press(Keys.MButton)
        Assert.Null(player.AttachedTo)
        Assert.True(player.Visible)
        Press(Keys.MButton)
        AssertOnBoardAtLeftView()
    End Sub

    <Fact>
    Public Sub HoldingWRaisesSpeedBy025UpTo5Then045UntilThe35Ceiling()
        Board()
        Press(Keys.W, 20)
        ' 20 held frames at 0.25 each come to exactly 5.0; the next two presses add 0.25 and then
        ' 0.45, giving 5.25 and 5.7.
        Assert.Equal(5.0F, Speed)
        Press(Keys.W)
        Assert.Equal(5.25F, Speed)
        Press(Keys.W)
        ' The 4-digit precision allows for the rounding error that Single sums of 0.45 carry.
        Assert.Equal(5.7F, Speed, 4)
        Press(Keys.W, 200)
        ' A last step of 0.45 may pass 35, hence the upper bound of 35.45; five more held frames
        ' must then leave the speed unchanged.
        Assert.InRange(Speed, 35.0F, 35.45F)
        Dim ceiling = Speed
        Press(Keys.W, 5)
        Assert.Equal(ceiling, Speed)
    End Sub

    <Fact>
    Public Sub HoldingSLowersSpeedBy05Above5And02BelowIntoNegative()
        Board()
        Press(Keys.W, 22)
        ' 22 W frames give 20 × 0.25 + 0.25 + 0.45 = 5.7, the same build-up as the test above.
        Assert.Equal(5.7F, Speed, 4)
        Press(Keys.S)
        Assert.Equal(5.2F, Speed, 4)
        Press(Keys.S)
        Assert.Equal(4.7F, Speed, 4)
        Press(Keys.S)
        ' Two steps of 0.5 give 5.7 → 5.2 → 4.7, and from there the step is 0.2, so 4.7 → 4.5.
        Assert.Equal(4.5F, Speed, 4)
        Press(Keys.S, 23)
        ' 23 more steps of 0.2 take 4.6 off 4.5, which ends at -0.1: a negative speed.
        Assert.Equal(-0.1F, Speed, 4)
    End Sub

    <Fact>
    Public Sub VCyclesViewsAndResumesAfterLeavingAndBoarding()
        Board()
        Press(Keys.V)
        Assert.Equal(New Vector3(0, 0, 3), player.Offset)
        Press(Keys.V)
        Assert.Equal(New Vector3(1.2F, 0, 1), player.Offset)
        Press(Keys.V)
        Assert.Equal(New Vector3(-1.2F, 0, 1), player.Offset)
        ' This fourth V moves the view on to the top; the player then leaves, and V pressed while
        ' off the train must not attach the player.
        Press(Keys.V)
        Press(Keys.MButton)
        Press(Keys.V)
        Assert.Null(player.AttachedTo)
        Press(Keys.MButton)
        ' Boarding again still attaches at the left view, yet the next V gives the right view,
        ' which followed the top view reached before leaving.
        Assert.Equal(New Vector3(-1.2F, 0, 1), player.Offset)
        Press(Keys.V)
        Assert.Equal(New Vector3(1.2F, 0, 1), player.Offset)
    End Sub

    <Theory>
    <InlineData(Keys.NumPad7, Keys.NumPad9, VehicleDoor.RightFront, VehicleDoor.RightRear)>
    <InlineData(Keys.NumPad1, Keys.NumPad3, VehicleDoor.LeftFront, VehicleDoor.LeftRear)>
    Public Sub DoorKeysOpenFullyThenCloseOnAllThreeCars(open As Keys, close As Keys, front As VehicleDoor, rear As VehicleDoor)
        Board()
        ' Each car's doors must be fully open 30 frames after the key. Door clamps its angle to
        ' 0..1, so 1.0 is the most it can reach.
        Press(open, after:=30)
        For Each car In host.Vehicles
            Assert.True(car.Door(front).isFullyOpen)
            Assert.Equal(1.0F, car.Door(rear).Angle)
        Next
        Press(close, after:=30)
        For Each car In host.Vehicles
            ' isOpen is false only at angle 0, so both checks demand fully closed doors on every
            ' car.
            Assert.False(car.Door(front).isOpen)
            Assert.Equal(0.0F, car.Door(rear).Angle)
        Next
        Assert.True(host.Idle)
    End Sub

    <Fact>
    Public Sub F9ReleasesTheTrainAndMiddleButtonPromptsAgain()
        Board()
        Press(Keys.F9)
        Assert.Null(player.AttachedTo)
        Assert.True(player.Visible)
        ' MARK_MISSION_TRAIN_AS_NO_LONGER_NEEDED takes every car of the train out of the host's
        ' list.
        Assert.Empty(host.Vehicles)
        Assert.Contains("Now you can create new train!", Log)
        Press(Keys.MButton)
        Assert.Equal(2, Split(Log, "Press F5, F6, F7, F8").Length - 1)
    End Sub

    <Fact>
    Public Sub F12ShowsTrainSpeed()
        Board()
        Press(Keys.W, 2)
        Press(Keys.F12)
        ' Two W frames give 2 × 0.25 = 0.5, and the expected text has no space between "is" and
        ' the number.
        Assert.Contains("Train speed is0.5", Log)
    End Sub

    <Fact>
    Public Sub KeysDoNothingWithoutATrain()
        For Each key In {Keys.W, Keys.S, Keys.V, Keys.NumPad7, Keys.NumPad9, Keys.NumPad1, Keys.NumPad3, Keys.F9, Keys.F12}
            Press(key)
        Next
        ' Every native call, displayed text, attach and visibility change writes to the log, so an
        ' empty log means none of these keys did anything at all.
        Assert.Equal("", Log)
        Assert.True(host.Idle)
    End Sub
End Class
