''' <summary>
''' The program's own texts are kept hidden by id; this returns a neutral placeholder naming the id.
''' </summary>
Public Class ResourceStringLookup
    Public Shared Function GetString(ByVal id As Integer) As String
        Return "#" & id.ToString()
    End Function
End Class
