' Lets the player spawn a mission train on one of four preset lines and ride it, all driven from
' the KeyDown handler. A middle click moves through three states: from NotCreated it polls F5 to
' F9 for spawn coordinates, creates the train and attaches the hidden player; from Inside it
' detaches to Outside; from Outside it reattaches. While Inside, W and S hand off to SpeedUp and
' SlowDown, V steps the attach offset, and numpad keys swing doors on the lead car and two
' carriages. F9 releases the train and resets state and selectionDone.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Public Class TrainScript
    Inherits GTA.Script
    ''' <summary>
    ''' State starts at NotCreated, the default value 0, so the first middle click runs the line
    ''' prompt.
    ''' </summary>
    Private Enum eState As Integer
        NotCreated = 0
        Inside = 1
        Outside = 2
    End Enum
    ''' <summary>
    ''' view is not reset when the player detaches, so the view cycle resumes where it left off.
    ''' </summary>
    Private Enum eView As Integer
        Left = 0
        Up = 1
        Right = 2
    End Enum
    ''' <summary>
    ''' Scratch values for one step of a door loop, recomputed on every frame from the lead car's
    ''' doors.
    ''' </summary>
    Dim frontAngle, rearAngle As Single
    Dim newFrontAngle, newRearAngle As Single
    ''' <summary>
    ''' Holds the last speed read in SpeedUp or SlowDown, reread on every frame of their loops.
    ''' </summary>
    Dim speed As Single
    ''' <summary>
    ''' Filled by the native calls at creation and carriage lookup, then assigned into Train,
    ''' carriage2 and carriage3.
    ''' </summary>
    Dim trainPointer, carriage2Pointer, carriage3Pointer As New Pointer
    Dim Train, carriage2, carriage3 As Vehicle
    Dim LeftOffset, UpOffset, RightOffset As Vector3
    Dim state As eState
    Dim view As eView
    ''' <summary>
    ''' selectionDone is the flag that ends the line selection loop. dir is the direction value
    ''' passed when the train is created.
    ''' </summary>
    Dim selectionDone, dir As Integer
    ''' <summary>
    ''' Spawn coordinates for CREATE_MISSION_TRAIN; posx = 0 is used as the cancel marker after the
    ''' prompt.
    ''' </summary>
    Dim posx, posy, posz As Double
    Public Sub New()
        ' The three views of the V cycle: Left, Up above the roof, and Right.
        LeftOffset = New Vector3(-1.2F, 0.0F, 1.0F)
        UpOffset = New Vector3(0.0F, 0.0F, 3.0F)
        RightOffset = New Vector3(1.2F, 0.0F, 1.0F)
    End Sub
    ''' <summary>
    ''' Every loop here yields with Wait(1), so a held key or an opening door is handled over many
    ''' frames inside a single KeyDown call.
    ''' </summary>
    Private Sub TS_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyDown
        Select Case e.Key
            ' The middle button is the only key that changes state from NotCreated, so every other
            ' key does nothing until a train exists.
            Case Keys.MButton
                Select Case state
                    Case eState.NotCreated
                        Game.DisplayText("Press F5, F6, F7, F8 to select line or press F9 to cancel.", 4000)
                        ' Polls every frame until one of F5 to F9 sets selectionDone to 1.
                        ' selectionDone must be back at 0 before the prompt can run again, which
                        ' happens on cancel and on F9 release.
                        Do While selectionDone <> 1
                            If (isKeyPressed(Keys.F5)) Then
                                posx = 1016.1
                                posy = -568.29
                                posz = 30.79
                                dir = 0
                                Game.DisplayText("Hove beach - Algonquin selected", 4000)
                                selectionDone = 1
                            ElseIf (isKeyPressed(Keys.F6)) Then
                                posx = 1063.18
                                posy = -568.15
                                posz = 23.61
                                dir = 0
                                Game.DisplayText("Hove beach - Francis International selected", 4000)
                                selectionDone = 1
                            ElseIf (isKeyPressed(Keys.F7)) Then
                                posx = 737.46
                                posy = 1483.57
                                posz = 26.96
                                dir = 1
                                Game.DisplayText("Bohan - 1 selected", 4000)
                                selectionDone = 1
                            ElseIf (isKeyPressed(Keys.F8)) Then
                                posx = 701.19
                                posy = 1493.13
                                posz = 26.96
                                dir = 1
                                Game.DisplayText("Bohan - 2 selected", 4000)
                                selectionDone = 1
                            ElseIf (isKeyPressed(Keys.F9)) Then
                                ' Only posx is cleared; the other coordinates and dir keep the
                                ' last line's values, but the posx check below exits before they
                                ' are used.
                                posx = 0
                                Game.DisplayText("Cancelled! Press MMB again to start", 4000)
                                selectionDone = 1
                            End If
                            Wait(1)
                        Loop
                        ' The model requests and the 5-second wait run even after a cancel,
                        ' because the posx check comes after them.
                        Native.Function.Call("REQUEST_MODEL", 800869680)
                        Native.Function.Call("REQUEST_MODEL", 2340978762)
                        Wait(5000)
                        If posx = 0 Then
                            selectionDone = 0
                            Exit Sub
                        End If
                        ' dir is 0 for the two Hove beach lines and 1 for the two Bohan lines.
                        ' trainPointer receives the created train.
                        Native.Function.Call("CREATE_MISSION_TRAIN", 4, posx, posy, posz, dir, trainPointer)
                        Train = trainPointer
                        Game.DisplayText("TrainScript is exclusive for http://modsite.example", 4000)
                        Wait(5000)
                        ' If the train does not exist, state stays NotCreated and selectionDone
                        ' stays 1. The next middle click then skips the prompt and reuses the last
                        ' chosen line.
                        If Exists(Train) = False Then Exit Sub
                        ' Indices 1 and 2 fill carriage2 and carriage3, which the door handlers
                        ' write in step with Train.
                        Native.Function.Call("GET_TRAIN_CARRIAGE", Train, 1, carriage2Pointer)
                        Native.Function.Call("GET_TRAIN_CARRIAGE", Train, 2, carriage3Pointer)
                        carriage2 = carriage2Pointer
                        carriage3 = carriage3Pointer
                        ' Attaching always uses LeftOffset here, while view keeps whatever value
                        ' it had, so after a re-entry with view at Up the next V press moves to
                        ' RightOffset.
                        Player.Character.AttachTo(Train, LeftOffset)
                        Player.Character.Visible = False
                        state = eState.Inside
                    ' If the train is gone, the player stays Outside and only F9 returns state to
                    ' NotCreated.
                    Case eState.Outside
                        If Exists(Train) = False Then Exit Sub
                        Player.Character.AttachTo(Train, LeftOffset)
                        Player.Character.Visible = False
                        state = eState.Inside
                    Case eState.Inside
                        ' The train is kept, so the next middle click reattaches to the same one
                        ' through the Outside case.
                        Player.Character.Detach()
                        Player.Character.Visible = True
                        state = eState.Outside
                End Select
            Case Keys.W
                If state = eState.Inside Then SpeedUp()
            Case Keys.S
                If state = eState.Inside Then SlowDown()
            Case Keys.V
                ' V cycles Left, Up, Right and back through UpOffset, RightOffset and LeftOffset.
                ' Each case checks state first, so the view only advances while inside.
                Select Case view
                    Case eView.Left
                        If state <> eState.Inside Then Exit Sub
                        Player.Character.AttachTo(Train, UpOffset)
                        view = eView.Up
                    Case eView.Up
                        If state <> eState.Inside Then Exit Sub
                        Player.Character.AttachTo(Train, RightOffset)
                        view = eView.Right
                    Case eView.Right
                        If state <> eState.Inside Then Exit Sub
                        Player.Character.AttachTo(Train, LeftOffset)
                        view = eView.Left
                End Select
            Case Keys.NumPad7
                If state = eState.Inside Then
                    ' Each frame adds 0.05 to the lead car's front and rear right door angles and
                    ' copies both results to the two carriages, so the carriages follow the lead
                    ' car's angles rather than their own. The loop ends only when the lead car's
                    ' front door reports fully open.
                    Do While Train.Door(VehicleDoor.RightFront).isFullyOpen = False
                        'Get current door value
                        frontAngle = Train.Door(VehicleDoor.RightFront).Angle
                        'Get adding value
                        newFrontAngle = frontAngle + 0.05F
                        'same for another door
                        rearAngle = Train.Door(VehicleDoor.RightRear).Angle
                        newRearAngle = rearAngle + 0.05F
                        Train.Door(VehicleDoor.RightFront).Angle = newFrontAngle
                        Train.Door(VehicleDoor.RightRear).Angle = newRearAngle
                        carriage2.Door(VehicleDoor.RightFront).Angle = newFrontAngle
                        carriage2.Door(VehicleDoor.RightRear).Angle = newRearAngle
                        carriage3.Door(VehicleDoor.RightFront).Angle = newFrontAngle
                        carriage3.Door(VehicleDoor.RightRear).Angle = newRearAngle
                        Wait(1)
                    Loop
                End If
            Case Keys.NumPad9
                If state = eState.Inside Then
                    ' Closing mirrors NumPad7: each frame subtracts 0.05 from the lead car's right
                    ' door angles and copies them to both carriages until the lead car's front
                    ' door no longer reports open.
                    Do While Train.Door(VehicleDoor.RightFront).isOpen = True
                        'Get current door value
                        frontAngle = Train.Door(VehicleDoor.RightFront).Angle
                        'Get adding value
                        newFrontAngle = frontAngle - 0.05F
                        'same for another door
                        rearAngle = Train.Door(VehicleDoor.RightRear).Angle
                        newRearAngle = rearAngle - 0.05F
                        Train.Door(VehicleDoor.RightFront).Angle = newFrontAngle
                        Train.Door(VehicleDoor.RightRear).Angle = newRearAngle
                        carriage2.Door(VehicleDoor.RightFront).Angle = newFrontAngle
                        carriage2.Door(VehicleDoor.RightRear).Angle = newRearAngle
                        carriage3.Door(VehicleDoor.RightFront).Angle = newFrontAngle
                        carriage3.Door(VehicleDoor.RightRear).Angle = newRearAngle
                        Wait(1)
                    Loop
                End If
            Case Keys.NumPad1
                If state = eState.Inside Then
                    ' Same stepping as NumPad7 on the left doors, with the lead car's left front
                    ' door deciding when to stop.
                    Do While Train.Door(VehicleDoor.LeftFront).isFullyOpen = False
                        'Get current door value
                        frontAngle = Train.Door(VehicleDoor.LeftFront).Angle
                        'Get adding value
                        newFrontAngle = frontAngle + 0.05F
                        'same for another door
                        rearAngle = Train.Door(VehicleDoor.LeftRear).Angle
                        newRearAngle = rearAngle + 0.05F
                        Train.Door(VehicleDoor.LeftFront).Angle = newFrontAngle
                        Train.Door(VehicleDoor.LeftRear).Angle = newRearAngle
                        carriage2.Door(VehicleDoor.LeftFront).Angle = newFrontAngle
                        carriage2.Door(VehicleDoor.LeftRear).Angle = newRearAngle
                        carriage3.Door(VehicleDoor.LeftFront).Angle = newFrontAngle
                        carriage3.Door(VehicleDoor.LeftRear).Angle = newRearAngle
                        Wait(1)
                    Loop
                End If
            Case Keys.NumPad3
                If state = eState.Inside Then
                    ' Same stepping as NumPad9 on the left doors, ending once the lead car's left
                    ' front door is no longer open.
                    Do While Train.Door(VehicleDoor.LeftFront).isOpen
                        'Get current door value
                        frontAngle = Train.Door(VehicleDoor.LeftFront).Angle
                        'Get adding value
                        newFrontAngle = frontAngle - 0.05F
                        'same for another door
                        rearAngle = Train.Door(VehicleDoor.LeftRear).Angle
                        newRearAngle = rearAngle - 0.05F
                        Train.Door(VehicleDoor.LeftFront).Angle = newFrontAngle
                        Train.Door(VehicleDoor.LeftRear).Angle = newRearAngle
                        carriage2.Door(VehicleDoor.LeftFront).Angle = newFrontAngle
                        carriage2.Door(VehicleDoor.LeftRear).Angle = newRearAngle
                        carriage3.Door(VehicleDoor.LeftFront).Angle = newFrontAngle
                        carriage3.Door(VehicleDoor.LeftRear).Angle = newRearAngle
                        Wait(1)
                    Loop
                End If
            ' Outside the line prompt, F9 acts only when a train has been created; in NotCreated
            ' the prompt loop reads F9 itself through isKeyPressed.
            Case Keys.F9
                'Cancel
                If state = eState.Inside Or state = eState.Outside Then
                    Player.Character.Detach()
                    Player.Character.Visible = True
                    state = eState.NotCreated
                    ' After release the game may remove the train. Resetting selectionDone lets the next
                    ' middle click show the line prompt again.
                    Native.Function.Call("MARK_MISSION_TRAIN_AS_NO_LONGER_NEEDED", Train)
                    Game.DisplayText("Now you can create new train!")
                    selectionDone = 0
                End If
            Case Keys.F12
                If state = eState.Inside Or state = eState.Outside Then
                    ' The speed is appended straight after the text, with no separator.
                    Game.DisplayText("Train speed is" & Train.Speed, 4000)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Entered from the W KeyDown and kept running while W stays held, so acceleration is applied
    ''' once per frame. At or above 35 no speed is set and the train keeps whatever speed it has.
    ''' </summary>
    Private Sub SpeedUp()
        If state = eState.Inside Then
            If (isKeyPressed(Keys.W)) Then
                Do While (isKeyPressed(Keys.W))
                    speed = Train.Speed
                    If (speed < 35.0F) Then
                        ' The speed just read is set again first, then replaced by the raised
                        ' value in the branch below.
                        Native.Function.Call("SET_TRAIN_SPEED", Train, speed)
                        ' Above 5 each frame adds 0.45, for example 10 becomes 10.45; at 5 or
                        ' below it adds 0.25, so 4 becomes 4.25.
                        If speed > 5.0F Then
                            Native.Function.Call("SET_TRAIN_SPEED", Train, speed + 0.45F)
                        Else
                            Native.Function.Call("SET_TRAIN_SPEED", Train, speed + 0.25F)
                        End If
                    End If
                    Wait(1)
                Loop
            End If
        End If
    End Sub
    ''' <summary>
    ''' Entered from the S KeyDown and run once per frame while S stays held, with each step based
    ''' on the speed reread from Train.
    ''' </summary>
    Private Sub SlowDown()
        If state = eState.Inside Then
            If (isKeyPressed(Keys.S)) Then
                Do While (isKeyPressed(Keys.S))
                    speed = Train.Speed
                    ' Above 5 each frame takes away 0.5, for example 10 becomes 9.5; at 5 or below
                    ' it takes away 0.2, so 3 becomes 2.8.
                    If speed > 5.0F Then
                        Native.Function.Call("SET_TRAIN_SPEED", Train, speed - 0.5F)
                    Else
                        Native.Function.Call("SET_TRAIN_SPEED", Train, speed - 0.2F)
                    End If
                    Wait(1)
                Loop
            End If
        End If
    End Sub
End Class
