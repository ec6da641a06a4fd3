' Stand-in for RhinoCommon's Rhino.Geometry, so that the component runs without Rhino:
' only the members that TargetRays calls, plus PlaneSurface, the one surface the start makes.

Namespace Rhino.Geometry

    Public Structure Point3d
        Public X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Operator +(point As Point3d, vector As Vector3d) As Point3d
            Return New Point3d(point.X + vector.X, point.Y + vector.Y, point.Z + vector.Z)
        End Operator

        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator

        Public Shared Narrowing Operator CType(point As Point3d) As Vector3d
            Return New Vector3d(point.X, point.Y, point.Z)
        End Operator

        Public Shared Narrowing Operator CType(vector As Vector3d) As Point3d
            Return New Point3d(vector.X, vector.Y, vector.Z)
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(Dot(Me, Me))
            End Get
        End Property

        Public Function Unitize() As Boolean
            Dim size As Double = Length
            If size = 0 Then Return False
            X /= size : Y /= size : Z /= size
            Return True
        End Function

        ' Rodrigues' formula: right-handed rotation about the axis through the origin.
        Public Sub Rotate(angleRadians As Double, rotationAxis As Vector3d)
            Dim k As Vector3d = rotationAxis
            k.Unitize()
            Dim cos As Double = Math.Cos(angleRadians)
            Dim turned As Vector3d = Me * cos + Cross(k, Me) * Math.Sin(angleRadians) + k * (Dot(k, Me) * (1 - cos))
            X = turned.X : Y = turned.Y : Z = turned.Z
        End Sub

        Public Shared Operator *(vector As Vector3d, factor As Double) As Vector3d
            Return New Vector3d(vector.X * factor, vector.Y * factor, vector.Z * factor)
        End Operator

        Public Shared Operator /(vector As Vector3d, divisor As Double) As Vector3d
            Return New Vector3d(vector.X / divisor, vector.Y / divisor, vector.Z / divisor)
        End Operator

        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Friend Shared Function Dot(a As Vector3d, b As Vector3d) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Friend Shared Function Cross(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1},{2}", X, Y, Z)
        End Function
    End Structure

    Public Structure Line
        Public Property From As Point3d
        Public Property [To] As Point3d

        Public Sub New(from As Point3d, span As Vector3d)
            Me.From = from
            Me.To = from + span
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return (Me.To - From).Length
            End Get
        End Property

        Public Function ToNurbsCurve() As NurbsCurve
            Return New NurbsCurve(From, Me.To)
        End Function
    End Structure

    ' Here only the straight curve made from a Line.
    Public Class Curve
        Public ReadOnly Property PointAtStart As Point3d
        Public ReadOnly Property PointAtEnd As Point3d

        Public Sub New(start As Point3d, [end] As Point3d)
            PointAtStart = start
            PointAtEnd = [end]
        End Sub
    End Class

    Public Class NurbsCurve
        Inherits Curve

        Public Sub New(start As Point3d, [end] As Point3d)
            MyBase.New(start, [end])
        End Sub
    End Class

    Public MustInherit Class Surface
        Public MustOverride Function ClosestPoint(testPoint As Point3d, ByRef u As Double, ByRef v As Double) As Boolean
        Public MustOverride Function PointAt(u As Double, v As Double) As Point3d
        Public MustOverride Function NormalAt(u As Double, v As Double) As Vector3d
    End Class

    ' A rectangle with perpendicular edges; u and v run along them in model units.
    Public Class PlaneSurface
        Inherits Surface

        Private ReadOnly corner As Point3d
        Private ReadOnly xAxis, yAxis As Vector3d
        Private ReadOnly width, height As Double

        ''' <summary>
        ''' RhinoCommon's PlaneSurface is built from a Plane and two Intervals; this one is built
        ''' from a corner and two edge vectors.
        ''' </summary>
        Public Sub New(corner As Point3d, xEdge As Vector3d, yEdge As Vector3d)
            Me.corner = corner
            width = xEdge.Length
            height = yEdge.Length
            xAxis = xEdge / width
            yAxis = yEdge / height
        End Sub

        Public Overrides Function ClosestPoint(testPoint As Point3d, ByRef u As Double, ByRef v As Double) As Boolean
            Dim offset As Vector3d = testPoint - corner
            u = Math.Max(0, Math.Min(width, Vector3d.Dot(offset, xAxis)))
            v = Math.Max(0, Math.Min(height, Vector3d.Dot(offset, yAxis)))
            Return True
        End Function

        Public Overrides Function PointAt(u As Double, v As Double) As Point3d
            Return corner + (xAxis * u + yAxis * v)
        End Function

        Public Overrides Function NormalAt(u As Double, v As Double) As Vector3d
            Return Vector3d.Cross(xAxis, yAxis)
        End Function
    End Class

    Public Class Polyline
        Inherits List(Of Point3d)

        Public Sub New(points As IEnumerable(Of Point3d))
            MyBase.New(points)
        End Sub

        Public Overrides Function ToString() As String
            Return "[" & String.Join(" ; ", Me) & "]"
        End Function
    End Class
End Namespace
