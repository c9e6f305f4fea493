' Collects AutoCAD drawing entities or supplied point tuples into one DotSpatial feature set of a
' single geometry type, then writes it out with SaveAs. The constructor fixes the geometry type.
' Each add call first creates the attribute columns it needs through addDataColumn, which reduces
' names with createColumnName, and then appends features and fills their rows. The CAD overload
' reads every valid, non-erased object through one transaction and converts it with the
' TORTERIOGisGeom point or line helpers, chosen by the set's geometry type. Features build up
' across add calls until save writes them, and Dispose releases the set.
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.BraroLor.TORTERIOGisBase
Imports TORTERIO.TORTERIOTools
Imports DotSpatial.Data
Imports DotSpatial.Topology

Public Class TORTERIOGisDataset
    ''' <summary>
    ''' Holds both the geometries and their attribute DataTable. It is created once in
    ''' initGisDataSet, and its FeatureType is what GisGeomType reports, so after Dispose clears it
    ''' the property yields notDefined.
    ''' </summary>
    Private pFeatureSet As DotSpatial.Data.FeatureSet
    ''' <summary>
    ''' Column names keep only these ASCII letters, digits, underscore and dollar sign;
    ''' createColumnName drops every other character, including spaces, umlauts, hyphens and dots.
    ''' </summary>
    Private Const ColNameAllowedChars As String =
                    "abcdefghijklmnopqrstuvwxyz" & 'lowercase ATOZ
                    "ABCDEFGHIJKLMNOPQRSTUVWXYZ" & 'uppercase ATOZ
                    "0123456789_$"                'underscore / dollarsign
    ''' <summary>
    ''' createColumnName stops after this many kept characters, so "STREET_NAME_LONG" becomes
    ''' "STREET_NAM".
    ''' </summary>
    Private Const ColNameLengthMax As Integer = 10

    Public Enum TORTERIOGisGeomTypes
        Point
        Line
        Polygon
        ''' <summary>
        ''' notDefined has no matching FeatureType in initGisDataSet, so constructing with it leaves
        ''' the feature set Nothing and the instance uninitialized.
        ''' </summary>
        notDefined
    End Enum
    ''' <summary>
    ''' Each of these names is ten characters or fewer and uses only allowed characters, so
    ''' createColumnName returns it unchanged and the row indexers below find the column it created.
    ''' </summary>
    Private Const ColName_LAYER As String = "CADLayer"
    Private Const ColName_TEXT As String = "CADText"
    Private Const ColName_TEXTF As String = "CADTextF"
    Private Const ColName_BLNAME As String = "CADBlock"
    Private Const ColName_ROTATE As String = "CADRot"

    ''' <summary>
    ''' pIsInitialized gates addDataColumn and addDefaultAttributes, and pDefaultAttsCreated makes
    ''' the default layer column get added only once per instance.
    ''' </summary>
    Private pIsInitialized As Boolean = False
    Private pDefaultAttsCreated As Boolean = False

    Public Sub New(ByVal GisGeomType As TORTERIOGisGeomTypes)
        initGisDataSet(GisGeomType)
    End Sub
    ''' <summary>
    ''' The Finally clears the reference even when disposal throws, so a second call finds Nothing
    ''' and does nothing.
    ''' </summary>
    Public Sub Dispose()
        If pFeatureSet IsNot Nothing Then
            Try
                pFeatureSet.Dispose()
            Catch exAcad As Exception
                Debug.Print("")
            Finally
                pFeatureSet = Nothing
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Only the first successful call creates a set, and later calls return the cached flag. An
    ''' unmatched type or a failing constructor leaves pIsInitialized False, and New ignores the
    ''' returned value.
    ''' </summary>
    Private Function initGisDataSet(ByVal GisGeomType As TORTERIOGisGeomTypes) As Boolean
        If pIsInitialized = False Then
            Try
                If pFeatureSet Is Nothing Then
                    Select Case GisGeomType
                        Case TORTERIOGisGeomTypes.Point
                            pFeatureSet = New FeatureSet(FeatureType.Point)
                        Case TORTERIOGisGeomTypes.Line
                            pFeatureSet = New FeatureSet(FeatureType.Line)
                        Case TORTERIOGisGeomTypes.Polygon
                            pFeatureSet = New FeatureSet(FeatureType.Polygon)
                    End Select
                End If
                pIsInitialized = (pFeatureSet IsNot Nothing)
            Catch exAcad As Exception
                pIsInitialized = False
            End Try
        End If
        Return pIsInitialized
    End Function
    ''' <summary>
    ''' The value is derived from the live feature set rather than stored, so it reflects Dispose;
    ''' any other DotSpatial FeatureType maps to notDefined.
    ''' </summary>
    Public ReadOnly Property GisGeomType As TORTERIOGisGeomTypes
        Get
            GisGeomType = TORTERIOGisGeomTypes.notDefined
            If pFeatureSet IsNot Nothing Then
                Select Case pFeatureSet.FeatureType
                    Case FeatureType.Point
                        GisGeomType = TORTERIOGisGeomTypes.Point
                    Case FeatureType.Line
                        GisGeomType = TORTERIOGisGeomTypes.Line
                    Case FeatureType.Polygon
                        GisGeomType = TORTERIOGisGeomTypes.Polygon
                    Case Else
                        GisGeomType = TORTERIOGisGeomTypes.notDefined
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' Each element must be an Object array of at least twelve items. Indexes 0 to 2 are X, Y and
    ''' Z, and 3 to 11 fill PNR, KGNR, BLNAME, BLGROUP, the layer column, DKM_IND, DKM_VHW, CODE and
    ''' LCODE. A Nothing item leaves its cell unset, and the method returns False for a Nothing or
    ''' empty array.
    ''' </summary>
    Public Function add(ByRef HMapPoints As Object()) As Boolean
        add = False
        Try
            If HMapPoints IsNot Nothing Then
                If HMapPoints.GetUpperBound(0) >= 0 Then
                    ' addDataColumn skips names that already exist, so repeated calls add these
                    ' columns once and keep the rows of earlier features.
                    Call addDataColumn("PNR", GetType(String))
                    Call addDataColumn("KGNR", GetType(Integer))
                    Call addDataColumn("BLNAME", GetType(String))
                    Call addDataColumn("BLGROUP", GetType(String))
                    Call addDataColumn(ColName_LAYER, GetType(String))
                    Call addDataColumn("DKM_IND", GetType(String))
                    Call addDataColumn("DKM_VHW", GetType(String))
                    Call addDataColumn("CODE", GetType(String))
                    Call addDataColumn("LCODE", GetType(String))

                    ' Features are appended one at a time, so earlier tuples stay in the set if a
                    ' later one fails. Only AutoCAD runtime exceptions are caught below, so a
                    ' tuple shorter than twelve items or a failed conversion reaches the caller.
                    For Each pntTpl As Object() In HMapPoints
                        ' CDbl turns Nothing into 0, so a missing Z gives a point at height 0.
                        Dim pntC As Coordinate = New Coordinate(CDbl(pntTpl(0)), CDbl(pntTpl(1)), CDbl(pntTpl(2)))
                        Dim pnt As Feature = pFeatureSet.AddFeature(New Feature(pntC))
                        pnt.DataRow.BeginEdit()
                        If pntTpl(3) IsNot Nothing Then pnt.DataRow("PNR") = pntTpl(3)
                        ' Val reads the leading number of the text before CInt stores it in the
                        ' Integer column, so "12ab" gives 12 and "ab" gives 0.
                        If pntTpl(4) IsNot Nothing Then pnt.DataRow("KGNR") = CInt(Val(pntTpl(4)))
                        If pntTpl(5) IsNot Nothing Then pnt.DataRow("BLNAME") = pntTpl(5)
                        If pntTpl(6) IsNot Nothing Then pnt.DataRow("BLGROUP") = pntTpl(6)
                        If pntTpl(7) IsNot Nothing Then pnt.DataRow(ColName_LAYER) = pntTpl(7)
                        If pntTpl(8) IsNot Nothing Then pnt.DataRow("DKM_IND") = pntTpl(8)
                        If pntTpl(9) IsNot Nothing Then pnt.DataRow("DKM_VHW") = pntTpl(9)
                        If pntTpl(10) IsNot Nothing Then pnt.DataRow("CODE") = pntTpl(10)
                        If pntTpl(11) IsNot Nothing Then pnt.DataRow("LCODE") = pntTpl(11)
                        pnt.DataRow.EndEdit()
                    Next pntTpl
                    add = True
                End If
            End If
        Catch exAcad As Autodesk.AutoCAD.Runtime.Exception
            TORTERIOMessaging.MessageAdd("Error transferring HMap point-data to GIS-dataset.",
                                  "TORTERIO.BraroLor.TORTERIOGisDataset.add",
                                  exAcad)
            add = False
        End Try
    End Function
    ''' <summary>
    ''' All ids are read on the database of the first id. Invalid or erased ids, and entities that
    ''' do not fit the set's geometry type, are skipped without notice, and True is returned once
    ''' the loop finishes.
    ''' </summary>
    Public Function add(ByRef AcadObjIDs As ObjectIdCollection) As Boolean
        add = False
        If AcadObjIDs IsNot Nothing Then
            If AcadObjIDs.Count > 0 Then
                Dim acadDB As Database = Nothing
                Dim acadTrans As Transaction = Nothing
                Try
                    ' Creates the layer column before the first feature so that every row written
                    ' below can set it.
                    Call addDefaultAttributes()
                    acadDB = AcadObjIDs(0).Database
                    ' Objects are opened only for read, and the transaction is disposed in Finally
                    ' without Commit, which ends it without changing the drawing.
                    acadTrans = acadDB.TransactionManager.StartTransaction
                    For Each acadObjID As ObjectId In AcadObjIDs
                        If acadObjID.IsValid = True AndAlso
                           acadObjID.IsErased = False Then
                            Dim rawEnt As DBObject = acadTrans.GetObject(acadObjID, OpenMode.ForRead)

                            ' GisGeomType is re-read from the feature set for each object, and it
                            ' decides which entity types are converted at all.
                            Select Case GisGeomType
                                Case TORTERIOGisGeomTypes.Point

                                    If TypeOf rawEnt Is DBPoint Then
                                        Dim dbPt As Autodesk.AutoCAD.DatabaseServices.DBPoint = rawEnt
                                        Dim dsTopoPt As TORTERIOGisGeomPoint = TORTERIOGisGeomPoint.fromAcadEnt(dbPt)
                                        Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                                    New Feature(dsTopoPt.asDSTopoPoint))
                                        dsGisFeature.DataRow.BeginEdit()
                                        dsGisFeature.DataRow(ColName_LAYER) = dbPt.Layer
                                        dsGisFeature.DataRow.EndEdit()
                                    ElseIf TypeOf rawEnt Is Autodesk.AutoCAD.DatabaseServices.Circle Then
                                        Dim dbCir As Autodesk.AutoCAD.DatabaseServices.Circle = rawEnt
                                        Dim dsTopoPt As TORTERIOGisGeomPoint = TORTERIOGisGeomPoint.fromAcadEnt(dbCir)
                                        Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                        New Feature(dsTopoPt.asDSTopoPoint))
                                        dsGisFeature.DataRow.BeginEdit()
                                        dsGisFeature.DataRow(ColName_LAYER) = dbCir.Layer
                                        dsGisFeature.DataRow.EndEdit()
                                    ElseIf TypeOf rawEnt Is BlockReference Then
                                        Dim dbBlR As BlockReference = rawEnt
                                        ' Block attributes become string columns named by their
                                        ' reduced tags, so blocks with different attribute sets
                                        ' widen the table for all features, and rows without a
                                        ' given tag keep that cell empty.
                                        If dbBlR.AttributeCollection IsNot Nothing AndAlso
                                           dbBlR.AttributeCollection.Count > 0 Then
                                            'first read all atts and then create columns
                                            For Each AttRefID As ObjectId In dbBlR.AttributeCollection
                                                If AttRefID.IsValid = True AndAlso
                                                   AttRefID.IsErased = False Then
                                                    Dim attRef As AttributeReference = acadTrans.GetObject(AttRefID, OpenMode.ForRead)
                                                    Call addDataColumn(attRef.Tag, GetType(String))
                                                End If
                                            Next AttRefID
                                        End If
                                        ' These two columns appear only once a block is met, so a
                                        ' point set built only from points and circles has no
                                        ' block-name or rotation column.
                                        addDataColumn(ColName_BLNAME, GetType(String))
                                        addDataColumn(ColName_ROTATE, GetType(Double))
                                        Dim dsTopoPt As TORTERIOGisGeomPoint = TORTERIOGisGeomPoint.fromAcadEnt(dbBlR)
                                        Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                        New Feature(dsTopoPt.asDSTopoPoint))
                                        dsGisFeature.DataRow.BeginEdit()
                                        dsGisFeature.DataRow(ColName_LAYER) = dbBlR.Layer
                                        dsGisFeature.DataRow(ColName_BLNAME) = getBlockName(acadTrans, dbBlR, True)
                                        ' Block rotation is held in radians and stored here in
                                        ' degrees, so 1.5708 becomes about 90.
                                        dsGisFeature.DataRow(ColName_ROTATE) = dbBlR.Rotation / Math.PI * 180
                                        If dbBlR.AttributeCollection IsNot Nothing AndAlso
                                   dbBlR.AttributeCollection.Count > 0 Then
                                            For Each AttRefID As ObjectId In dbBlR.AttributeCollection
                                                If AttRefID.IsValid = True AndAlso
                                           AttRefID.IsErased = False Then
                                                    Dim attRef As AttributeReference = acadTrans.GetObject(AttRefID, OpenMode.ForRead)
                                                    ' This is the same reduction addDataColumn applies,
                                                    ' so the key matches the created column. Tags that
                                                    ' reduce to the same name share one column, and the
                                                    ' later attribute overwrites the earlier value in
                                                    ' this row. A tag without allowed characters has no
                                                    ' column, so its value is not written.
                                                    Dim attColName As String = createColumnName(attRef.Tag)
                                                    If attColName.Length > 0 Then
                                                        dsGisFeature.DataRow(attColName) = attRef.TextString
                                                    End If
                                                End If
                                            Next AttRefID
                                        End If
                                        dsGisFeature.DataRow.EndEdit()
                                    ElseIf TypeOf rawEnt Is DBText Then
                                        Dim dbText As DBText = rawEnt
                                        ' Text that is empty or only whitespace produces no
                                        ' feature, and the text column is created on the first
                                        ' non-empty text.
                                        If dbText.TextString.Trim.Length > 0 Then
                                            Call addDataColumn(ColName_TEXT, GetType(String))
                                            Dim dsTopoPt As TORTERIOGisGeomPoint = TORTERIOGisGeomPoint.fromAcadEnt(dbText)
                                            Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                                        New Feature(dsTopoPt.asDSTopoPoint))
                                            dsGisFeature.DataRow.BeginEdit()
                                            ' Only the text is written for DBText and MText
                                            ' features; the layer cell is not set in these rows.
                                            dsGisFeature.DataRow(ColName_TEXT) = dbText.TextString
                                            dsGisFeature.DataRow.EndEdit()
                                        End If
                                    ElseIf TypeOf rawEnt Is MText Then
                                        Dim dbText As MText = rawEnt
                                        If dbText.Contents.Trim.Length > 0 Then
                                            Call addDataColumn(ColName_TEXT, GetType(String))
                                            Call addDataColumn(ColName_TEXTF, GetType(String))
                                            Dim dsTopoPt As TORTERIOGisGeomPoint = TORTERIOGisGeomPoint.fromAcadEnt(dbText)
                                            Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                                        New Feature(dsTopoPt.asDSTopoPoint))
                                            dsGisFeature.DataRow.BeginEdit()
                                            dsGisFeature.DataRow(ColName_TEXT) = dbText.Contents
                                            ' ContentsRTF is looked up by reflection on the
                                            ' runtime type, and when it is absent the
                                            ' formatted-text cell stays empty.
                                            Dim objType As Type = rawEnt.GetType
                                            Dim objProp As PropertyInfo = objType.GetProperty("ContentsRTF")
                                            If objProp IsNot Nothing Then
                                                dsGisFeature.DataRow(ColName_TEXTF) =
                                                                        objProp.GetValue(rawEnt).ToString
                                            Else
                                            End If
                                            dsGisFeature.DataRow.EndEdit()
                                        End If
                                    End If
                                Case TORTERIOGisGeomTypes.Line
                                    ' Any curve entity is accepted here and handed to
                                    ' TORTERIOGisGeomLine.fromAcadEnt.
                                    If TypeOf rawEnt Is Curve Then
                                        Dim dbCurve As Curve = rawEnt
                                        ' The line geometry comes from TORTERIOGisGeomLine, and
                                        ' only the entity's layer is stored as an attribute.
                                        Dim dsTopoLn As TORTERIOGisGeomLine = TORTERIOGisGeomLine.fromAcadEnt(dbCurve)
                                        Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                        New Feature(dsTopoLn.asDSTopoLine))
                                        dsGisFeature.DataRow.BeginEdit()
                                        dsGisFeature.DataRow(ColName_LAYER) = dbCurve.Layer
                                        dsGisFeature.DataRow.EndEdit()
                                    End If
                                Case TORTERIOGisGeomTypes.Polygon
                                    ' The same curve conversion as for lines is used, and its
                                    ' coordinate sequence becomes the polygon's outer ring with no
                                    ' holes.
                                    If TypeOf rawEnt Is Curve Then
                                        Dim dbCurve As Curve = rawEnt
                                        Dim dsTopoLn As TORTERIOGisGeomLine = TORTERIOGisGeomLine.fromAcadEnt(dbCurve)
                                        Dim dsGisFeature As Feature = pFeatureSet.AddFeature(
                                                        New Feature(New Polygon(dsTopoLn.asDSTopoLine.Coordinates)))
                                        dsGisFeature.DataRow.BeginEdit()
                                        dsGisFeature.DataRow(ColName_LAYER) = dbCurve.Layer
                                        dsGisFeature.DataRow.EndEdit()
                                    End If
                                ' For notDefined nothing is added, yet the loop continues and the
                                ' method still returns True.
                                Case Else

                            End Select
                        End If
                    Next acadObjID
                    ' True means the loop ended without an exception, not that any feature was
                    ' added.
                    add = True
                Catch exAcad As Exception
                    TORTERIOMessaging.MessageAdd("Error transferring CAD-geometry to GIS-dataset.",
                                          "TORTERIO.BraroLor.TORTERIOGisDataset.add",
                                          exAcad)
                    add = False
                Finally
                    If acadTrans IsNot Nothing Then
                        acadTrans.Dispose()
                        acadTrans = Nothing
                    End If
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Writes every feature collected so far. The set stays in memory, so more add calls and
    ''' another save can follow.
    ''' </summary>
    Public Function save(ByVal FileName As String, ByVal Overwrite As Boolean) As Boolean
        save = False
        Try
            ' Only AutoCAD runtime exceptions are caught here. Any other, such as the one after
            ' Dispose has cleared the feature set, reaches the caller.
            pFeatureSet.SaveAs(FileName, Overwrite)
            save = True
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Error saving the SHP-dataset to '" &
                                  FileName & "'",
                                  "TORTERIO.BraroLor.TORTERIOGisDataset.save",
                                  ex)
            save = False
        End Try
    End Function

    ''' <summary>
    ''' For each of the three geometry types the only default column is the layer column. An
    ''' uninitialized set or notDefined leaves the flag False, so a later call tries again.
    ''' </summary>
    Private Function addDefaultAttributes() As Boolean
        If pDefaultAttsCreated = False Then
            If pIsInitialized = True Then
                Select Case GisGeomType
                    Case TORTERIOGisGeomTypes.Point
                        addDataColumn(ColName_LAYER, GetType(String))
                        pDefaultAttsCreated = True
                    Case TORTERIOGisGeomTypes.Line
                        addDataColumn(ColName_LAYER, GetType(String))
                        pDefaultAttsCreated = True
                    Case TORTERIOGisGeomTypes.Polygon
                        addDataColumn(ColName_LAYER, GetType(String))
                        pDefaultAttsCreated = True
                    Case Else
                        pDefaultAttsCreated = False
                End Select
            End If
        End If
        Return pDefaultAttsCreated
    End Function
    ''' <summary>
    ''' Returns True when a column with the reduced name exists afterwards, whether it was added now
    ''' or earlier. An existing column keeps its first type, so a later call with another type
    ''' changes nothing. A name that reduces to "" adds nothing and returns False, as does an
    ''' uninitialized set.
    ''' </summary>
    Private Function addDataColumn(ByVal AttName As String, ByVal AttType As Type) As Boolean
        addDataColumn = False
        If pIsInitialized = True Then
            Dim ColName As String = createColumnName(AttName)
            If ColName.Trim.Length > 0 Then
                If pFeatureSet.DataTable.Columns.Contains(ColName) = False Then
                    pFeatureSet.DataTable.Columns.Add(ColName, AttType)
                End If
            Else
                Debug.Print("invalid columnname")
            End If
            addDataColumn = pFeatureSet.DataTable.Columns.Contains(ColName)

        End If
    End Function
    ''' <summary>
    ''' Characters are filtered first and the length capped after, so "Höhe-Nr.1" becomes "HheNr1".
    ''' Different tags can collapse to one name, as "ROOM-NO" and "ROOM NO" both give "ROOMNO".
    ''' </summary>
    Private Function createColumnName(ByVal AttName As String) As String
        createColumnName = ""
        Dim iCount As Integer = 0
        For Each cTmp As Char In AttName
            If ColNameAllowedChars.Contains(cTmp) = True Then
                createColumnName &= cTmp
                iCount += 1
            End If
            ' The check follows the append, so exactly ten characters are kept before the loop
            ' exits.
            If iCount >= ColNameLengthMax Then Exit For
        Next
    End Function

End Class
