' Stand-in for Managed DirectX's Microsoft.DirectX.Direct3D, which can't run here. The device keeps
' what the program sets on it; Clear fills its back buffer with the colour, and Present shows that in
' the window with one line written over it for each subset drawn in the frame. Nothing more is
' rendered. Meshes are read from text .x files for their materials alone.
Namespace Direct3D
    Public Enum DeviceType
        Hardware
    End Enum

    Public Enum CreateFlags
        SoftwareVertexProcessing
    End Enum

    Public Enum SwapEffect
        Discard
    End Enum

    Public Enum DepthFormat
        D16
    End Enum

    Public Enum Cull
        CounterClockwise
    End Enum

    Public Enum FogMode
        Linear
    End Enum

    Public Enum LightType
        Directional
    End Enum

    <Flags> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum

    Public Enum MeshFlags
        Managed
    End Enum

    Public Class PresentParameters
        Public Windowed As Boolean
        Public SwapEffect As SwapEffect
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Class RenderStates
        Public ZBufferEnable, Lighting, FogEnable As Boolean
        Public Ambient, FogColor As Color
        Public CullMode As Cull
        Public FogStart, FogEnd As Single
        Public FogVertexMode As FogMode
    End Class

    Public Class Transforms
        Public World, View, Projection As Matrix
    End Class

    Public Class Light
        Public Type As LightType
        Public Diffuse As Color
        Public Direction As Vector3
        Public Enabled As Boolean

        ' The stand-in reads its lights as they are, so there is nothing to hand on.
        Public Sub Commit()
        End Sub
    End Class

    Public Structure Material
        Public Diffuse, Ambient, Specular, Emissive As Color
        Public SpecularSharpness As Single
    End Structure

    Public Structure ExtendedMaterial
        Public Material3D As Material
        Public TextureFilename As String
    End Structure

    Public Class Texture
        Public ReadOnly FileName As String

        Friend Sub New(fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

    Public NotInheritable Class TextureLoader
        Public Shared Function FromFile(device As Device, srcFile As String) As Texture
            If Not File.Exists(srcFile) Then Throw New FileNotFoundException("Texture file not found.", srcFile)
            Return New Texture(srcFile)
        End Function
    End Class

    Public Class Device
        Public Event DeviceReset As EventHandler
        Public RenderState As New RenderStates
        Public ReadOnly Transform As New Transforms
        Public Material As Material
        ' What was drawn since BeginScene, one entry a subset.
        Public ReadOnly Drawn As New List(Of (Subset As Integer, Material As Material, Texture As Texture, World As Matrix))
        Private ReadOnly window As Control
        Private ReadOnly textures(7) As Texture
        Private ReadOnly lightList(7) As Light
        Private backBuffer As Bitmap

        Public Sub New(adapter As Integer, deviceType As DeviceType, renderWindow As Control, behaviorFlags As CreateFlags, presentationParameters As PresentParameters)
            window = renderWindow
            AddHandler window.Resize, AddressOf OnWindowResize
        End Sub

        Public ReadOnly Property Lights(index As Integer) As Light
            Get
                If lightList(index) Is Nothing Then lightList(index) = New Light
                Return lightList(index)
            End Get
        End Property

        Public Sub SetTexture(stage As Integer, texture As Texture)
            textures(stage) = texture
        End Sub

        Public Sub Clear(flags As ClearFlags, color As Color, zdepth As Single, stencil As Integer)
            If backBuffer Is Nothing OrElse backBuffer.Size <> window.ClientSize Then
                backBuffer?.Dispose()
                backBuffer = New Bitmap(Math.Max(1, window.ClientSize.Width), Math.Max(1, window.ClientSize.Height))
            End If
            Using g = Graphics.FromImage(backBuffer)
                g.Clear(color)
            End Using
        End Sub

        Public Sub BeginScene()
            Drawn.Clear()
        End Sub

        Public Sub EndScene()
        End Sub

        Public Sub Present()
            Using g = Graphics.FromImage(backBuffer)
                For i = 0 To Drawn.Count - 1
                    Dim d = Drawn(i)
                    Dim world = String.Join(" ", d.World.ToArray().Select(Function(v) v.ToString("0.###", CultureInfo.InvariantCulture)))
                    Dim line = $"subset {d.Subset}: diffuse {d.Material.Diffuse.ToArgb():X8}, texture {If(d.Texture?.FileName, "none")}, world {world}"
                    g.DrawString(line, window.Font, Brushes.White, 4, 4 + i * window.Font.Height)
                Next
            End Using
            Using g = window.CreateGraphics()
                g.DrawImageUnscaled(backBuffer, 0, 0)
            End Using
            ' Waits about one vertical retrace, as the default presentation interval does.
            Threading.Thread.Sleep(15)
        End Sub

        Friend Sub DrawSubset(subset As Integer)
            Drawn.Add((subset, Material, textures(0), Transform.World))
        End Sub

        ' The real device is reset when its window changes size, and its render state starts anew.
        Private Sub OnWindowResize(sender As Object, e As EventArgs)
            RenderState = New RenderStates
            RaiseEvent DeviceReset(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class BaseMesh
        Friend device As Device
        Friend subsetCount As Integer
        Private disposed As Boolean

        ' A subset number the file has no material for draws nothing; a disposed mesh draws no more.
        Public Sub DrawSubset(attributeID As Integer)
            If disposed Then Throw New ObjectDisposedException("Mesh")
            If attributeID < subsetCount Then device.DrawSubset(attributeID)
        End Sub

        Public Sub Dispose()
            disposed = True
        End Sub
    End Class

    Public Class Mesh
        Inherits BaseMesh

        ' Reads a DirectX text .x file: one ExtendedMaterial for each Material in it, each one subset.
        Public Shared Function FromFile(filename As String, options As MeshFlags, device As Device, ByRef materials As ExtendedMaterial()) As Mesh
            Dim text = Regex.Replace(File.ReadAllText(filename), "//.*", "")
            Dim found = Regex.Matches(text, "(?<!template\s+)\bMaterial\b[\w\s-]*\{([^{}]*?)(?:TextureFilename[^{]*\{\s*""([^""]*)""\s*;?\s*\}\s*)?\}")
            ReDim materials(found.Count - 1)
            For i = 0 To found.Count - 1
                ' Face colour RGBA, power, specular RGB, emissive RGB.
                Dim v = Regex.Matches(found(i).Groups(1).Value, "-?[\d.]+(?:[eE][-+]?\d+)?").Cast(Of Match)().Select(Function(n) Single.Parse(n.Value, CultureInfo.InvariantCulture)).ToArray()
                materials(i).Material3D = New Material With {.Diffuse = ToColor(v(3), v, 0), .SpecularSharpness = v(4), .Specular = ToColor(1, v, 5), .Emissive = ToColor(1, v, 8)}
                materials(i).TextureFilename = found(i).Groups(2).Value
            Next
            Return New Mesh With {.device = device, .subsetCount = found.Count}
        End Function

        Private Shared Function ToColor(alpha As Single, v As Single(), first As Integer) As Color
            Return Color.FromArgb(CInt(alpha * 255), CInt(v(first) * 255), CInt(v(first + 1) * 255), CInt(v(first + 2) * 255))
        End Function
    End Class
End Namespace
