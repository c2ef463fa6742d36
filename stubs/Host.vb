' Stand-in for the game and its .NET script hook: a small world of trains and one player, and the
' frame loop that runs the scripts in lock-step with it.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

Namespace GTA

    Public Class Host
        Public Const FrameMs As Integer = 20
        Public Shared Current As Host
        Public Log As TextWriter = TextWriter.Null
        Public Time As Integer
        Public ReadOnly Player As New Player()
        Public ReadOnly Vehicles As New List(Of Vehicle)
        Public ReadOnly Models As New HashSet(Of Long)
        ''' <summary>Keys held in the current frame, with the frames each has left.</summary>
        Friend ReadOnly Held As New Dictionary(Of Keys, Integer)
        Private ReadOnly pending As New Queue(Of KeyValuePair(Of Keys, Integer))
        Private ReadOnly scripts As New List(Of Script)
        Private lastId As Integer

        Public Sub New()
            Current = Me
        End Sub

        ''' <summary>Creates and starts each public script class of the assembly.</summary>
        Public Sub Load(assembly As Assembly)
            For Each type In assembly.GetTypes()
                If type.IsPublic AndAlso Not type.IsAbstract AndAlso type.IsSubclassOf(GetType(Script)) Then
                    Dim script = DirectCast(Activator.CreateInstance(type), Script)
                    scripts.Add(script)
                    script.Start()
                End If
            Next
        End Sub

        ''' <summary>Presses a key from the next frame on, held for that many frames.</summary>
        Public Sub Press(key As Keys, Optional frames As Integer = 1)
            SyncLock pending
                pending.Enqueue(New KeyValuePair(Of Keys, Integer)(key, frames))
            End SyncLock
        End Sub

        Public Sub Frame()
            SyncLock pending
                For Each keyPress In pending
                    Held(keyPress.Key) = keyPress.Value
                    For Each script In scripts
                        script.Events.Enqueue(New KeyEventArgs(keyPress.Key))
                    Next
                Next
                pending.Clear()
            End SyncLock
            ' Game time moves by a fixed 20 ms each frame here, whereas in the game the frame time
            ' varies with the frame rate.
            Time += FrameMs
            For Each script In scripts
                script.RunFrame()
            Next
            For Each key In Held.Keys.ToList()
                Held(key) -= 1
                If Held(key) <= 0 Then Held.Remove(key)
            Next
        End Sub

        Public Sub Frames(count As Integer)
            For i = 1 To count
                Frame()
            Next
        End Sub

        ''' <summary>True when no press waits and every script is out of its handlers.</summary>
        Public ReadOnly Property Idle As Boolean
            Get
                SyncLock pending
                    Return pending.Count = 0 AndAlso scripts.All(Function(s) Not s.Busy)
                End SyncLock
            End Get
        End Property

        Friend Sub CallNative(name As String, args As Object())
            Select Case name
                Case "REQUEST_MODEL"
                    ' The model counts as loaded at once, unlike the game, which streams models in
                    ' over later frames.
                    Models.Add(CLng(args(0)))
                Case "CREATE_MISSION_TRAIN"
                    Dim cars As New List(Of Vehicle)
                    For i = 0 To 2
                        lastId += 1
                        cars.Add(New Vehicle With {.Id = lastId, .Cars = cars, .Direction = CInt(args(4)),
                            .Position = New Vector3(CSng(args(1)), CSng(args(2)), CSng(args(3)))})
                    Next
                    Vehicles.AddRange(cars)
                    DirectCast(args(5), Native.Pointer).Value = cars(0)
                Case "GET_TRAIN_CARRIAGE"
                    Dim cars = DirectCast(args(0), Vehicle).Cars
                    Dim index = CInt(args(1))
                    DirectCast(args(2), Native.Pointer).Value = If(index < cars.Count, cars(index), Nothing)
                Case "SET_TRAIN_SPEED"
                    For Each car In DirectCast(args(0), Vehicle).Cars
                        ' Speed is only stored and no frame moves a car, so cars stay where the
                        ' train was created, unlike the game, where a train with speed runs along
                        ' its track.
                        car.Speed = CSng(args(1))
                    Next
                Case "MARK_MISSION_TRAIN_AS_NO_LONGER_NEEDED"
                    For Each car In DirectCast(args(0), Vehicle).Cars
                        Vehicles.Remove(car)
                    Next
                Case Else
                    Throw New NotSupportedException("unknown native " & name)
            End Select
        End Sub
    End Class

End Namespace
