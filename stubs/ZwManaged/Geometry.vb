' Stand-in for the CAD's Geometry API: points, vectors and 4x4 transforms, the matrix work done by MathNet.Numerics.
Imports MathNet.Numerics.LinearAlgebra

Namespace ZwSoft.ZwCAD.Geometry
    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Function TransformBy(leftSide As Matrix3d) As Point3d
            Dim p = leftSide.Values * Vector(Of Double).Build.Dense({X, Y, Z, 1})
            Return New Point3d(p(0), p(1), p(2))
        End Function
        Public Function GetVectorTo(point As Point3d) As Vector3d
            Return New Vector3d(point.X - X, point.Y - Y, point.Z - Z)
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Matrix3d
        Friend ReadOnly Values As Matrix(Of Double)
        Private Sub New(values As Matrix(Of Double))
            Me.Values = values
        End Sub
        Public Shared ReadOnly Property Identity As New Matrix3d(Matrix(Of Double).Build.DenseIdentity(4))
        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Dim m = Matrix(Of Double).Build.DenseIdentity(4)
            m(0, 3) = vector.X : m(1, 3) = vector.Y : m(2, 3) = vector.Z
            Return New Matrix3d(m)
        End Function
        Public Function Inverse() As Matrix3d
            Return New Matrix3d(Values.Inverse())
        End Function
    End Structure
End Namespace
