' Stand-in for Managed DirectX's Microsoft.DirectX maths: Vector3 and a left-handed Matrix that
' transforms row vectors, as Direct3D's do.

Public Structure Vector3
    Public X, Y, Z As Single

    Public Sub New(x As Single, y As Single, z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub
End Structure

Public Structure Matrix
    Public M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44 As Single

    Public Shared ReadOnly Property Identity As Matrix
        Get
            Return FromArray({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
        End Get
    End Property

    Public Shared Function Translation(offset As Vector3) As Matrix
        Return FromArray({1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, offset.X, offset.Y, offset.Z, 1})
    End Function

    Public Shared Function RotationY(angle As Single) As Matrix
        Dim c = CSng(Math.Cos(angle)), s = CSng(Math.Sin(angle))
        Return FromArray({c, 0, -s, 0, 0, 1, 0, 0, s, 0, c, 0, 0, 0, 0, 1})
    End Function

    Public Shared Function RotationZ(angle As Single) As Matrix
        Dim c = CSng(Math.Cos(angle)), s = CSng(Math.Sin(angle))
        Return FromArray({c, s, 0, 0, -s, c, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
    End Function

    Public Shared Function Multiply(left As Matrix, right As Matrix) As Matrix
        Dim a = left.ToArray(), b = right.ToArray(), product(15) As Single
        For row = 0 To 3
            For col = 0 To 3
                For k = 0 To 3
                    product(row * 4 + col) += a(row * 4 + k) * b(k * 4 + col)
                Next
            Next
        Next
        Return FromArray(product)
    End Function

    ' The camera's axes become the columns, and the eye is moved to the origin.
    Public Shared Function LookAtLH(cameraPosition As Vector3, cameraTarget As Vector3, cameraUpVector As Vector3) As Matrix
        Dim zAxis = Normalize(New Vector3(cameraTarget.X - cameraPosition.X, cameraTarget.Y - cameraPosition.Y, cameraTarget.Z - cameraPosition.Z))
        Dim xAxis = Normalize(Cross(cameraUpVector, zAxis))
        Dim yAxis = Cross(zAxis, xAxis)
        Return FromArray({xAxis.X, yAxis.X, zAxis.X, 0, xAxis.Y, yAxis.Y, zAxis.Y, 0, xAxis.Z, yAxis.Z, zAxis.Z, 0,
                          -Dot(xAxis, cameraPosition), -Dot(yAxis, cameraPosition), -Dot(zAxis, cameraPosition), 1})
    End Function

    Public Shared Function PerspectiveFovLH(fieldOfViewY As Single, aspectRatio As Single, znearPlane As Single, zfarPlane As Single) As Matrix
        Dim yScale = CSng(1 / Math.Tan(fieldOfViewY / 2)), depth = zfarPlane / (zfarPlane - znearPlane)
        Return FromArray({yScale / aspectRatio, 0, 0, 0, 0, yScale, 0, 0, 0, 0, depth, 1, 0, 0, -znearPlane * depth, 0})
    End Function

    Friend Function ToArray() As Single()
        Return {M11, M12, M13, M14, M21, M22, M23, M24, M31, M32, M33, M34, M41, M42, M43, M44}
    End Function

    Private Shared Function FromArray(m As Single()) As Matrix
        Return New Matrix With {.M11 = m(0), .M12 = m(1), .M13 = m(2), .M14 = m(3), .M21 = m(4), .M22 = m(5), .M23 = m(6), .M24 = m(7),
                                .M31 = m(8), .M32 = m(9), .M33 = m(10), .M34 = m(11), .M41 = m(12), .M42 = m(13), .M43 = m(14), .M44 = m(15)}
    End Function

    Private Shared Function Cross(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
    End Function

    Private Shared Function Dot(a As Vector3, b As Vector3) As Single
        Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
    End Function

    Private Shared Function Normalize(v As Vector3) As Vector3
        Dim length = CSng(Math.Sqrt(Dot(v, v)))
        Return New Vector3(v.X / length, v.Y / length, v.Z / length)
    End Function
End Structure
