Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports NetTopologySuite.Features
Imports NetTopologySuite.IO.Esri
Imports TORTERIO.BraroLor.BraroLorLoad
Imports TORTERIO.BraroLor.TORTERIOGisDataset
Imports Xunit

''' <summary>
''' Each export job on a drawing built in the AutoCAD stand-in, checked by reading the written
''' shapefile back.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' The title of the plug-in's result message box, which Answer waits for after each export.
    ''' </summary>
    Private Const MsgBoxTitle As String = "TORTERIOBraroLor"
    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own empty folder. The
    ''' cancel test relies on this when it checks that the folder holds no files.
    ''' </summary>
    Private ReadOnly pFolder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath, IO.Path.GetRandomFileName)).FullName

    Public Sub New()
        ' Document.Active is shared, so each test starts a new drawing. Without this, entities
        ' from earlier tests would stay in model space and be exported again.
        Document.Active = New Document
    End Sub

    ''' <summary>
    ''' Sets the layer before adding the entity, and returns it with its own type so a test can
    ''' still change it, as the polygon test does with Closed.
    ''' </summary>
    Private Function Add(Of T As Entity)(ent As T, layer As String) As T
        ent.Layer = layer
        Document.Active.Database.AddToModelSpace(ent)
        Return ent
    End Function

    Private Shared Function P(x As Double, y As Double) As Point3d
        Return New Point3d(x, y, 0)
    End Function

    ''' <summary>
    ''' A closed 4 by 4 square; once written it has 5 points, because the first repeats, and an area
    ''' of 16.
    ''' </summary>
    Private Shared Function ClosedSquare(corner As Double) As Polyline
        Dim square As New Polyline With {.Closed = True}
        square.Vertices.AddRange({P(corner, corner), P(corner + 4, corner), P(corner + 4, corner + 4), P(corner, corner + 4)})
        Return square
    End Function

    Private Function ShpPath(name As String) As String
        Return IO.Path.Combine(pFolder, name & ".shp")
    End Function

    ''' <summary>
    ''' Runs the export while its dialogs are answered: the save dialog with shp where askForName
    ''' is set, then the result's message box. Returns what shp holds then, Nothing without a file.
    ''' </summary>
    Private Function Export(run As Action, shp As String, Optional askForName As Boolean = False) As Feature()
        ' Answering starts before run, because run blocks on modal dialogs. The replies must
        ' follow the order in which the dialogs open: the save dialog first, then the result box.
        Dim answered = If(askForName, Answer(("Save As", shp, "Return"), (MsgBoxTitle, "", "Return")), Answer((MsgBoxTitle, "", "Return")))
        run()
        ' Result waits for the answering task; it is False when a window did not appear within 20
        ' seconds.
        Assert.True(answered.Result)
        Return If(IO.File.Exists(shp), Shapefile.ReadAllFeatures(shp), Nothing)
    End Function

    <Fact>
    Public Sub ShpExportDiv1_WritesEveryCurveAsLine()
        Add(New Line With {.StartPoint = P(0, 0), .EndPoint = P(10, 5)}, "Roads")
        Add(ClosedSquare(0), "Parcels")
        Add(New Circle With {.Center = P(20, 20), .Radius = 2}, "Trees")
        Add(New DBPoint With {.Position = P(1, 1)}, "Roads")

        ' The DBPoint is not a curve, so only three features are expected, in model-space order.
        Dim features = Export(AddressOf Commands.BraroLor_ShpExportDiv1, ShpPath("div1"), True)

        Assert.Equal({"Roads", "Parcels", "Trees"}, features.Select(Function(f) f.Attributes("CADLayer")))
        Assert.Equal({0.0, 0, 10, 5}, features(0).Geometry.Coordinates.SelectMany(Function(c) {c.X, c.Y}))
        ' The closed square's 4 vertices plus the repeated first one.
        Assert.Equal(5, features(1).Geometry.NumPoints)
        Assert.True(features(1).Geometry.Coordinates.First.Equals2D(features(1).Geometry.Coordinates.Last))
        ' The circle's 36 sampled points and its closing repeat all lie at radius 2 from the
        ' centre, to 6 decimal places.
        Assert.All(features(2).Geometry.Coordinates, Sub(c) Assert.Equal(2, c.Distance(New NetTopologySuite.Geometries.Coordinate(20, 20)), 6))
    End Sub

    <Fact>
    Public Sub ShpExportDiv1_CancelledDialogWritesNothing()
        Add(New Line With {.StartPoint = P(0, 0), .EndPoint = P(10, 5)}, "Roads")
        ' Escape cancels the save dialog, and no result box is answered after it.
        Dim answered = Answer(("Save As", ShpPath("cancelled"), "Escape"))
        Commands.BraroLor_ShpExportDiv1()
        Assert.True(answered.Result)
        Assert.Empty(IO.Directory.GetFiles(pFolder))
    End Sub

    <Fact>
    Public Sub ShpExportDiv2_WritesBlocksAsPointsWithAttributeColumns()
        Add(New BlockReference With {.Name = "LAMP", .Position = P(5, 6)}, "Light")
        Dim tree = Add(New BlockReference With {.Name = "TREE", .Position = P(3, 4), .Rotation = Math.PI / 2}, "Green")
        ' Tags are reduced to allowed characters and 10 of them; tags that reduce alike share a column,
        ' and a tag with no allowed character gets none.
        For Each att In {("Species-Name#1", "Oak"), ("HEIGHT", "10"), ("HEIGHT!", "12"), ("ÄÖÜ", "x")}
            ' The attribute references are reached by id without being added to model space, since
            ' the stub's ObjectId points straight at the object.
            tree.AttributeCollection.Add(New AttributeReference With {.Tag = att.Item1, .TextString = att.Item2}.ObjectId)
        Next
        Add(New DBPoint With {.Position = P(1, 1)}, "Green")

        Dim features = Export(AddressOf Commands.BraroLor_ShpExportDiv2, ShpPath("div2"), True)

        ' The DBPoint on Green is not exported; only the two block references are.
        Assert.Equal(2, features.Length)
        Dim lamp = features(0).Attributes, treeAtts = features(1).Attributes
        Assert.Equal({"LAMP", "Light", "0"}, {lamp("CADBlock"), lamp("CADLayer"), lamp("CADRot").ToString})
        ' The lamp has no attributes, so it is empty in the column that the tree's tag created.
        Assert.Null(lamp("SpeciesNam"))
        ' "Species-Name#1" keeps SpeciesName1, which cuts to SpeciesNam. HEIGHT and HEIGHT! both
        ' become HEIGHT, and the later value, 12, is the one expected. Rotation π/2 is expected as
        ' 90.
        Assert.Equal({"TREE", "Green", "90", "Oak", "12"}, {treeAtts("CADBlock"), treeAtts("CADLayer"), treeAtts("CADRot").ToString, treeAtts("SpeciesNam"), treeAtts("HEIGHT")})
        Assert.Equal({3.0, 4}, {features(1).Geometry.Coordinate.X, features(1).Geometry.Coordinate.Y})
    End Sub

    <Fact>
    Public Sub SHPExport_byLayer_Point_TakesPointsBlocksTextsAndCirclesOnTheLayers()
        Add(New DBPoint With {.Position = P(1, 1)}, "A")
        Add(New BlockReference With {.Name = "B", .Position = P(2, 2)}, "C")
        Add(New DBText With {.Position = P(3, 3), .TextString = "Hello"}, "A")
        Add(New Circle With {.Center = P(4, 4), .Radius = 1}, "A")
        Add(New Line With {.StartPoint = P(0, 0), .EndPoint = P(1, 0)}, "A")
        Add(New DBPoint With {.Position = P(9, 9)}, "B")
        Dim shp = ShpPath("points")

        ' Layer B's point is left out, the line is not a point type, and the circle counts as its
        ' centre.
        Dim features = Export(Sub() Commands.SHPExport_byLayer("A,C", TORTERIOGisGeomTypes.Point, shp, False), shp)

        Assert.Equal({1.0, 2, 3, 4}, features.Select(Function(f) f.Geometry.Coordinate.X))
        ' The third feature is the DBText, whose text is expected in CADText.
        Assert.Equal("Hello", features(2).Attributes("CADText"))
    End Sub

    <Fact>
    Public Sub SHPExport_byLayer_Line_TakesCurvesOnTheLayer()
        Add(New Line With {.StartPoint = P(0, 0), .EndPoint = P(1, 0)}, "A")
        Add(New Line With {.StartPoint = P(5, 5), .EndPoint = P(6, 5)}, "B")
        Add(New DBPoint With {.Position = P(1, 1)}, "A")
        Dim shp = ShpPath("lines")

        ' Layer B's line is excluded, and the DBPoint on A is not a curve.
        Dim features = Export(Sub() Commands.SHPExport_byLayer("A", TORTERIOGisGeomTypes.Line, shp, False), shp)

        Assert.Equal("A", Assert.Single(features).Attributes("CADLayer"))
        Assert.Equal({0.0, 0, 1, 0}, features(0).Geometry.Coordinates.SelectMany(Function(c) {c.X, c.Y}))
    End Sub

    <Fact>
    Public Sub SHPExport_byLayer_Polygon_WritesOnePolygonPerClosedCurve()
        Add(ClosedSquare(0), "A")
        Add(New Circle With {.Center = P(20, 20), .Radius = 2}, "A")
        Dim open = Add(ClosedSquare(10), "A")
        open.Closed = False
        Add(ClosedSquare(30), "B")
        Dim shp = ShpPath("polygons")

        ' Only the closed square and the circle on A are expected; the opened square and layer B's
        ' square are not.
        Dim features = Export(Sub() Commands.SHPExport_byLayer("A", TORTERIOGisGeomTypes.Polygon, shp, False), shp)

        Assert.Equal(2, features.Length)
        Assert.All(features, Sub(f) Assert.EndsWith("Polygon", f.Geometry.GeometryType))
        ' The first feature is the 4 by 4 square at the origin.
        Assert.Equal(16, features(0).Geometry.Area, 6)
        Assert.Equal("A", features(1).Attributes("CADLayer"))
    End Sub

    <Fact>
    Public Sub SHPExport_byLayer_FileName_DialogRefusalAndOverwrite()
        Add(New Line With {.StartPoint = P(0, 0), .EndPoint = P(1, 0)}, "A")
        Dim shp = ShpPath("roads")
        ' An empty name asks with the save dialog.
        Assert.Single(Export(Sub() Commands.SHPExport_byLayer("A", TORTERIOGisGeomTypes.Line, "", False), shp, True))

        ' An existing file stays without overwrite, and the user is told.
        Add(New Line With {.StartPoint = P(5, 5), .EndPoint = P(6, 5)}, "A")
        ' The message box text is also written to the console, so capturing it lets the refusal be
        ' checked.
        Dim shown As New IO.StringWriter
        Console.SetOut(shown)
        ' The refusal appears in the box titled Messages, not in the result box, so only that one
        ' reply is given.
        Dim answered = Answer(("Messages", "", "Return"))
        Commands.SHPExport_byLayer("A", TORTERIOGisGeomTypes.Line, shp, False)
        Assert.True(answered.Result)
        Assert.Contains("Exportfile already exists", shown.ToString)
        ' The file still holds only the first line.
        Assert.Single(Shapefile.ReadAllFeatures(shp))

        ' With overwrite the old file and its sidecars go.
        IO.File.WriteAllText(IO.Path.ChangeExtension(shp, ".qix"), "old index")
        ' Both lines on A are now written.
        Assert.Equal(2, Export(Sub() Commands.SHPExport_byLayer("A", TORTERIOGisGeomTypes.Line, shp, True), shp).Length)
        Assert.False(IO.File.Exists(IO.Path.ChangeExtension(shp, ".qix")))
    End Sub

    <Fact>
    Public Sub SHPExport_HMapPoints_WritesOnePointPerTuple()
        Dim shp = ShpPath("hmap")
        ' One tuple per point. Going by the assertions below, its values map to X, Y, Z, PNR,
        ' KGNR, BLNAME, BLGROUP, CADLayer, DKM_IND, DKM_VHW, CODE and LCODE.
        Dim data As Object() = {New Object() {1.5, 2.5, 0.0, "P1", "12a", "BL", "GR", "Layer1", "I", "V", Nothing, "LC"}}

        Dim features = Export(Sub() Commands.SHPExport_HMapPoints(shp, data, False), shp)

        Dim atts = Assert.Single(features).Attributes
        Assert.Equal({1.5, 2.5}, {features(0).Geometry.Coordinate.X, features(0).Geometry.Coordinate.Y})
        ' "12a" is expected back as "12" in KGNR; the other text values come back unchanged.
        Assert.Equal({"P1", "12", "BL", "GR", "Layer1", "I", "V", "LC"}, {"PNR", "KGNR", "BLNAME", "BLGROUP", "CADLayer", "DKM_IND", "DKM_VHW", "LCODE"}.Select(Function(name) atts(name).ToString))
        ' The Nothing value for CODE leaves that field empty.
        Assert.Null(atts("CODE"))

        ' Nothing for the data writes nothing.
        Dim none = ShpPath("none")
        ' Export still answers the result box and asserts that it came, so the plug-in shows that
        ' box even when there is no data.
        Assert.Null(Export(Sub() Commands.SHPExport_HMapPoints(none, Nothing, False), none))
        Assert.False(IO.File.Exists(none))
    End Sub
End Class
