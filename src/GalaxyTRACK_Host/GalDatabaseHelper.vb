Namespace GalaxyTRACK_Host

    Public Module GalDatabaseHelper
        ''' <summary>
        ''' The connection comes back unopened; the caller opens it and disposes of it.
        ''' </summary>
        Public Function GetNewGalSqlConnection(ByVal ConnectionString As String) As SqlClient.SqlConnection
            Return New SqlClient.SqlConnection(ConnectionString)
        End Function
    End Module

End Namespace
