' Stand-in for edokadb.clsConnectionProvider, the maker's connection library: one connection to
' the document database, opened and closed on request.
Imports System.Data.SqlClient

Namespace Global.edokadb

    Public Class clsConnectionProvider

        Public ReadOnly scoDBConnection As New SqlConnection

        Public Property sConnectionString As String
            Get
                Return scoDBConnection.ConnectionString
            End Get
            Set(value As String)
                scoDBConnection.ConnectionString = value
            End Set
        End Property

        Public Sub OpenConnection()
            scoDBConnection.Open()
        End Sub

        Public Sub CloseConnection(commitPendingTransaction As Boolean)
            scoDBConnection.Close()
        End Sub

    End Class

End Namespace
