' Stand-in for the maker's licence check RegUpdate.Registration. It always refuses: no key,
' setting, date or flag gets past it.
Namespace RegUpdate.Registration
    Public Class Registration
        Public Shared Function TORTERIO_isregistered(product As String, productCode As String, version As String, fileDate As String, flagA As Boolean, flagB As Boolean) As Boolean
            Return False
        End Function
    End Class
End Namespace
