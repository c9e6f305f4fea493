' Stand-in for DotSpatial (DotSpatial.Data and DotSpatial.Topology), which no package registry
' here serves. It holds just the members that the plug-in calls: the geometry is
' NetTopologySuite's, and SaveAs writes the shapefile through NetTopologySuite.IO.Esri.Shapefile.
Imports NetTopologySuite.IO.Esri

Namespace DotSpatial.Topology
    Public Class Coordinate
        Inherits NetTopologySuite.Geometries.CoordinateZ
        Public Sub New(x As Double, y As Double, z As Double)
            MyBase.New(x, y, z)
        End Sub
    End Class

    Public Class Point
        Inherits NetTopologySuite.Geometries.Point
        Public Sub New(coordinate As Coordinate)
            MyBase.New(coordinate)
        End Sub
    End Class

    Public Class LineString
        Inherits NetTopologySuite.Geometries.LineString
        Public Sub New(coordinates As Coordinate())
            MyBase.New(coordinates)
        End Sub
    End Class

    Public Class Polygon
        Inherits NetTopologySuite.Geometries.Polygon
        ''' <summary>A polygon without holes; the shell's last coordinate repeats its first.</summary>
        Public Sub New(shell As NetTopologySuite.Geometries.Coordinate())
            MyBase.New(New NetTopologySuite.Geometries.LinearRing(shell))
        End Sub
    End Class
End Namespace

Namespace DotSpatial.Data
    Public Enum FeatureType
        Point
        Line
        Polygon
    End Enum

    Public Class Feature
        Public ReadOnly Property Geometry As NetTopologySuite.Geometries.Geometry
        ''' <summary>The feature's own row in its feature set's DataTable, once it is added.</summary>
        Public Property DataRow As System.Data.DataRow
        Public Sub New(coordinate As Topology.Coordinate)
            Me.New(New Topology.Point(coordinate))
        End Sub
        Public Sub New(geometry As NetTopologySuite.Geometries.Geometry)
            Me.Geometry = geometry
        End Sub
    End Class

    Public Class FeatureSet
        Implements IDisposable
        Private ReadOnly pFeatures As New List(Of Feature)
        Public ReadOnly Property FeatureType As FeatureType
        Public ReadOnly Property DataTable As New System.Data.DataTable

        Public Sub New(featureType As FeatureType)
            Me.FeatureType = featureType
        End Sub

        Public Function AddFeature(feature As Feature) As Feature
            feature.DataRow = DataTable.Rows.Add()
            pFeatures.Add(feature)
            Return feature
        End Function

        ''' <summary>
        ''' Writes the .shp, .shx and .dbf files: one dBase field per DataTable column and one record
        ''' per feature, empty where its row holds no value.
        ''' </summary>
        Public Sub SaveAs(fileName As String, overwrite As Boolean)
            If IO.File.Exists(fileName) AndAlso Not overwrite Then Throw New IO.IOException("File exists: " & fileName)
            Dim options As New Shapefiles.Writers.ShapefileWriterOptions({ShapeType.Point, ShapeType.PolyLine, ShapeType.Polygon}(FeatureType))
            For Each column As System.Data.DataColumn In DataTable.Columns
                options.AddField(column.ColumnName, column.DataType)
            Next
            Using writer = Shapefile.OpenWrite(fileName, options)
                For Each feature In pFeatures
                    writer.Geometry = feature.Geometry
                    For Each column As System.Data.DataColumn In DataTable.Columns
                        writer.Fields(column.ColumnName).Value = If(feature.DataRow.IsNull(column), Nothing, feature.DataRow(column))
                    Next
                    writer.Write()
                Next
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            DataTable.Dispose()
        End Sub
    End Class
End Namespace
