' Stand-in for Crystal Reports (test double): namespace CrystalDecisions.CrystalReports.Engine with
' ReportDocument (loads a layout file, keeps connection and parameters, exports a PDF that shows
' them, records print jobs in a text file), PrintOptions and the engine's exceptions.
Imports System.IO
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    ''' <summary>A report layout (.rpt) loaded from a file.</summary>
    Public Class ReportDocument
        Inherits System.ComponentModel.Component

        ''' <summary>Environment variable naming the file PrintToPrinter appends its jobs to.</summary>
        Friend Const PrintLogVariable As String = "CRYSTAL_PRINT_LOG"
        Private Shared ReadOnly PrintLogLock As New Object

        Private _fileName As String
        Private _layoutSize As Long
        Private ReadOnly _connections As New DataSourceConnections
        Private ReadOnly _parameters As New List(Of KeyValuePair(Of String, Object))
        Private ReadOnly _printOptions As New PrintOptions

        ''' <summary>Loads a layout; a report already loaded is closed first. The file must exist.</summary>
        Public Overridable Sub Load(filename As String)
            Close()
            If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then
                Throw New LoadSaveReportException("Load report failed.", New FileNotFoundException("Report file not found.", filename))
            End If
            _layoutSize = File.ReadAllBytes(filename).LongLength
            _fileName = Path.GetFullPath(filename)
            _connections.Add(New DataSourceConnection)
        End Sub

        Public Overridable ReadOnly Property IsLoaded As Boolean
            Get
                Return _fileName IsNot Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property DataSourceConnections As DataSourceConnections
            Get
                Return _connections
            End Get
        End Property

        Public Overridable ReadOnly Property PrintOptions As PrintOptions
            Get
                Return _printOptions
            End Get
        End Property

        ''' <summary>Sets the current value of a parameter field; a second call replaces the value.</summary>
        Public Overridable Sub SetParameterValue(name As String, val As Object)
            RequireLoaded()
            If String.IsNullOrEmpty(name) Then Throw New InvalidArgumentException("Invalid parameter field name.")
            Dim i = _parameters.FindIndex(Function(p) String.Equals(p.Key, name, StringComparison.OrdinalIgnoreCase))
            Dim entry = New KeyValuePair(Of String, Object)(name, val)
            If i >= 0 Then _parameters(i) = entry Else _parameters.Add(entry)
        End Sub

        ''' <summary>Exports the report; only PortableDocFormat is produced by this stand-in.</summary>
        Public Overridable Sub ExportToDisk(formatType As ExportFormatType, fileName As String)
            RequireLoaded()
            If formatType <> ExportFormatType.PortableDocFormat Then
                Throw New ExportException("Export format " & formatType.ToString() & " is not supported by the Crystal Reports stand-in.")
            End If
            If String.IsNullOrEmpty(fileName) Then Throw New ExportException("Invalid export file name.")
            Dim lines As New List(Of String) From {
                "Crystal Reports stand-in",
                "Layout: " & Path.GetFileName(_fileName) & " (" & _layoutSize & " bytes)",
                "Connection: " & String.Join("; ", ConnectionFields()),
                "Parameters:"}
            For Each p In _parameters
                lines.Add("  " & p.Key & " = " & ValueText(p.Value))
            Next
            Try
                File.WriteAllBytes(fileName, StandInPdf.OnePage(lines))
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
                Throw New ExportException("Error in File " & fileName & ": " & ex.Message, ex)
            End Try
        End Sub

        ''' <summary>"Prints" the report: appends one line describing the job to the file named by
        ''' CRYSTAL_PRINT_LOG, or else crystal-print-jobs.txt in the temp folder. The line is tab-separated
        ''' key=value fields: time, printer ("(default)" when no name is set), layout (file name), copies,
        ''' collated, pages ("all" or "first-last"), margins (left,top,right,bottom twips), server,
        ''' database, user ("trusted" for integrated security), then each parameter as name=value.</summary>
        Public Overridable Sub PrintToPrinter(nCopies As Integer, collated As Boolean, startPageN As Integer, endPageN As Integer)
            RequireLoaded()
            Dim printer = _printOptions.PrinterName
            Dim fields As New List(Of String) From {
                "time=" & DateTime.Now.ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture),
                "printer=" & If(String.IsNullOrEmpty(printer), "(default)", printer),
                "layout=" & Path.GetFileName(_fileName),
                "copies=" & nCopies,
                "collated=" & collated,
                "pages=" & If(startPageN = 0 AndAlso endPageN = 0, "all", startPageN & "-" & endPageN),
                "margins=" & _printOptions.PageMargins.ToString()}
            fields.AddRange(ConnectionFields())
            For Each p In _parameters
                fields.Add(p.Key & "=" & ValueText(p.Value))
            Next
            Dim line = String.Join(vbTab, fields.Select(Function(f) f.Replace(vbTab, " ").Replace(vbCr, " ").Replace(vbLf, " ")))
            SyncLock PrintLogLock
                File.AppendAllText(PrintLogPath(), line & Environment.NewLine)
            End SyncLock
        End Sub

        ''' <summary>The file PrintToPrinter appends to.</summary>
        Friend Shared Function PrintLogPath() As String
            Dim configured = Environment.GetEnvironmentVariable(PrintLogVariable)
            If Not String.IsNullOrEmpty(configured) Then Return configured
            Return Path.Combine(Path.GetTempPath(), "crystal-print-jobs.txt")
        End Function

        ''' <summary>Closes the report: layout, connection and parameters are forgotten.</summary>
        Public Overridable Sub Close()
            _fileName = Nothing
            _layoutSize = 0
            _connections.Clear()
            _parameters.Clear()
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then Close()
            MyBase.Dispose(disposing)
        End Sub

        Private Sub RequireLoaded()
            If _fileName Is Nothing Then Throw New LoadSaveReportException("Invalid report file path.")
        End Sub

        ''' <summary>Server, database and user of the layout's connection (see DataSourceConnection.Fields).</summary>
        Private Function ConnectionFields() As String()
            Return CType(_connections.Item(0), DataSourceConnection).Fields()
        End Function

        Private Shared Function ValueText(value As Object) As String
            If value Is Nothing Then Return ""
            If TypeOf value Is String Then Return CStr(value)
            If TypeOf value Is IEnumerable Then Return String.Join(", ", CType(value, IEnumerable).Cast(Of Object)().Select(AddressOf ValueText))
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>Printer and page settings of a report.</summary>
    Public Class PrintOptions
        Private _margins As New PageMargins(360, 360, 360, 360)

        ''' <summary>Printer to print to; empty means the default printer.</summary>
        Public Overridable Property PrinterName As String = ""

        ''' <summary>A copy of the margins; change it and pass it to ApplyPageMargins.</summary>
        Public Overridable ReadOnly Property PageMargins As PageMargins
            Get
                Return _margins
            End Get
        End Property

        Public Overridable Sub ApplyPageMargins(margins As PageMargins)
            _margins = margins
        End Sub
    End Class

    ''' <summary>Base of the engine's exceptions.</summary>
    Public Class EngineException
        Inherits ApplicationException

        Public Sub New(message As String, Optional innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>A report could not be loaded or saved.</summary>
    Public Class LoadSaveReportException
        Inherits EngineException

        Public Sub New(message As String, Optional innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>An export failed.</summary>
    Public Class ExportException
        Inherits EngineException

        Public Sub New(message As String, Optional innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class

    ''' <summary>An argument was not valid.</summary>
    Public Class InvalidArgumentException
        Inherits EngineException

        Public Sub New(message As String, Optional innerException As Exception = Nothing)
            MyBase.New(message, innerException)
        End Sub
    End Class

End Namespace
