' Stand-in for the maker's message library TORTERIO.TORTERIOTools.TORTERIOMessaging. It collects
' messages under rising IDs and shows those after a given ID together in one message box, and on
' the console.
Imports System.Windows.Forms

Namespace TORTERIO.TORTERIOTools
    Public Module TORTERIOMessaging
        <Flags>
        Public Enum MsgTypes
            Info = 1
            Warning = 2
            [Error] = 4
            All = Info Or Warning Or [Error]
        End Enum

        Private Class Message
            Public ID As Long
            Public Text As String
            Public Source As String
            Public Ex As Exception
            Public Type As MsgTypes
        End Class

        Private ReadOnly pMessages As New List(Of Message)

        Public Sub MessageAdd(text As String, source As String, Optional ex As Exception = Nothing, Optional type As MsgTypes = MsgTypes.Error, Optional showNow As Boolean = False, Optional owner As IWin32Window = Nothing)
            Dim id As Long = MessagesLastID(MsgTypes.All) + 1
            pMessages.Add(New Message With {.ID = id, .Text = text, .Source = source, .Ex = ex, .Type = type})
            If showNow Then MessagesShow(id - 1, type, owner)
        End Sub

        Public Function MessagesLastID(types As MsgTypes) As Long
            Return If(pMessages.LastOrDefault(Function(m) (m.Type And types) <> 0)?.ID, 0)
        End Function

        ''' <summary>True when an error message came after fromID. All includes the error type.</summary>
        Public Function MessagesErrOccured(fromID As Long) As Boolean
            Return pMessages.Exists(Function(m) m.ID > fromID AndAlso (m.Type And MsgTypes.Error) <> 0)
        End Function

        Public Sub MessagesShow(fromID As Long, types As MsgTypes, owner As IWin32Window)
            Dim texts = pMessages.Where(Function(m) m.ID > fromID AndAlso (m.Type And types) <> 0).
                Select(Function(m) m.Text & vbNewLine & "(" & m.Source & ")" & If(m.Ex Is Nothing, "", vbNewLine & m.Ex.Message)).ToList
            If texts.Count = 0 Then Return
            Console.WriteLine(String.Join(vbNewLine, texts))
            MessageBox.Show(owner, String.Join(vbNewLine & vbNewLine, texts), "Messages")
        End Sub
    End Module
End Namespace
