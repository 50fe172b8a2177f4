' Renders one mesh in a Managed DirectX window, moving it with joystick buttons and turning it by
' mouse drags. Main creates the form and the Direct3D device, whose reset handler sets render
' states and loads the mesh. It then attaches the first game controller and loops while the form
' exists, polling input, rendering and pumping window messages. Each poll turns the pressed
' buttons into one speed change on BaseModel, which then steps its position along a fixed heading
' and rebuilds its world matrix. A mouse drag replaces that matrix with a rotation, which lasts
' only until the next Move.
Imports System
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Data
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.DirectInput

''' <summary>
''' Holds the mesh, its per-subset materials and textures, and a world matrix. Speed is a signed
''' scalar kept within plus or minus max_speed, and a negative value moves the model backwards.
''' </summary>
Public Class BaseModel

    Friend Sub New()
        m_mesh = Nothing
        meshTexture = Nothing
        meshMaterial = Nothing
        localMatrix = New Matrix()
        ' Starting at identity means a DrawModel call before any Move or drag draws the model at
        ' the origin, unrotated.
        localMatrix = Microsoft.DirectX.Matrix.Identity
    End Sub

    Friend Property Matrix() As Matrix
        Get
            Return localMatrix
        End Get
        Set(ByVal Value As Matrix)
            localMatrix = Value
        End Set
    End Property

    Friend Property Position() As Vector3
        Get
            Return pos
        End Get
        Set(ByVal Value As Vector3)
            pos = Value
        End Set
    End Property

    Friend Property ForwardVector() As Vector3
        Get
            Return Vector
        End Get
        Set(ByVal Value As Vector3)
            Vector = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds deltaV (0.001) per call, so going from rest to the 0.5 cap takes 500 polls.
    ''' </summary>
    Friend Sub Accel()
        m_speed += deltaV
        If m_speed > max_speed Then
            m_speed = max_speed
        End If
    End Sub

    Friend Sub Brake()
        ' Braking divides the speed by 1.09 on each call, for example 0.5 to about 0.4587 to about
        ' 0.4208, and this works the same for reverse speeds.
        m_speed = m_speed / BrakeConst
        ' Division alone never reaches zero, so the speed snaps to 0 once its magnitude drops
        ' below deltaV.
        If Math.Abs(m_speed) < deltaV Then
            m_speed = 0
        End If
    End Sub

    Friend Sub Back()
        m_speed -= deltaV
        If m_speed < -(max_speed) Then
            m_speed = -(max_speed)
        End If
    End Sub

    ''' <summary>
    ''' Coasting applies a drag of deltaV/5 (0.0002) against the direction of travel, because
    ''' Abs(s)/s is +1 or -1. The guard avoids dividing by zero.
    ''' </summary>
    Friend Sub AccelFree()
        If m_speed <> 0 Then
            m_speed += -deltaV / 5 * (Math.Abs(m_speed) / m_speed)
        End If
    End Sub

    Friend Sub Move()
        pos.X = CSng(pos.X + m_speed * Math.Cos(m_direction))
        pos.Y = pos.Y + 0
        pos.Z = CSng(pos.Z + m_speed * Math.Sin(m_direction))
        ' Y is left unchanged, and the matrix becomes a pure translation, so any rotation set
        ' through the Matrix property is discarded.
        localMatrix = Microsoft.DirectX.Matrix.Translation(pos)
    End Sub

    Friend Function loadMesh(ByRef dev As Microsoft.DirectX.Direct3D.Device, ByVal filename As String) As Boolean
        Dim mtrlBuffer As ExtendedMaterial() = Nothing
        Try
            Dim oldMesh As Mesh = m_mesh
            ' The new mesh is assigned before the old one is disposed, so if FromFile throws,
            ' m_mesh still holds the previous, undisposed mesh and the method returns False.
            m_mesh = Mesh.FromFile(filename, MeshFlags.Managed, dev, mtrlBuffer)
            If oldMesh IsNot Nothing Then oldMesh.Dispose()

            ' Materials and textures are built only on the first load. Later calls, such as after
            ' a device reset, replace only m_mesh and dispose the one before it.
            If meshTexture Is Nothing Then
                ReDim meshTexture(mtrlBuffer.Length)
                ReDim meshMaterial(mtrlBuffer.Length)

                Dim i As Integer
                For i = 0 To mtrlBuffer.Length - 1
                    meshMaterial(i) = mtrlBuffer(i).Material3D
                    ' Copying Diffuse into Ambient makes the ambient render state light each
                    ' subset in its own diffuse colour.
                    meshMaterial(i).Ambient = meshMaterial(i).Diffuse

                    ' A subset with no texture file keeps Nothing, so DrawModel binds no texture
                    ' for it.
                    If (mtrlBuffer(i).TextureFilename <> "") Then
                        meshTexture(i) = TextureLoader.FromFile(dev, mtrlBuffer(i).TextureFilename)
                    End If
                Next
            End If
        Catch
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sets the world transform once, then binds each subset's material and stage-0 texture before
    ''' drawing that subset, because DrawSubset uses whatever device state is current.
    ''' </summary>
    Friend Function DrawModel(ByRef dev As Microsoft.DirectX.Direct3D.Device) As Boolean

        If meshMaterial Is Nothing Then Return False
        dev.Transform.World = localMatrix
        Dim i As Integer
        For i = 0 To meshMaterial.Length - 1

            dev.Material = meshMaterial(i)
            dev.SetTexture(0, meshTexture(i))
            m_mesh.DrawSubset(i)
        Next

    End Function

    Private m_mesh As Mesh
    Private meshTexture As Texture()
    Private meshMaterial As Material()
    Private localMatrix As Matrix
    Private pos As Vector3
    Private Vector As Vector3 = New Vector3(0, 0, 0)

    Private m_speed As Single = 0
    ''' <summary>
    ''' At -pi/2 cos is about 0 and sin is -1, so positive speed moves the plane toward -Z.
    ''' </summary>
    Private m_direction As Single = CSng(-Math.PI / 2)
    Private deltaV As Single = 0.001
    Private Const max_speed As Single = 0.5F
    Private Const BrakeConst As Single = 1.09F
End Class

Public Class Form1

    Public Sub New()
        Size = ScreenSize
        InitializeComponent()
        meshPlane = New BaseModel()
        ' The full window width maps to 2π radians, so 640 px gives about 101.9 px per radian and
        ' a drag across the whole width turns the model once.
        PixelPerRadianX = ScreenSize.Width / (Math.PI * 2.0)
        PixelPerRadianY = ScreenSize.Height / (Math.PI * 2.0)
    End Sub

    Private Function InitializeGraphics()
        presentParam.Windowed = True
        presentParam.SwapEffect = SwapEffect.Discard
        presentParam.EnableAutoDepthStencil = True
        presentParam.AutoDepthStencilFormat = DepthFormat.D16
        ' Creates a windowed hardware device with a discard swap chain, a 16-bit auto depth buffer
        ' and software vertex processing.
        dev = New Microsoft.DirectX.Direct3D.Device(0, Microsoft.DirectX.Direct3D.DeviceType.Hardware, Me, CreateFlags.SoftwareVertexProcessing, presentParam)
        AddHandler dev.DeviceReset, New System.EventHandler(AddressOf OnResetDevice)
        ' The DeviceReset event covers only later resets, so this direct call applies the initial
        ' render state and loads the mesh.
        OnResetDevice(dev, Nothing)
    End Function

    Public Function InitDirectInput() As Boolean
        Dim instance As Microsoft.DirectX.DirectInput.DeviceInstance
        ' Only the first attached game controller is used.
        For Each instance In Microsoft.DirectX.DirectInput.Manager.GetDevices(DeviceClass.GameControl, EnumDevicesFlags.AttachedOnly)

            InputDev = New Microsoft.DirectX.DirectInput.Device(instance.InstanceGuid)
            Exit For
        Next
        If InputDev Is Nothing Then
            MessageBox.Show("Unable to create a joystick device. Sample will exit.", "No joystick found")
            ' Main ignores this result and keeps running, and GetData then returns early every
            ' frame.
            Return False
        End If

        Dim obj As DeviceObjectInstance
        'Set the data format to the c_dfDIJoystick
        InputDev.SetDataFormat(DeviceDataFormat.Joystick)
        'set the cooperative level
        InputDev.SetCooperativeLevel(Me, CooperativeLevelFlags.Exclusive Or CooperativeLevelFlags.Foreground)
        'Set the range of the joystick axes(the X/Y axes)
        For Each obj In InputDev.Objects
            ' The axis-type flags of an object id are nonzero only for an axis, so buttons and POVs
            ' keep their default range.
            If (obj.ObjectId And ObjectTypeFlags.Axis) <> 0 Then
                InputDev.Properties.SetRange(ParameterHow.ById, obj.ObjectId, New InputRange(-1000, +1000))
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Poll failures for a device that is unacquired or lost trigger one Acquire attempt, and the
    ''' frame is skipped if that attempt fails. Other input exceptions are swallowed and the state
    ''' read still goes ahead.
    ''' </summary>
    Private Sub GetData()
        If InputDev Is Nothing Then
            Debug.WriteLine("inputdev is nothing")
            Return
        End If

        Try
            InputDev.Poll()
        Catch e As InputException
            If (TypeOf e Is NotAcquiredException) Or (TypeOf e Is InputLostException) Then
                Try
                    InputDev.Acquire()
                Catch
                    Debug.WriteLine("Failed to acquire the device.")
                    Return
                End Try

            End If
        End Try


        Try
            state = InputDev.CurrentJoystickState
        Catch
            Debug.WriteLine("error")
            Return
        End Try

        MoveModel()


    End Sub

    Private Sub MoveModel()

        Dim states As Byte() = state.GetButtons()
        Dim fires(states.Length) As Boolean

        Dim i As Integer = 0
        Dim b As Byte
        For Each b In states
            fires(i) = False
            If b <> 0 Then
                fires(i) = True
            End If
            i += 1
        Next

        meshPlane.ForwardVector = New Vector3(0, 0, 0)

        ' Buttons are checked in priority order. Buttons 0 and 1 together hold the current speed.
        ' Otherwise 0 accelerates, 2 brakes and 1 reverses, so 0 with 2 accelerates, and no button
        ' coasts.
        If fires(0) = True AndAlso fires(1) = True Then

        ElseIf fires(0) = True Then
            meshPlane.Accel()
        ElseIf fires(2) = True Then
            meshPlane.Brake()
        ElseIf fires(1) = True Then
            meshPlane.Back()
        Else
            meshPlane.AccelFree()
        End If

        ' Move runs on every poll, so a stored speed keeps moving the model even with no button
        ' pressed.
        meshPlane.Move()

    End Sub

    Public Sub OnResetDevice(ByVal sender As Object, ByVal e As EventArgs)
        Dim dev As Microsoft.DirectX.Direct3D.Device
        ' Render state is lost when the device resets, so everything is reapplied here, and the
        ' mesh is reloaded while BaseModel keeps its first materials.
        dev = CType(sender, Microsoft.DirectX.Direct3D.Device)
        ' Enable the Z-buffer
        dev.RenderState.ZBufferEnable = True
        ' Turn on D3D lighting
        dev.RenderState.Lighting = True
        ' SetLights overwrites this white ambient on every frame, so it applies only until the
        ' first render.
        dev.RenderState.Ambient = Color.White
        dev.RenderState.CullMode = Cull.CounterClockwise

        ' set up fog
        dev.RenderState.FogEnable = True
        dev.RenderState.FogColor = Color.SkyBlue
        dev.RenderState.FogStart = 100
        dev.RenderState.FogEnd = 150
        ' Fog fades linearly to sky blue between view depths 100 and 150.
        dev.RenderState.FogVertexMode = FogMode.Linear

        If Not meshPlane.loadMesh(dev, "fighter.x") Then
            MessageBox.Show("Unable to load the mesh fighter.x.", "No mesh found")
        End If
    End Sub

    Private Sub SetMatrices()
        'view transform
        dev.Transform.View = Microsoft.DirectX.Matrix.LookAtLH(New Vector3(0, 2, -2), meshPlane.Position, New Vector3(0, 1, 0))
        ' projection transform
        dev.Transform.Projection = Microsoft.DirectX.Matrix.PerspectiveFovLH(CType((Math.PI / 4), Single), 1.0F, 0.01F, 1000.0F)
    End Sub

    Private Sub SetLights()
        Dim mtrl As Material
        mtrl.Ambient = Color.White
        mtrl.Diffuse = Color.White
        dev.Material = mtrl
        dev.Lights(0).Type = LightType.Directional
        dev.Lights(0).Diffuse = Color.White
        ' The light's direction circles the Y axis at angle TickCount/250, completing a turn about
        ' every 1571 ms, while its -1 Y component keeps it pointing downward.
        dev.Lights(0).Direction = New Vector3(CSng(Math.Cos(System.Environment.TickCount / 250.0F)), -1.0F, CSng(Math.Sin(System.Environment.TickCount / 250.0F)))
        dev.Lights(0).Commit()
        dev.Lights(0).Enabled = True
        ' set ambient light
        dev.RenderState.Ambient = Color.FromArgb(&H202020)

    End Sub

    Private Sub Render()
        ' Also reached from OnPaint, so Render must tolerate a missing device.
        If IsNothing(dev) Then
            Return
        End If

        ' Draw the scene
        dev.Clear(ClearFlags.ZBuffer Or ClearFlags.Target, Color.Blue, 1.0F, 0)

        dev.BeginScene()
        SetLights()
        SetMatrices()
        meshPlane.DrawModel(dev)
        dev.EndScene()
        dev.Present()

    End Sub

    Private dev As Microsoft.DirectX.Direct3D.Device = Nothing
    Private state As JoystickState
    Private InputDev As Microsoft.DirectX.DirectInput.Device
    Private meshPlane As BaseModel = Nothing

    Private presentParam As PresentParameters = New PresentParameters
    Private ScreenSize As Size = New Size(640, 480)

    Private IsMouseDown As Boolean = False
    Private MousePoint As Point
    Private PixelPerRadianX As Single
    Private PixelPerRadianY As Single
    Private meshMaterials As Material()
    Private meshTextures As Texture()
    Private m_mesh As Mesh

    <STAThread()> _
    Shared Sub Main()
        Dim frm As Form1 = New Form1


        frm.InitializeGraphics()
        frm.InitDirectInput()

        frm.Show()

        ' DoEvents delivers paint, mouse and close messages, and closing the form clears Created,
        ' which ends the loop.
        Do While (frm.Created)
            frm.GetData()
            frm.Render()
            Application.DoEvents()
        Loop
    End Sub


    Protected Overloads Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        IsMouseDown = True
        ' Records the anchor point that OnMouseMove measures drag deltas from.
        MousePoint.X = e.X
        MousePoint.Y = e.Y
    End Sub
    Protected Overloads Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        IsMouseDown = False
    End Sub

    Protected Overloads Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Static totals keep the accumulated drag in pixels across calls. Dragging 102 px left
        ' adds +102, which is about one radian around Y.
        Static matrixX As Single
        Static matrixY As Single
        If (True = IsMouseDown) Then

            Dim xdiff As Int32 = -(e.X - MousePoint.X)
            Dim ydiff As Int32 = -(e.Y - MousePoint.Y)
            MousePoint.X = e.X
            MousePoint.Y = e.Y
            matrixX += xdiff
            matrixY += ydiff

            ' In Direct3D's row-vector convention this product applies the vertical-drag roll
            ' around Z first, then the yaw around Y.
            Dim mat As Matrix = Matrix.Multiply(Matrix.RotationZ(matrixY / PixelPerRadianY), Matrix.RotationY(matrixX / PixelPerRadianX))
            meshPlane.Matrix = mat
        End If

    End Sub
    Protected Overloads Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Paint messages render a frame in addition to the main loop.
        Render()
    End Sub
End Class
