' Stand-in for Managed DirectX's Microsoft.DirectX.DirectInput, which can't run here: one joystick,
' attached while the environment variable JOYSTICK_BUTTONS names an existing file. The n-th character
' of that file being "1" holds button n down.
Namespace DirectInput
    Public Enum DeviceClass
        GameControl
    End Enum

    Public Enum EnumDevicesFlags
        AttachedOnly
    End Enum

    Public Enum DeviceDataFormat
        Joystick
    End Enum

    <Flags> Public Enum CooperativeLevelFlags
        Exclusive = 1
        Foreground = 2
    End Enum

    <Flags> Public Enum ObjectTypeFlags
        Axis = 3
    End Enum

    Public Enum ParameterHow
        ById
    End Enum

    Public Structure DeviceInstance
        Public InstanceGuid As Guid
    End Structure

    Public Structure DeviceObjectInstance
        Public ObjectId As Integer
    End Structure

    Public Structure InputRange
        Public Min, Max As Integer

        Public Sub New(lowerRange As Integer, upperRange As Integer)
            Min = lowerRange
            Max = upperRange
        End Sub
    End Structure

    Public Class InputException
        Inherits Exception
    End Class

    Public Class NotAcquiredException
        Inherits InputException
    End Class

    Public Class InputLostException
        Inherits InputException
    End Class

    Public Structure JoystickState
        Private ReadOnly buttons As Byte()

        Friend Sub New(buttons As Byte())
            Me.buttons = buttons
        End Sub

        Public Function GetButtons() As Byte()
            Return buttons
        End Function
    End Structure

    Public NotInheritable Class Manager
        Public Shared Function GetDevices(deviceClass As DeviceClass, flags As EnumDevicesFlags) As List(Of DeviceInstance)
            Dim found As New List(Of DeviceInstance)
            If File.Exists(Environment.GetEnvironmentVariable("JOYSTICK_BUTTONS")) Then found.Add(New DeviceInstance With {.InstanceGuid = Guid.NewGuid()})
            Return found
        End Function
    End Class

    Public Class DeviceProperties
        ' The stand-in reports no axis positions, so the range is not kept.
        Public Sub SetRange(how As ParameterHow, obj As Integer, range As InputRange)
        End Sub
    End Class

    Public Class Device
        Public ReadOnly Properties As New DeviceProperties
        Private ReadOnly buttonsFile As String = Environment.GetEnvironmentVariable("JOYSTICK_BUTTONS")
        Private acquired As Boolean

        Public Sub New(instanceGuid As Guid)
        End Sub

        ' An X and a Y axis, then four buttons: the instance number above the low byte, and in the
        ' low two bits the axis type (2, absolute) that buttons (4) lack.
        Public ReadOnly Property Objects As DeviceObjectInstance()
            Get
                Return {New DeviceObjectInstance With {.ObjectId = &H2}, New DeviceObjectInstance With {.ObjectId = &H102},
                        New DeviceObjectInstance With {.ObjectId = &H4}, New DeviceObjectInstance With {.ObjectId = &H104},
                        New DeviceObjectInstance With {.ObjectId = &H204}, New DeviceObjectInstance With {.ObjectId = &H304}}
            End Get
        End Property

        Public Sub SetDataFormat(df As DeviceDataFormat)
        End Sub

        Public Sub SetCooperativeLevel(parent As Control, flags As CooperativeLevelFlags)
        End Sub

        Public Sub Acquire()
            acquired = True
        End Sub

        Public Sub Poll()
            If Not acquired Then Throw New NotAcquiredException
        End Sub

        ' Reads the file anew each time: 128 buttons, the held ones &H80.
        Public ReadOnly Property CurrentJoystickState As JoystickState
            Get
                Poll()
                Dim text = File.ReadAllText(buttonsFile)
                Dim buttons(127) As Byte
                For n = 0 To Math.Min(text.Length, buttons.Length) - 1
                    If text(n) = "1"c Then buttons(n) = &H80
                Next
                Return New JoystickState(buttons)
            End Get
        End Property
    End Class
End Namespace
