' Stand-in for the game's .NET script hook: a console runner that loads the scripts of an assembly,
' turns typed key names into key presses and runs frames in real time.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

Namespace GTA

    Module Runner
        ''' <summary>Game time to run on after the end of input while a script is busy.</summary>
        Const EndCapMs As Integer = 30000

        Sub Main(args As String())
            Dim host As New Host() With {.Log = Console.Out}
            host.Load(Assembly.LoadFrom(args(0)))
            Dim ended As Boolean
            Dim reader As New Thread(
                Sub()
                    Dim line = Console.ReadLine()
                    Do While line IsNot Nothing
                        Dim words = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                        Dim key As Keys, frames As Integer = 1
                        If words.Length = 0 Then
                        ElseIf [Enum].TryParse(words(0), True, key) AndAlso Not Char.IsDigit(words(0)(0)) Then
                            If words.Length > 1 Then Integer.TryParse(words(1), frames)
                            host.Press(key, Math.Max(frames, 1))
                        Else
                            Console.WriteLine("unknown key: " & words(0))
                        End If
                        line = Console.ReadLine()
                    Loop
                    ended = True
                End Sub) With {.IsBackground = True}
            reader.Start()
            Dim endTime As Integer = Integer.MaxValue
            ' Unlike the game, this loop ends: once input runs out, it stops when every script is
            ' idle, or after at most 30 seconds more of game time.
            Do While host.Time < endTime
                host.Frame()
                Thread.Sleep(Host.FrameMs)
                If ended AndAlso endTime = Integer.MaxValue Then endTime = host.Time + EndCapMs
                If ended AndAlso host.Idle Then Exit Do
            Loop
            Console.WriteLine("world at " & host.Time & " ms:")
            For Each vehicle In host.Vehicles
                Console.Write(vehicle.ToString() & " at " & vehicle.Position.ToString() & ", direction " & vehicle.Direction & ", speed " & vehicle.Speed & ", doors")
                For Each door As VehicleDoor In [Enum].GetValues(GetType(VehicleDoor))
                    Console.Write(" " & door.ToString() & " " & vehicle.Door(door).Angle)
                Next
                Console.WriteLine()
            Next
            Dim player = host.Player.Character
            Console.WriteLine("player attached to " & If(player.AttachedTo Is Nothing, "nothing", player.AttachedTo.ToString() & " at " & player.Offset.ToString()) & ", visible: " & player.Visible)
        End Sub
    End Module

End Namespace
