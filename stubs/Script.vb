' Stand-in for the game's .NET script hook: the members that the script calls, each doing its work
' in the small world of Host.vb.
Imports System.Threading
Imports System.Windows.Forms

Namespace GTA

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    ''' <summary>The class the hook creates. Each script runs its key handlers on its own thread,
    ''' one at a time, in lock-step with the host's frames.</summary>
    Public MustInherit Class Script
        Public Event KeyDown(sender As Object, e As KeyEventArgs)
        Private ReadOnly world As Host = Host.Current
        Private ReadOnly resumed As New SemaphoreSlim(0), yielded As New SemaphoreSlim(0)
        Friend ReadOnly Events As New Queue(Of KeyEventArgs)
        Friend Busy As Boolean

        Friend Sub Start()
            Dim thread As New Thread(AddressOf Run) With {.IsBackground = True}
            thread.Start()
        End Sub

        Private Sub Run()
            Do
                resumed.Wait()
                Busy = True
                Do While Events.Count > 0
                    Try
                        RaiseEvent KeyDown(Me, Events.Dequeue())
                    Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                        world.Log.WriteLine("script error: " & ex.Message)
                    End Try
                Loop
                Busy = False
                yielded.Release()
            Loop
        End Sub

        ''' <summary>Called by the host: lets the script run until it is idle or back in Wait.</summary>
        Friend Sub RunFrame()
            resumed.Release()
            yielded.Wait()
        End Sub

        Public Sub Wait(ms As Integer)
            Dim until As Integer = world.Time + Math.Max(ms, 1)
            Do
                yielded.Release()
                resumed.Wait()
            Loop While world.Time < until
        End Sub

        Public Function isKeyPressed(key As Keys) As Boolean
            Return world.Held.ContainsKey(key)
        End Function

        Public ReadOnly Property Player As Player
            Get
                Return world.Player
            End Get
        End Property

        Public Function Exists(vehicle As Vehicle) As Boolean
            Return vehicle IsNot Nothing AndAlso world.Vehicles.Contains(vehicle)
        End Function
    End Class

    Public Class Game
        ''' <summary>
        ''' This stub ignores the duration argument and only writes the text to the log, while the
        ''' hook's Game.DisplayText shows the text on screen for that many milliseconds.
        ''' </summary>
        Public Shared Sub DisplayText(text As String, Optional duration As Integer = 2000)
            Host.Current.Log.WriteLine("text: " & text)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As New Ped()
    End Class

    Public Class Ped
        Public AttachedTo As Vehicle
        Public Offset As Vector3
        Private shown As Boolean = True

        Public Sub AttachTo(vehicle As Vehicle, offset As Vector3)
            AttachedTo = vehicle
            Me.Offset = offset
            Host.Current.Log.WriteLine("attach to " & vehicle.ToString() & " at " & offset.ToString())
        End Sub

        Public Sub Detach()
            AttachedTo = Nothing
            Host.Current.Log.WriteLine("detach")
        End Sub

        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                shown = value
                Host.Current.Log.WriteLine("visible: " & value)
            End Set
        End Property
    End Class

    Public Enum VehicleDoor
        LeftFront
        RightFront
        LeftRear
        RightRear
    End Enum

    ''' <summary>A door's angle runs from 0, closed, to 1, fully open.</summary>
    Public Class Door
        Private value As Single
        Public Property Angle As Single
            Get
                Return value
            End Get
            Set(angle As Single)
                value = Math.Max(0.0F, Math.Min(1.0F, angle))
            End Set
        End Property
        Public ReadOnly Property isOpen As Boolean
            Get
                Return value > 0
            End Get
        End Property
        Public ReadOnly Property isFullyOpen As Boolean
            Get
                Return value >= 1
            End Get
        End Property
    End Class

    Public Class Vehicle
        Public Id As Integer
        Public Position As Vector3
        Public Direction As Integer
        Public Speed As Single
        ''' <summary>Every car of the train this vehicle belongs to, the lead car first.</summary>
        Public Cars As List(Of Vehicle)
        Private ReadOnly doors As Door() = {New Door(), New Door(), New Door(), New Door()}

        Public Function Door(which As VehicleDoor) As Door
            Return doors(which)
        End Function

        Public Overrides Function ToString() As String
            Return "vehicle " & Id
        End Function
    End Class

    Public Structure Vector3
        Public X, Y, Z As Single
        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Overrides Function ToString() As String
            Return "(" & X & ", " & Y & ", " & Z & ")"
        End Function
    End Structure

End Namespace

Namespace GTA.Native

    ''' <summary>Receives what a native call writes.</summary>
    Public Class Pointer
        Public Value As Object
        Public Shared Widening Operator CType(pointer As Pointer) As Vehicle
            Return If(pointer Is Nothing, Nothing, TryCast(pointer.Value, Vehicle))
        End Operator
        Public Overrides Function ToString() As String
            Return "pointer(" & If(Value, "").ToString() & ")"
        End Function
    End Class

    Public Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args As Object())
            Host.Current.CallNative(name, args)
            Host.Current.Log.WriteLine("native " & name & "(" & String.Join(", ", args) & ")")
        End Sub
    End Class

End Namespace
