Imports Autodesk.AutoCAD.Runtime
Imports TORTERIO.BraroLor.BraroLorLoad
Imports Xunit

Public Class LoadTests
    <Fact>
    Public Sub Initialize_ShowsLicenceMessageAndThrows()
        Dim shown As New IO.StringWriter
        Console.SetOut(shown)
        ' The licence stub always refuses. Initialize then shows a message box that blocks until
        ' this reply closes it, and the box's text also goes to the captured console.
        Dim answered = Answer(("Messages", "", "Return"))
        Dim ex = Assert.Throws(Of System.Exception)(Sub() CType(New GisToolsInitialize, IExtensionApplication).Initialize())
        Assert.True(answered.Result)
        Assert.Equal("Error during activation of license 'BraroLor'", ex.Message)
        Assert.Contains("Please contact", shown.ToString)
    End Sub
End Class
