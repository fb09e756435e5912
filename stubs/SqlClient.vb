' Stand-in for the members of System.Data.SqlClient that JalveVan calls. SQL Server cannot be had
' on these machines, so every call is handed on to PostgreSQL through Npgsql. The program's SQL
' stays as written; only what PostgreSQL lacks is translated: SELECT TOP n becomes LIMIT n, and
' string parameters go untyped so that PostgreSQL converts them to the column's type.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Npgsql
Imports NpgsqlTypes

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Implements IDisposable

        Friend ReadOnly Inner As New NpgsqlConnection

        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCommand
        Inherits NpgsqlCommand

        Private _connection As SqlConnection

        Public Shadows Property Connection As SqlConnection
            Get
                Return _connection
            End Get
            Set(value As SqlConnection)
                _connection = value
                MyBase.Connection = value.Inner
            End Set
        End Property

        Public Overrides Function ExecuteNonQuery() As Integer
            Translate()
            Return MyBase.ExecuteNonQuery()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Translate()
            Return MyBase.ExecuteDbDataReader(behavior)
        End Function

        Private Sub Translate()
            CommandText = Regex.Replace(CommandText, "^\s*SELECT\s+TOP\s+(\d+)\s+(.*)$", "SELECT $2 LIMIT $1", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            For Each p As NpgsqlParameter In Parameters
                If TypeOf p.Value Is String Then p.NpgsqlDbType = NpgsqlDbType.Unknown
            Next
        End Sub
    End Class

    Public Class SqlParameter
        Inherits NpgsqlParameter

        Public Sub New(parameterName As String, dbType As SqlDbType, size As Integer, direction As ParameterDirection, isNullable As Boolean, precision As Byte, scale As Byte, sourceColumn As String, sourceVersion As DataRowVersion, value As Object)
            ' The PostgreSQL type follows the value (a string goes untyped, see SqlCommand).
            MyBase.New(parameterName, value)
            Me.Size = size
            Me.Direction = direction
            Me.IsNullable = isNullable
            Me.Precision = precision
            Me.Scale = scale
            Me.SourceColumn = sourceColumn
            Me.SourceVersion = sourceVersion
        End Sub
    End Class

    Public Class SqlDataAdapter
        Implements IDisposable

        Friend ReadOnly Inner As New NpgsqlDataAdapter

        Public Sub New()
        End Sub

        Public Sub New(selectCommand As SqlCommand)
            Me.SelectCommand = selectCommand
        End Sub

        Public Sub New(selectCommandText As String, selectConnection As SqlConnection)
            Me.New(New SqlCommand With {.CommandText = selectCommandText, .Connection = selectConnection})
        End Sub

        Public Sub New(selectCommandText As String, selectConnectionString As String)
            Me.New(selectCommandText, New SqlConnection With {.ConnectionString = selectConnectionString})
        End Sub

        Public Property SelectCommand As SqlCommand
            Get
                Return CType(Inner.SelectCommand, SqlCommand)
            End Get
            Set(value As SqlCommand)
                Inner.SelectCommand = value
            End Set
        End Property

        Public Function Fill(dataSet As DataSet) As Integer
            Return Inner.Fill(dataSet)
        End Function

        Public Function Fill(dataSet As DataSet, srcTable As String) As Integer
            Return Inner.Fill(dataSet, srcTable)
        End Function

        Public Function Update(dataSet As DataSet, srcTable As String) As Integer
            Return Inner.Update(dataSet, srcTable)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCommandBuilder
        Private ReadOnly Inner As NpgsqlCommandBuilder

        Public Sub New(adapter As SqlDataAdapter)
            Inner = New NpgsqlCommandBuilder(adapter.Inner)
        End Sub
    End Class

End Namespace
