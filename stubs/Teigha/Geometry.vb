' Stand-in for the CAD host's .NET API (Teigha.Geometry, and Extents3d of Teigha.DatabaseServices): points, vectors, 4x4 matrices.
Namespace Teigha.Geometry

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Origin As New Point3d(0, 0, 0)

        Public Function DistanceTo(point As Point3d) As Double
            Return (point - Me).Length
        End Function

        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            Return leftSide.Apply(X, Y, Z, 1)
        End Function

        ' Within the host's default tolerance (1e-10).
        Public Function IsEqualTo(point As Point3d) As Boolean
            Return DistanceTo(point) <= 0.0000000001
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Function TransformBy(leftSide As Matrix3d) As Vector3d
            Dim p As Point3d = leftSide.Apply(X, Y, Z, 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function

        Public Shared Operator *(v As Vector3d, factor As Double) As Vector3d
            Return New Vector3d(v.X * factor, v.Y * factor, v.Z * factor)
        End Operator
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    ' Row-major 4x4; a default (never built) matrix counts as the identity.
    Public Structure Matrix3d
        Private ReadOnly a As Double()

        ''' <summary>
        ''' Friend in this stub, so code outside it cannot build a matrix from its 16 values, while
        ''' the host's Matrix3d has a public constructor that takes them.
        ''' </summary>
        Friend Sub New(values As Double())
            a = values
        End Sub

        Friend Shared Function Diag(x As Double, y As Double, z As Double) As Matrix3d
            Return New Matrix3d({x, 0, 0, 0, 0, y, 0, 0, 0, 0, z, 0, 0, 0, 0, 1})
        End Function

        Private ReadOnly Property V As Double()
            Get
                Return If(a, Diag(1, 1, 1).a)
            End Get
        End Property

        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Dim m As Double() = V
            Return New Point3d(m(0) * x + m(1) * y + m(2) * z + m(3) * w, m(4) * x + m(5) * y + m(6) * z + m(7) * w, m(8) * x + m(9) * y + m(10) * z + m(11) * w)
        End Function

        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return New Matrix3d({1, 0, 0, vector.X, 0, 1, 0, vector.Y, 0, 0, 1, vector.Z, 0, 0, 0, 1})
        End Function

        Public Shared Function Scaling(scaleAll As Double, center As Point3d) As Matrix3d
            Dim c As Vector3d = center - Point3d.Origin
            Return Displacement(c) * Diag(scaleAll, scaleAll, scaleAll) * Displacement(c * -1)
        End Function

        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim k As Vector3d = axis * (1 / axis.Length), c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim r As New Matrix3d({t * k.X * k.X + c, t * k.X * k.Y - s * k.Z, t * k.X * k.Z + s * k.Y, 0,
                                   t * k.X * k.Y + s * k.Z, t * k.Y * k.Y + c, t * k.Y * k.Z - s * k.X, 0,
                                   t * k.X * k.Z - s * k.Y, t * k.Y * k.Z + s * k.X, t * k.Z * k.Z + c, 0, 0, 0, 0, 1})
            Dim cv As Vector3d = center - Point3d.Origin
            Return Displacement(cv) * r * Displacement(cv * -1)
        End Function

        Public Shared Operator *(m As Matrix3d, n As Matrix3d) As Matrix3d
            Dim x As Double() = m.V, y As Double() = n.V, r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i * 4 + j) += x(i * 4 + k) * y(k * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
    End Structure

End Namespace

Namespace Teigha.DatabaseServices

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Teigha.Geometry.Point3d
        Public ReadOnly Property MaxPoint As Teigha.Geometry.Point3d

        Public Sub New(min As Teigha.Geometry.Point3d, max As Teigha.Geometry.Point3d)
            MinPoint = min : MaxPoint = max
        End Sub

        Friend Shared Function Bound(pts As IEnumerable(Of Teigha.Geometry.Point3d)) As Extents3d
            Return New Extents3d(New Teigha.Geometry.Point3d(pts.Min(Function(p) p.X), pts.Min(Function(p) p.Y), pts.Min(Function(p) p.Z)),
                                 New Teigha.Geometry.Point3d(pts.Max(Function(p) p.X), pts.Max(Function(p) p.Y), pts.Max(Function(p) p.Z)))
        End Function
    End Structure

End Namespace
