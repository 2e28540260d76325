Imports NorthernApex

''' <summary>
''' Program-wide objects. A module, so the files that name Logger alone reach its default instance.
''' </summary>
Public Module Globals

    Public ReadOnly Logger As New Logger()

    ''' <summary>
    ''' The name of the CWS core endpoint that the settings hold.
    ''' </summary>
    Public ReadOnly Property SiteComms As String
        Get
            Return App.Configuration.CoreEndpointName
        End Get
    End Property

    Public Class CodeInfo
    End Class

End Module
