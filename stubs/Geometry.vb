' Stand-in of the CAD system's geometry API (Teigha.Geometry): the points, vectors and matrices
' that the project calls, computed for real. It is not the CAD system.
Imports System.Globalization

Namespace Teigha.Geometry

    Public Structure Point2d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        ''' <summary>Equal within the global tolerance of 1e-10, as the CAD system compares points.</summary>
        Public Shared Operator =(a As Point2d, b As Point2d) As Boolean
            Return Math.Abs(a.X - b.X) <= 0.0000000001 AndAlso Math.Abs(a.Y - b.Y) <= 0.0000000001
        End Operator
        Public Shared Operator <>(a As Point2d, b As Point2d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(0, 0, 0)
            End Get
        End Property
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(X, Y, Z, 1)
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return (p - Me).Length
        End Function
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return (a - b).Length <= 0.0000000001
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property ZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim p As Point3d = m.Apply(X, Y, Z, 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        Public Shared Operator -(v As Vector3d) As Vector3d
            Return New Vector3d(-v.X, -v.Y, -v.Z)
        End Operator
    End Structure

    Public Structure Scale3d
        Public ReadOnly X As Double
        Public ReadOnly Y As Double
        Public ReadOnly Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Origin As Point3d
        Public ReadOnly Xaxis As Vector3d
        Public ReadOnly Yaxis As Vector3d
        Public ReadOnly Zaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis : Zaxis = xAxis.CrossProduct(yAxis)
        End Sub
    End Structure

    ''' <summary>An affine 4x4 matrix; the default value is the identity.</summary>
    Public Structure Matrix3d
        Private m As Double()

        Private Sub New(values As Double())
            m = values
        End Sub
        Private ReadOnly Property V As Double()
            Get
                Return If(m, New Double() {1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1})
            End Get
        End Property
        Public Shared ReadOnly Property Identity As Matrix3d
            Get
                Return New Matrix3d()
            End Get
        End Property
        ''' <summary>The matrix whose columns are the axes and the origin of a coordinate system.</summary>
        Public Shared Function AlignCoordinateSystem(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d) As Matrix3d
            Return New Matrix3d(New Double() {xAxis.X, yAxis.X, zAxis.X, origin.X, xAxis.Y, yAxis.Y, zAxis.Y, origin.Y, xAxis.Z, yAxis.Z, zAxis.Z, origin.Z, 0, 0, 0, 1})
        End Function
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return AlignCoordinateSystem(New Point3d(v.X, v.Y, v.Z), New Vector3d(1, 0, 0), New Vector3d(0, 1, 0), New Vector3d(0, 0, 1))
        End Function
        ''' <summary>Rotation about an axis parallel to Z through center (the only axis the project turns about).</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle)
            ' Only the sign of axis.Z is read, so any axis acts here as +Z or -Z through center,
            ' and an axis lying in the XY plane turns as +Z. Teigha's Matrix3d.Rotation turns
            ' about the axis as given, whatever its direction.
            If axis.Z < 0 Then s = -s
            Dim r As Matrix3d = AlignCoordinateSystem(Point3d.Origin, New Vector3d(c, s, 0), New Vector3d(-s, c, 0), Vector3d.ZAxis)
            Return Displacement(center.GetAsVector) * r * Displacement(-center.GetAsVector)
        End Function
        Public Shared Function Scaling(scale As Scale3d, center As Point3d) As Matrix3d
            Dim r As Matrix3d = AlignCoordinateSystem(Point3d.Origin, New Vector3d(scale.X, 0, 0), New Vector3d(0, scale.Y, 0), New Vector3d(0, 0, scale.Z))
            Return Displacement(center.GetAsVector) * r * Displacement(-center.GetAsVector)
        End Function
        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim x As Double() = a.V, y As Double() = b.V, r(15) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    For k As Integer = 0 To 3
                        r(i * 4 + j) += x(i * 4 + k) * y(k * 4 + j)
                    Next
                Next
            Next
            Return New Matrix3d(r)
        End Operator
        Friend Function Apply(x As Double, y As Double, z As Double, w As Double) As Point3d
            Dim a As Double() = V
            Return New Point3d(a(0) * x + a(1) * y + a(2) * z + a(3) * w, a(4) * x + a(5) * y + a(6) * z + a(7) * w, a(8) * x + a(9) * y + a(10) * z + a(11) * w)
        End Function
        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(Apply(0, 0, 0, 1), Vector3d.XAxis.TransformBy(Me), New Vector3d(0, 1, 0).TransformBy(Me))
            End Get
        End Property
    End Structure

    Public Class Point3dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point3d)
    End Class

    Public Class Point2dCollection
        Inherits System.Collections.ObjectModel.Collection(Of Point2d)
    End Class

End Namespace
