' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.Geometry): points, vectors and 4x4 matrices.
' Only the members the plug-in calls; not AutoCAD itself.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Vector3d
        ''' <summary>
        ''' X, Y and Z are read-only fields in this stub, whereas AutoCAD's Vector3d exposes them as
        ''' read-only properties. Code that reads them works the same, but reflection or data
        ''' binding that looks for properties finds none here.
        ''' </summary>
        Public ReadOnly X As Double, Y As Double, Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Point3d
        ''' <summary>
        ''' As in Vector3d, X, Y and Z are fields here, not the read-only properties AutoCAD's
        ''' Point3d has. Origin below is likewise a shared field rather than AutoCAD's static
        ''' property.
        ''' </summary>
        Public ReadOnly X As Double, Y As Double, Z As Double
        Public Shared ReadOnly Origin As New Point3d(0, 0, 0)

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function GetVectorTo(ByVal point As Point3d) As Vector3d
            Return New Vector3d(point.X - X, point.Y - Y, point.Z - Z)
        End Function

        Public Function TransformBy(ByVal leftSide As Matrix3d) As Point3d
            Dim m As Double(,) = leftSide.Values
            Return New Point3d(m(0, 0) * X + m(0, 1) * Y + m(0, 2) * Z + m(0, 3),
                               m(1, 0) * X + m(1, 1) * Y + m(1, 2) * Z + m(1, 3),
                               m(2, 0) * X + m(2, 1) * Y + m(2, 2) * Z + m(2, 3))
        End Function
    End Structure

    ''' <summary>A homogeneous 4x4 matrix, row-major; a point is a column vector.</summary>
    Public Structure Matrix3d
        Friend ReadOnly Values As Double(,)

        Private Sub New(ByVal values As Double(,))
            Me.Values = values
        End Sub

        Private Shared Function Identity() As Double(,)
            Return New Double(,) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}, {0, 0, 0, 1}}
        End Function

        Public Shared Function Scaling(ByVal scaleAll As Double, ByVal center As Point3d) As Matrix3d
            Dim m As Double(,) = Identity()
            Dim c As Double() = {center.X, center.Y, center.Z}
            For i As Integer = 0 To 2
                m(i, i) = scaleAll
                m(i, 3) = c(i) * (1 - scaleAll)
            Next
            Return New Matrix3d(m)
        End Function

        Public Shared Function Displacement(ByVal vector As Vector3d) As Matrix3d
            Dim m As Double(,) = Identity()
            m(0, 3) = vector.X : m(1, 3) = vector.Y : m(2, 3) = vector.Z
            Return New Matrix3d(m)
        End Function

        ''' <summary>Turns by angle (radians, counter-clockwise seen against the axis) about the axis through center.</summary>
        Public Shared Function Rotation(ByVal angle As Double, ByVal axis As Vector3d, ByVal center As Point3d) As Matrix3d
            Dim len As Double = Math.Sqrt(axis.X * axis.X + axis.Y * axis.Y + axis.Z * axis.Z)
            Dim x As Double = axis.X / len, y As Double = axis.Y / len, z As Double = axis.Z / len
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim m As Double(,) = {{t * x * x + c, t * x * y - s * z, t * x * z + s * y, 0},
                                  {t * x * y + s * z, t * y * y + c, t * y * z - s * x, 0},
                                  {t * x * z - s * y, t * y * z + s * x, t * z * z + c, 0},
                                  {0, 0, 0, 1}}
            Dim p As Double() = {center.X, center.Y, center.Z}
            For i As Integer = 0 To 2
                m(i, 3) = p(i) - (m(i, 0) * p(0) + m(i, 1) * p(1) + m(i, 2) * p(2))
            Next
            Return New Matrix3d(m)
        End Function

        ''' <summary>Gauss-Jordan elimination with partial pivoting.</summary>
        Public Function Inverse() As Matrix3d
            Dim a As Double(,) = CType(Values.Clone(), Double(,))
            Dim r As Double(,) = Identity()
            For col As Integer = 0 To 3
                Dim pivot As Integer = col
                For row As Integer = col + 1 To 3
                    If Math.Abs(a(row, col)) > Math.Abs(a(pivot, col)) Then pivot = row
                Next
                If a(pivot, col) = 0 Then Throw New InvalidOperationException("Matrix is singular.")
                For k As Integer = 0 To 3
                    Dim tmp As Double = a(col, k) : a(col, k) = a(pivot, k) : a(pivot, k) = tmp
                    tmp = r(col, k) : r(col, k) = r(pivot, k) : r(pivot, k) = tmp
                Next
                Dim d As Double = a(col, col)
                For k As Integer = 0 To 3
                    a(col, k) /= d : r(col, k) /= d
                Next
                For row As Integer = 0 To 3
                    If row <> col Then
                        Dim f As Double = a(row, col)
                        For k As Integer = 0 To 3
                            a(row, k) -= f * a(col, k) : r(row, k) -= f * r(col, k)
                        Next
                    End If
                Next
            Next
            Return New Matrix3d(r)
        End Function
    End Structure

End Namespace
