' Prints a Crystal Reports layout for one business object, or exports it to PDF. Each call gets a
' layout file name for the layout code from ExportCRHelper and loads that file into the shared
' ReportDocument. It points the first data source connection at the server given to the
' constructor and sets the document key and object type parameters. It then prints or writes the
' file and closes the document. Calls on one instance must run one at a time, because they all use
' the same document.
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Namespace CR
Public Class reportExporter
    ''' <summary>
    ''' Both methods reuse this single document. Each loads a layout into it at the start and closes
    ''' it at the end.
    ''' </summary>
    Dim _reportDocument As New ReportDocument
    ''' <summary>
    ''' When true, the connection uses integrated login and the stored user name and password are
    ''' not used.
    ''' </summary>
    Dim _serverTrusted As Boolean = True
    Dim _serverName As String = Nothing
    Dim _serverDb As String = Nothing
    Dim _serverUsername As String = Nothing
    Dim _serverPassword As String = Nothing

    Public Sub New(ByVal serverName As String, ByVal databaseName As String, ByVal trusted As Boolean, ByVal userName As String, ByVal password As String)
        _serverName = serverName
        _serverTrusted = trusted
        _serverDb = databaseName
        _serverUsername = userName
        _serverPassword = password
    End Sub

    Public Sub printDocument(ByVal layoutCode As String, _
                             ByVal objectType As SAPbobsCOM.BoObjectTypes, _
                             ByVal objectKey As String, _
                             Optional ByVal printerName As String = "")
        Dim helper As New ExportCRHelper(B1.com)
        Dim fileName As String = helper.ExportReport(layoutCode)

        _reportDocument.Load(fileName)
        If _serverTrusted Then
            ' Only the first data source connection is re-pointed to the configured server and
            ' database.
            _reportDocument.DataSourceConnections.Item(0).SetConnection(_serverName, _serverDb, True)
        Else
            _reportDocument.DataSourceConnections.Item(0).SetConnection(_serverName, _serverDb, _serverUsername, _serverPassword)
        End If

        _reportDocument.SetParameterValue("DocKey@", objectKey)
        ' The enum is passed as its integer value in text form, so a value of 13 is sent as "13".
        _reportDocument.SetParameterValue("ObjectId@", CType(objectType, Integer).ToString())
        Dim myPageMargins As PageMargins
        myPageMargins = _reportDocument.PrintOptions.PageMargins
        ' Crystal Reports margins are in twips (1440 per inch), so 350 is about a quarter inch on
        ' every side.
        myPageMargins.bottomMargin = 350
        myPageMargins.leftMargin = 350
        myPageMargins.rightMargin = 350
        myPageMargins.topMargin = 350

        _reportDocument.PrintOptions.ApplyPageMargins(myPageMargins)
        _reportDocument.PrintOptions.PrinterName = printerName
        ' Prints one copy, uncollated; a start and end page of 0 prints all pages.
        _reportDocument.PrintToPrinter(1, False, 0, 0)
        ' Closing frees the engine's job and its temporary copy of the layout; the next call loads again.
        _reportDocument.Close()
    End Sub

    Public Sub printDocumentToPdf(ByVal layoutCode As String, _
                                  ByVal objectType As SAPbobsCOM.BoObjectTypes, _
                                  ByVal objectKey As String, _
                                  ByVal fileName As String)
        Dim helper As New ExportCRHelper(B1.com)
        Dim sourceFileName As String = helper.ExportReport(layoutCode)

        _reportDocument.Load(sourceFileName)
        If _serverTrusted Then
            _reportDocument.DataSourceConnections.Item(0).SetConnection(_serverName, _serverDb, True)
        Else
            _reportDocument.DataSourceConnections.Item(0).SetConnection(_serverName, _serverDb, _serverUsername, _serverPassword)
        End If

        _reportDocument.SetParameterValue("DocKey@", objectKey)
        _reportDocument.SetParameterValue("ObjectId@", CType(objectType, Integer).ToString())

        ' Unlike printDocument, no page margins or printer name are set before the export.
        _reportDocument.ExportToDisk(ExportFormatType.PortableDocFormat, fileName)
        _reportDocument.Close()
    End Sub

End Class
End Namespace
