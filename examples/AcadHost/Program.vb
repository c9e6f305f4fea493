' Does AutoCAD's part in loading the plug-in, and no more: it loads the built assembly, calls
' Initialize on each class that implements IExtensionApplication, and reports a failed load.
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime

Module Program
    Function Main() As Integer
        Dim plugIn As Assembly = Assembly.LoadFrom(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOBraroLor.dll"))
        Dim result As Integer = 0
        For Each app As Type In plugIn.GetTypes.Where(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t))
            Try
                CType(Activator.CreateInstance(app), IExtensionApplication).Initialize()
                Console.WriteLine(app.FullName & " loaded.")
            Catch ex As System.Exception
                Console.WriteLine("Error loading " & app.FullName & ": " & ex.Message)
                result = 1
            End Try
        Next
        Return result
    End Function
End Module
