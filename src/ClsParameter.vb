Imports System.Xml

''' <summary>
''' The program's parameters, read by Loadparameters from an XML parameter file: the file named by
''' the first program argument, else JalveVan.xml in appPath.
''' </summary>
Public Class ClsParameter

    Public Watchdir As String
    Public DebugDir As String
    Public DebugMode As Boolean
    Public TimerInterval As String
    Public SqlTimeout As Integer
    Public CDMuter As String
    Public DefaultBetreuerID As String
    Public len_TXADZ As Integer
    Public ConnectionString_edoka As String

    Public Sub Loadparameters()
        Dim doc As New XmlDocument

        If args.Length > 1 Then
            doc.Load(args(1))
        Else
            doc.Load(appPath & "JalveVan.xml")
        End If

        Watchdir = ReadParameter(doc, "Watchdir")
        DebugDir = ReadParameter(doc, "DebugDir")
        DebugMode = CBool(ReadParameter(doc, "DebugMode"))
        TimerInterval = ReadParameter(doc, "TimerInterval")
        SqlTimeout = CInt(ReadParameter(doc, "SqlTimeout"))
        CDMuter = ReadParameter(doc, "CDMuter")
        DefaultBetreuerID = ReadParameter(doc, "DefaultBetreuerID")
        len_TXADZ = CInt(ReadParameter(doc, "len_TXADZ"))
        ConnectionString_edoka = ReadParameter(doc, "ConnectionString_edoka")
    End Sub

    Private Function ReadParameter(ByVal doc As XmlDocument, ByVal name As String) As String
        Return doc.SelectSingleNode("parameter/" & name).InnerText
    End Function

End Class
