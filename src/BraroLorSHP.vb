' Asks the user for a shapefile path with a save dialog and deletes any existing file at the
' chosen path so it can be written anew. A cancelled dialog or a failed delete returns an empty
' string, which callers treat as a reason to stop.
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn

Public Class BraroLorSHP
    Public Shared Function getShpName(Optional preSelectedFileName As String = "") As String
        Dim result As String = ""
        Dim saveFileDialog1 As New SaveFileDialog
        With saveFileDialog1
            .AddExtension = True
            .CheckPathExists = True
            .OverwritePrompt = True
            .DefaultExt = "shp"
            .Filter = "Shape files (*.shp)|*.shp"
        End With


        ' A preselected name sets the dialog's starting folder when that folder exists. It sets
        ' the file name only when it is an existing file ending in .shp, compared
        ' case-insensitively.
        If preSelectedFileName.Trim.Length > 0 Then

            Dim tDir As String = My.Computer.FileSystem.GetFileInfo(preSelectedFileName).DirectoryName
            If My.Computer.FileSystem.DirectoryExists(tDir) Then
                saveFileDialog1.InitialDirectory = tDir
            End If


            If My.Computer.FileSystem.FileExists(preSelectedFileName) AndAlso preSelectedFileName.ToUpper.EndsWith(".SHP") Then
                Dim tFName As String = My.Computer.FileSystem.GetFileInfo(preSelectedFileName).Name
                saveFileDialog1.FileName = tFName
            End If
        End If

        Dim dr As DialogResult = saveFileDialog1.ShowDialog()
        If dr = DialogResult.OK Then
            result = saveFileDialog1.FileName
            ' The dialog's overwrite prompt has already asked the user, so an existing file is
            ' deleted now.
            If My.Computer.FileSystem.FileExists(result) Then
                Try
                    My.Computer.FileSystem.DeleteFile(result)

                Catch ex As Exception
                    MessageAdd("Could not delete file '" & result & "'.", "TORTERIO.BraroLor.BraroLorSHP.getShpName", ex, MsgTypes.All, False, Nothing)
                    result = ""
                End Try

                ' Checked again after deleting, so a file that is still there is reported and no
                ' path is returned.
                If My.Computer.FileSystem.FileExists(saveFileDialog1.FileName) Then
                    MessageAdd("Could not delete file '" & saveFileDialog1.FileName & "'.", "TORTERIO.BraroLor.BraroLorSHP.getShpName", Nothing, MsgTypes.All, False, Nothing)
                    result = ""
                End If
            End If
        End If

        Return result
    End Function
End Class
