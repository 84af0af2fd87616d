' Stand-in for the CAD host: the geometry types that the add-in calls.
Namespace Autodesk.AutoCAD.Geometry

    Public Structure Vector3d
        Public ReadOnly X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(DotProduct(Me))
            End Get
        End Property

        Public Function MultiplyBy(factor As Double) As Vector3d
            Return New Vector3d(X * factor, Y * factor, Z * factor)
        End Function

        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function

        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function

        Public Function GetNormal() As Vector3d
            Return MultiplyBy(1 / Length)
        End Function

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return a + b.MultiplyBy(-1)
        End Operator

        Public Shared Operator *(v As Vector3d, factor As Double) As Vector3d
            Return v.MultiplyBy(factor)
        End Operator
    End Structure

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function

        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator

        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return p + v.MultiplyBy(-1)
        End Operator

        Public Shared Operator -(p As Point3d, q As Point3d) As Vector3d
            Return p.GetAsVector - q.GetAsVector
        End Operator
    End Structure

    Public Class Plane
        Public ReadOnly Normal As Vector3d

        ''' <summary>The plane through origin spanned by u and v; its normal is the unit u × v.</summary>
        Public Sub New(origin As Point3d, u As Vector3d, v As Vector3d)
            ' The origin is ignored and only the normal is kept; AutoCAD's Plane also keeps the
            ' point it passes through.
            Normal = u.CrossProduct(v).GetNormal()
        End Sub
    End Class

End Namespace
