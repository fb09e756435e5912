''' <summary>
''' Sets the connection string of the document database from the parameters and hands it to
''' conn_edoka.
''' </summary>
Public Class DB_Connection

    Public Sub New()
        sConnectionString_edoka = Params.ConnectionString_edoka
        conn_edoka.sConnectionString = sConnectionString_edoka
    End Sub

End Class
