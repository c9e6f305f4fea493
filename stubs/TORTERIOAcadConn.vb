' Stand-in for the maker's AutoCAD connection library TORTERIO.TORTERIOAcadConn. With nobody to
' pick objects, a selection writes its prompt to the command line and takes every entity of model
' space that passes its filter, as a user who answers ALL.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace TORTERIO.TORTERIOAcadConn
    Public Module TORTERIOAcConn
        Public ReadOnly Property AcadDocument_Current As Document
            Get
                Return Document.Active
            End Get
        End Property

        Public Function AcConnect() As Boolean
            Return AcadDocument_Current IsNot Nothing
        End Function

        Public Sub AcSendMessage(message As String, newLineBefore As Boolean, promptAfter As Boolean, newLineAfter As Boolean)
            AcadDocument_Current.WriteMessage(If(newLineBefore, vbLf, "") & message & If(newLineAfter, vbLf, ""))
            If promptAfter Then AcSendCommandPrompt()
        End Sub

        Public Sub AcSendCommandPrompt()
            AcadDocument_Current.WriteMessage(vbLf & "Command: ")
        End Sub
    End Module

    Public Module TORTERIOAcTools
        ''' <summary>Curves on the given layers, only closed ones where closedOnly is set.</summary>
        Public Function selectMultipleCurves(doc As Document, prompt As String, layerNames As String, modelSpaceOnly As Boolean, closedOnly As Boolean, optionA As Boolean, optionB As Boolean) As ObjectIdCollection
            Return selectAll(doc, prompt, layerNames, Function(ent) TypeOf ent Is Curve AndAlso (Not closedOnly OrElse CType(ent, Curve).Closed))
        End Function

        ''' <summary>Entities of the comma-separated DXF names (POINT, INSERT, ...) on the given layers.</summary>
        Public Function selectMultipleObjectsByDXFName(doc As Document, prompt As String, dxfNames As String, layerNames As String, modelSpaceOnly As Boolean) As ObjectIdCollection
            Dim names As String() = dxfNames.ToUpper.Split(","c)
            Return selectAll(doc, prompt, layerNames, Function(ent) names.Contains(ent.DxfName))
        End Function

        Public Function getBlockName(trans As Transaction, blockRef As BlockReference, effectiveName As Boolean) As String
            Return blockRef.Name
        End Function

        ''' <summary>Layer names are comma-separated, in any letter case; * takes every layer.</summary>
        Private Function selectAll(doc As Document, prompt As String, layerNames As String, passes As Func(Of Entity, Boolean)) As ObjectIdCollection
            doc.WriteMessage(vbLf & prompt & "ALL" & vbLf)
            Dim layers As String() = layerNames.ToUpper.Split(","c).Select(Function(s) s.Trim).ToArray
            Dim result As New ObjectIdCollection
            Using trans As Transaction = doc.Database.TransactionManager.StartTransaction
                For Each id As ObjectId In doc.Database.ModelSpace
                    Dim ent As Entity = trans.GetObject(id, OpenMode.ForRead)
                    If (layers.Contains("*") OrElse layers.Contains(ent.Layer.ToUpper)) AndAlso passes(ent) Then result.Add(id)
                Next
            End Using
            Return result
        End Function
    End Module
End Namespace
