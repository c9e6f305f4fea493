' Registers an AutoCAD extension and defines commands that write AutoCAD entities to shapefiles.
' On load it checks the license, connects to AutoCAD and stores a base folder taken from the
' assembly's location. Each export first picks a target path, either from the save dialog in
' getShpName or from a given file name. It then gathers object ids from a selection, or takes
' supplied point data, fills a TORTERIOGisDataset of one geometry type with add, and writes it
' with save. Each member notes the last message id at entry, adds problems as messages, and at the
' end shows only the messages added since then.
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.BraroLor.BraroLorSHP


Public Class BraroLorLoad
    Private Const AppName As String = "BraroLor"

    Public Class GisToolsInitialize
        Implements Autodesk.AutoCAD.Runtime.IExtensionApplication
        ''' <summary>
        ''' Starts True so the registration check in Initialize runs. After that it holds the
        ''' check's result, which decides whether loading goes on and which exception is thrown.
        ''' </summary>
        Dim pIsRegistered As Boolean = True
        Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
            ' Message position at entry; MessagesErrOccured and MessagesShow below look only at
            ' messages added after it, so older messages do not fail this load.
            Dim MsgFrom As Long = MessagesLastID(MsgTypes.All)
            Dim vInfo As IO.FileInfo
            ' The assembly file's last write time, formatted as a yyyyMMdd string, is passed to
            ' the registration check together with the major version.
            vInfo = New System.IO.FileInfo _
                         (System.Reflection.Assembly.GetExecutingAssembly.Location)

            If pIsRegistered Then pIsRegistered = RegUpdate.Registration.Registration.TORTERIO_isregistered("TORTERIO_GisTools", "5700", My.Application.Info.Version.Major.ToString, vInfo.LastWriteTime.ToString("yyyyMMdd"), False, False) 'Registrierung überprüfen 
            If pIsRegistered Then
                If AcConnect() Then
                    ' Cuts at the last backslash three times to get the folder three levels above
                    ' the assembly file; e.g. C:\Apps\Tools\Plugin\bin\x.dll gives
                    ' C:\Apps\Tools\Plugin\bin, then C:\Apps\Tools\Plugin, then C:\Apps\Tools,
                    ' which is stored with a trailing backslash.
                    Dim tStr As String = System.Reflection.Assembly.GetExecutingAssembly.Location
                    Dim tStr2 As String = Left(tStr, tStr.LastIndexOf("\"))
                    Dim tStr3 As String = Left(tStr2, tStr2.LastIndexOf("\"))
                    Dim tStr4 As String = Left(tStr3, tStr3.LastIndexOf("\"))
                    My.Settings.TORTERIOAcadAppsPath = tStr4 & "\"

                    ' The loading notice is sent only if no error was recorded since entry.
                    If Not MessagesErrOccured(MsgFrom) Then
                        AcSendMessage("Loading BraroLor-Modules:", True, False, True)

                    End If
                Else
                    ' A failed connection only adds a message here; the check after the outer If
                    ' turns any recorded error into an exception.
                    MessageAdd("Could not initialize BraroLor (TORTERIOAcConn)", "TORTERIO.GisTools.BraroLorLoad.GisToolsInitialize.Initialize", Nothing, MsgTypes.All, False, Nothing)

                End If
            Else
                ' A failed license check is reported here, and the block below adds the
                ' license-specific exception.
                MessageAdd("Error during activation of license 'BraroLor'" & vbNewLine &
                           "Please contact Contoso Engineering Office (hotline@contoso.example)",
                           "License-Verification BraroLor", Nothing, MsgTypes.All, False, Nothing)
            End If

            ' Shows the collected messages first, then throws so loading stops. A failed license
            ' check gets its own exception text, and any other error gets the generic one.
            If MessagesErrOccured(MsgFrom) Then
                MessagesShow(MsgFrom, MsgTypes.All, Nothing)
                If Not pIsRegistered Then Throw New System.Exception("Error during activation of license 'BraroLor'")
                Throw New System.Exception("Error initializing 'BraroLor'")
            End If
        End Sub

        ''' <summary>
        ''' Nothing is released on unload.
        ''' </summary>
        Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate

        End Sub
    End Class

    Public Class Commands
        ''' <summary>
        ''' Passed to getShpName as the preselected file when no export name is given; getShpName
        ''' uses it only when it is non-empty.
        ''' </summary>
        Shared pPrevShpName01 As String = ""

        ''' <summary>
        ''' The flags keep the command out of paper space and the block editor, so the selection is
        ''' made in model space.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("BraroLor_ShpExportDiv1",
            Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace +
            Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub BraroLor_ShpExportDiv1()
            Dim MsgFrom As Long = MessagesLastID(MsgTypes.All)
            ' An empty result means the dialog was cancelled or an existing file could not be
            ' deleted. In that case nothing is selected or written, and the prompt is not
            ' restored.
            Dim vShpName As String = getShpName("")

            If vShpName.Trim.Length > 0 Then
                Dim vDoc As Autodesk.AutoCAD.ApplicationServices.Document = AcadDocument_Current
                ' The outer Finally restores the command prompt even when an exception other than
                ' an AutoCAD runtime exception escapes the inner Catch.
                Try
                    Try
                        Dim vSelection As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
                        ' Curves on any layer ("*"); the boolean options are handed unchanged to
                        ' selectMultipleCurves.
                        vSelection = selectMultipleCurves(vDoc, "Select Curves from Modelspace", "*", True, False, True, True)

                        Dim vShpDataset As New TORTERIOGisDataset(TORTERIOGisDataset.TORTERIOGisGeomTypes.Line)
                        ' When add returns False, the command reports an empty selection and saves
                        ' nothing.
                        If vShpDataset.add(vSelection) Then
                            MsgBox("SHP-dataset written: " & vShpDataset.save(vShpName, True).ToString)
                        Else
                            MsgBox("SHP-dataset ... no objects selected.")
                        End If
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        ' Only AutoCAD runtime exceptions are caught here; they become a message
                        ' that is shown at the end.
                        MessageAdd("Error writing TestShp '" & vShpName & "´'.", "TORTERIO.BraroLor.BraroLorLoad.Commands.TORTERIOGis_ShpExportDiv", Nothing, MsgTypes.All, False, Nothing)
                    End Try
                Finally
                    AcSendCommandPrompt()
                End Try
            Else
            End If

            'Finalize
            If MsgFrom < MessagesLastID(MsgTypes.All) Then MessagesShow(MsgFrom, MsgTypes.All, Nothing)

        End Sub

        ''' <summary>
        ''' Same flow as BraroLor_ShpExportDiv1, but it selects block references (DXF name INSERT)
        ''' on any layer and writes a point dataset.
        ''' </summary>
        <Autodesk.AutoCAD.Runtime.CommandMethod("BraroLor_ShpExportDiv2",
            Autodesk.AutoCAD.Runtime.CommandFlags.NoPaperSpace +
            Autodesk.AutoCAD.Runtime.CommandFlags.NoBlockEditor)>
        Public Shared Sub BraroLor_ShpExportDiv2()
            Dim MsgFrom As Long = MessagesLastID(MsgTypes.All)
            Dim vShpName As String = getShpName("")
            If vShpName.Trim.Length > 0 Then
                Dim vDoc As Autodesk.AutoCAD.ApplicationServices.Document = AcadDocument_Current
                Try
                    Try
                        Dim vSelection As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
                        vSelection = selectMultipleObjectsByDXFName(vDoc, "Select BlockReferences from Modelspace", "INSERT", "*", True)

                        Dim vShpDataset As New TORTERIOGisDataset(TORTERIOGisDataset.TORTERIOGisGeomTypes.Point)
                        If vShpDataset.add(vSelection) Then
                            MsgBox("SHP-dataset written: " & vShpDataset.save(vShpName, True).ToString)
                        Else
                            MsgBox("SHP-dataset ... no objects selected.")
                        End If
                    Catch ex As Autodesk.AutoCAD.Runtime.Exception
                        MessageAdd("Error writing TestShp '" & vShpName & "´'.", "TORTERIO.BraroLor.BraroLorLoad.Commands.TORTERIOGis_ShpExportDiv", Nothing, MsgTypes.All, False, Nothing)
                    End Try
                Finally
                    AcSendCommandPrompt()
                End Try
            Else
            End If

            'Finalize
            If MsgFrom < MessagesLastID(MsgTypes.All) Then MessagesShow(MsgFrom, MsgTypes.All, Nothing)
        End Sub

        ''' <summary>
        ''' Exports entities on the given layers as one geometry type. The Boolean result gates each
        ''' stage (target name, selection, writing), so a failure skips the later stages while the
        ''' prompt is still restored and messages are still shown.
        ''' </summary>
        Public Shared Sub SHPExport_byLayer(LayerNames As String, GeomType As TORTERIOGisDataset.TORTERIOGisGeomTypes, ExportFileName As String, ExportFileOverwrite As Boolean)
            Dim MsgFrom As Long = MessagesLastID(MsgTypes.All)
            Dim result As Boolean = True
            Dim vShpName As String = ""


            If result Then
                ' With no file name given, the save dialog asks for one; a cancelled dialog stops
                ' the export.
                If ExportFileName.Trim.Length = 0 Then
                    Dim tfName As String = getShpName(pPrevShpName01)
                    If tfName.Trim.Length > 0 Then
                        vShpName = tfName
                    Else
                        result = False
                    End If

                Else
                    ' With overwrite set, the file and any companion files sharing its base name
                    ' are removed. Without overwrite, an existing file is left alone and rejected
                    ' below.
                    If My.Computer.FileSystem.FileExists(ExportFileName) And ExportFileOverwrite Then
                        Try
                            My.Computer.FileSystem.DeleteFile(ExportFileName)
                            ' The base name is the path minus its last four characters, e.g.
                            ' D:\out\roads.shp gives D:\out\roads, and each companion extension is
                            ' appended to it.
                            Dim tFileStr As String = Left(ExportFileName, ExportFileName.Length - 4)
                            If My.Computer.FileSystem.FileExists(tFileStr & ".PRJ") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".PRJ")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".DBF") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".DBF")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".SHX") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".SHX")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".SBX") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".SBX")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".IDX") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".IDX")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".CPG") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".CPG")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".XML") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".XML")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".SHP.XML") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".SHP.XML")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".qix") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".qix")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".aih") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".aih")
                            End If
                            If My.Computer.FileSystem.FileExists(tFileStr & ".ain") Then
                                My.Computer.FileSystem.DeleteFile(tFileStr & ".ain")
                            End If

                        Catch ex As System.Exception
                            ' A failed delete stops the export; files already deleted stay
                            ' deleted.
                            MessageAdd("Could not delete file '" & ExportFileName & "'.", "TORTERIO.HMap.HMapShapeFunctions.SHPExport_byLayer", ex, MsgTypes.All, False, Nothing)
                            result = False
                        End Try

                    End If

                    ' Checked again after deleting, so an existing target is never written over.
                    ' This covers both overwrite being off and a delete that left the file in
                    ' place.
                    If My.Computer.FileSystem.FileExists(ExportFileName) Then
                        MessageAdd("Exportfile already exists '" & ExportFileName & "'.", "TORTERIO.HMap.HMapShapeFunctions.SHPExport_byLayer", Nothing, MsgTypes.All, False, Nothing)
                        result = False
                    Else
                        vShpName = ExportFileName
                    End If
                End If
            End If


            Dim vSelection As Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection = Nothing
            If result Then
                ' Point export accepts points, block references, texts and circles. Line and
                ' Polygon both select curves on the layers and differ only in the fifth
                ' selectMultipleCurves argument. Any other geometry type leaves the selection
                ' Nothing.
                Select Case GeomType
                    Case TORTERIOGisDataset.TORTERIOGisGeomTypes.Point
                        vSelection = selectMultipleObjectsByDXFName(AcadDocument_Current, "Punktobjekte zum Exportieren wählen: ", "POINT,INSERT,TEXT,CIRCLE", LayerNames, True)
                    Case TORTERIOGisDataset.TORTERIOGisGeomTypes.Line
                        vSelection = selectMultipleCurves(AcadDocument_Current, "Linienobjekte zum Exportieren wählen: ", LayerNames, True, False, False, True)
                    Case TORTERIOGisDataset.TORTERIOGisGeomTypes.Polygon
                        vSelection = selectMultipleCurves(AcadDocument_Current, "Polygonobjekte zum Exportieren wählen: ", LayerNames, True, True, False, True)
                End Select
                ' An empty selection, or an unhandled geometry type, ends the export before a
                ' dataset is built.
                result = (vSelection IsNot Nothing AndAlso vSelection.Count > 0)
            End If


            Dim vShpDataset As TORTERIOGisDataset = Nothing
            If result Then
                Try
                    vShpDataset = New TORTERIOGisDataset(GeomType)
                    ' When add returns False, the method reports no objects and saves nothing.
                    If vShpDataset.add(vSelection) Then
                        MsgBox("SHP-dataset written: " & vShpDataset.save(vShpName, True).ToString)
                    Else
                        MsgBox("SHP-dataset ... no objects selected.")
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MessageAdd("Error writing TestShp '" & vShpName & "´'.", "TORTERIO.BraroLor.BraroLorLoad.Commands.SHPExport_byLayer", ex, MsgTypes.All, False, Nothing)
                End Try

            End If

            ' Runs whatever the outcome, unlike the two commands above, which skip it when no file
            ' name was chosen.
            AcSendCommandPrompt()
            If MsgFrom < MessagesLastID(MsgTypes.All) Then MessagesShow(MsgFrom, MsgTypes.All, Nothing)
        End Sub


        ''' <summary>
        ''' Writes supplied point data as a point shapefile. The target name is resolved as in
        ''' SHPExport_byLayer, but overwrite deletes only the named file, not its companion files.
        ''' </summary>
        Public Shared Sub SHPExport_HMapPoints(ExportFileName As String, ByRef HMapPointData As Object(), ExportFileOverwrite As Boolean)
            Dim MsgFrom As Long = MessagesLastID(MsgTypes.All)
            Dim result As Boolean = True
            Dim vShpName As String = ""


            If result Then
                If ExportFileName.Trim.Length = 0 Then
                    Dim tfName As String = getShpName(pPrevShpName01)
                    If tfName.Trim.Length > 0 Then
                        vShpName = tfName
                    Else
                        result = False
                    End If

                Else
                    If My.Computer.FileSystem.FileExists(ExportFileName) And ExportFileOverwrite Then
                        Try
                            My.Computer.FileSystem.DeleteFile(ExportFileName)

                        Catch ex As System.Exception
                            MessageAdd("Could not delete file '" & ExportFileName & "'.", "TORTERIO.HMap.HMapShapeFunctions.SHPExport_byLayer", ex, MsgTypes.All, False, Nothing)
                            result = False
                        End Try

                    End If

                    If My.Computer.FileSystem.FileExists(ExportFileName) Then
                        MessageAdd("Exportfile already exists '" & ExportFileName & "'.", "TORTERIO.HMap.HMapShapeFunctions.SHPExport_byLayer", Nothing, MsgTypes.All, False, Nothing)
                        result = False
                    Else
                        vShpName = ExportFileName
                    End If
                End If
            End If

            Dim vShpDataset As TORTERIOGisDataset = Nothing
            If result Then
                Try
                    vShpDataset = New TORTERIOGisDataset(TORTERIOGisDataset.TORTERIOGisGeomTypes.Point)
                    ' HMapPointData is passed straight to add; when add returns False, the method
                    ' reports no objects.
                    If vShpDataset.add(HMapPointData) Then
                        MsgBox("SHP-dataset written: " & vShpDataset.save(vShpName, True).ToString)
                    Else
                        MsgBox("SHP-dataset ... no objects selected.")
                    End If
                Catch ex As Autodesk.AutoCAD.Runtime.Exception
                    MessageAdd("Error writing TestShp '" & vShpName & "´'.", "TORTERIO.BraroLor.BraroLorLoad.Commands.SHPExport_byLayer", ex, MsgTypes.All, False, Nothing)
                End Try

            End If

            AcSendCommandPrompt()
            If MsgFrom < MessagesLastID(MsgTypes.All) Then MessagesShow(MsgFrom, MsgTypes.All, Nothing)
        End Sub
    End Class
End Class
