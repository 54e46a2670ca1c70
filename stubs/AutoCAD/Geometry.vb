' Stand-in for AutoCAD (not AutoCAD itself): plain points, vectors, displacements, planes, extents
' and colours.
Namespace Geometry
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Friend Function TransformBy(transform As Matrix3d) As Point3d
            Dim offset = transform.Offset
            Return New Point3d(X + offset.X, Y + offset.Y, Z + offset.Z)
        End Function

        ' x,y,z as the command line shows and reads them; adding 0.0 turns -0 into 0.
        Public Overrides Function ToString() As String
            ' AutoCAD puts the point in parentheses, as in (1,2,3), but this stub leaves them out,
            ' so the parentheses in the LIST output come from that command's own text.
            Return String.Join(",", {X, Y, Z}.Select(Function(v) (Math.Round(v, 6) + 0.0).ToString(CultureInfo.InvariantCulture)))
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Shared Operator *(factor As Double, vector As Vector3d) As Vector3d
            Return New Vector3d(factor * vector.X, factor * vector.Y, factor * vector.Z)
        End Operator
    End Structure

    ' The plug-in makes no matrix but a displacement, so a displacement is all that a matrix holds here.
    Public Structure Matrix3d
        Friend ReadOnly Offset As Vector3d

        Private Sub New(offset As Vector3d)
            Me.Offset = offset
        End Sub

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return New Matrix3d(vector)
        End Function
    End Structure

    Public Class Plane
        Public ReadOnly Property Normal As Vector3d

        Friend Sub New(normal As Vector3d)
            Me.Normal = normal
        End Sub
    End Class

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        ' The smallest axis-aligned box around the points.
        Friend Sub New(points As IEnumerable(Of Point3d))
            MinPoint = New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), points.Min(Function(p) p.Z))
            MaxPoint = New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), points.Max(Function(p) p.Z))
        End Sub
    End Structure
End Namespace

Namespace Colors
    Public Class Color
        Public Red, Green, Blue As Byte

        Public Shared Function FromRgb(red As Byte, green As Byte, blue As Byte) As Color
            Return New Color With {.Red = red, .Green = green, .Blue = blue}
        End Function
    End Class
End Namespace
