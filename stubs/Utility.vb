' Stand-in for the outside NorthernApex library's small utility helpers.
Namespace NorthernApex.Utility

    Public Module StringUtils

        Public Function IsEmptyString(ByVal value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function

        ''' <summary>
        ''' DBNull becomes Nothing; any other value is returned as it is.
        ''' </summary>
        Public Function MayBeDBNull(ByVal value As Object) As Object
            Return If(TypeOf value Is DBNull, Nothing, value)
        End Function

    End Module

    Public Class ArrayEx

        Public Shared Function GetSubset(Of T)(ByVal source As T(), ByVal start As Integer, ByVal count As Integer) As T()
            Dim subset(count - 1) As T
            Array.Copy(source, start, subset, 0, Math.Min(count, source.Length - start))
            Return subset
        End Function

    End Class

End Namespace
