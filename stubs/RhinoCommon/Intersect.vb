' Stand-in for RhinoCommon's Rhino.Geometry.Intersect, so that the component runs without Rhino:
' a straight curve against a flat surface.

Namespace Rhino.Geometry.Intersect

    Public Class IntersectionEvent
        Public Property PointA As Point3d
    End Class

    Public Class CurveIntersections
        Inherits List(Of IntersectionEvent)
    End Class

    Public Class Intersection
        ''' <summary>
        ''' Ignores overlapTolerance and reports at most one point; RhinoCommon's version also
        ''' reports overlaps and every crossing of a curved curve.
        ''' </summary>
        Public Shared Function CurveSurface(curve As Curve, surface As Surface, tolerance As Double, overlapTolerance As Double) As CurveIntersections
            Dim found As New CurveIntersections
            Dim origin As Point3d = surface.PointAt(0, 0)
            Dim normal As Vector3d = surface.NormalAt(0, 0)
            Dim span As Vector3d = curve.PointAtEnd - curve.PointAtStart
            Dim along As Double = Vector3d.Dot(span, normal)
            If along = 0 Then Return found
            Dim t As Double = Vector3d.Dot(origin - curve.PointAtStart, normal) / along
            If t < 0 OrElse t > 1 Then Return found
            Dim meeting As Point3d = curve.PointAtStart + span * t
            Dim u, v As Double
            surface.ClosestPoint(meeting, u, v)
            If (surface.PointAt(u, v) - meeting).Length <= tolerance Then found.Add(New IntersectionEvent With {.PointA = meeting})
            Return found
        End Function
    End Class
End Namespace
