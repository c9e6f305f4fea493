Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports DotSpatial.Topology

Namespace TORTERIOGisBase
    ''' <summary>
    ''' The point that stands for a CAD entity, handed on as DotSpatial geometry.
    ''' </summary>
    Public Class TORTERIOGisGeomPoint
        ''' <summary>
        ''' The one point kept for the entity, in three dimensions; asDSTopoPoint carries its Z
        ''' through to the DotSpatial coordinate.
        ''' </summary>
        Private ReadOnly pPoint As Point3d

        ''' <summary>
        ''' Private, so instances come only from the fromAcadEnt overloads, each of which picks the
        ''' single point that stands for its entity type.
        ''' </summary>
        Private Sub New(ByVal AcadPoint As Point3d)
            pPoint = AcadPoint
        End Sub
        Public Shared Function fromAcadEnt(ByVal AcadEnt As DBPoint) As TORTERIOGisGeomPoint
            Return New TORTERIOGisGeomPoint(AcadEnt.Position)
        End Function
        ''' <summary>
        ''' A circle is reduced to its centre, and its radius is dropped.
        ''' </summary>
        Public Shared Function fromAcadEnt(ByVal AcadEnt As Circle) As TORTERIOGisGeomPoint
            Return New TORTERIOGisGeomPoint(AcadEnt.Center)
        End Function
        Public Shared Function fromAcadEnt(ByVal AcadEnt As BlockReference) As TORTERIOGisGeomPoint
            Return New TORTERIOGisGeomPoint(AcadEnt.Position)
        End Function
        Public Shared Function fromAcadEnt(ByVal AcadEnt As DBText) As TORTERIOGisGeomPoint
            Return New TORTERIOGisGeomPoint(AcadEnt.Position)
        End Function
        ''' <summary>
        ''' MText is anchored at Location, where the other text and block types use Position.
        ''' </summary>
        Public Shared Function fromAcadEnt(ByVal AcadEnt As MText) As TORTERIOGisGeomPoint
            Return New TORTERIOGisGeomPoint(AcadEnt.Location)
        End Function

        ''' <summary>
        ''' Builds a new DotSpatial point on each call from the stored X, Y and Z.
        ''' </summary>
        Public Function asDSTopoPoint() As Point
            Return New Point(New Coordinate(pPoint.X, pPoint.Y, pPoint.Z))
        End Function
    End Class

    ''' <summary>
    ''' The vertices along a CAD curve, handed on as a DotSpatial line string. A closed curve
    ''' repeats its first vertex at the end.
    ''' </summary>
    Public Class TORTERIOGisGeomLine
        ''' <summary>A circle becomes this many points around it.</summary>
        Private Const CircleSegments As Integer = 36
        ''' <summary>
        ''' Filled only by fromAcadEnt, in the order the curve runs.
        ''' </summary>
        Private ReadOnly pVertices As New List(Of Point3d)

        ''' <summary>
        ''' A Line gives two vertices, a Polyline its own vertex list, and a Circle 36 sampled
        ''' points. Any other curve type adds no vertices and leaves the list empty.
        ''' </summary>
        Public Shared Function fromAcadEnt(ByVal AcadCurve As Curve) As TORTERIOGisGeomLine
            Dim result As New TORTERIOGisGeomLine
            If TypeOf AcadCurve Is Line Then
                Dim acadLine As Line = AcadCurve
                result.pVertices.Add(acadLine.StartPoint)
                result.pVertices.Add(acadLine.EndPoint)
            ElseIf TypeOf AcadCurve Is Polyline Then
                result.pVertices.AddRange(CType(AcadCurve, Polyline).Vertices)
            ElseIf TypeOf AcadCurve Is Circle Then
                Dim acadCircle As Circle = AcadCurve
                For i As Integer = 0 To CircleSegments - 1
                    ' The points are spaced 10 degrees apart, starting east of the centre. For
                    ' example, i = 9 gives angle = 2π·9/36 = π/2, which is the point (centre X,
                    ' centre Y + radius).
                    Dim angle As Double = 2 * Math.PI * i / CircleSegments
                    result.pVertices.Add(New Point3d(acadCircle.Center.X + acadCircle.Radius * Math.Cos(angle),
                                                     acadCircle.Center.Y + acadCircle.Radius * Math.Sin(angle),
                                                     acadCircle.Center.Z))
                Next
            End If
            ' A closed curve repeats its first vertex, so a closed four-vertex polyline ends with
            ' 5 and a circle with 37. The Count check keeps an empty list from reading index 0.
            If AcadCurve.Closed AndAlso result.pVertices.Count > 0 Then result.pVertices.Add(result.pVertices(0))
            Return result
        End Function

        ''' <summary>
        ''' Coordinates are kept in vertex order, so a closed curve's line string ends where it
        ''' starts.
        ''' </summary>
        Public Function asDSTopoLine() As LineString
            Return New LineString(pVertices.Select(Function(p) New Coordinate(p.X, p.Y, p.Z)).ToArray)
        End Function
    End Class
End Namespace
