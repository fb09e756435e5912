' Holds process-wide state shared across modules: three database connection providers with their
' connection strings, loaded parameters, the working directory, the current document and row,
' error and warning counters, the logger and command-line arguments.
Option Strict On
Option Explicit On

Imports System.IO

Module Globals


    Public conn_edoka As New edokadb.clsConnectionProvider
    Public conn_journale As New edokadb.clsConnectionProvider
    Public conn_tgdata As New edokadb.clsConnectionProvider
    Public sConnectionString_edoka As String    ' Connectionstring für die Datenbank
    Public sConnectionString_journale As String    ' Connectionstring für die Datenbank
    Public sConnectionString_tgdata As String    ' Connectionstring für die Datenbank
    Public Params As New ClsParameter
    ''' <summary>
    ''' Ends with a backslash so file names can be appended directly.
    ''' </summary>
    Public appPath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"   ' Das Arbeitsverzeichnis
    Public Applikationsdaten As DataTable
    Public AppldataRow As Integer
    Public DokumentID As String
    Public ColdDokumentID As String
    Public KeyNr As Long
    Public oread As StreamReader
    Public Fehler As Integer = 0
    Public Warning As Integer = 0
    Public m_log As New Logger
    Public args() As String = Environment.GetCommandLineArgs()


End Module
