Imports System.IO
Imports IXLAREN

''' <summary>J59: a document's Crystal layout, stored in the company, printed and exported to PDF.</summary>
Public Class ReportTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test: it connects with
    ''' the library's SQL connection opened and adds the K59L layout row only when no row with that
    ''' DocCode exists. Running it many times therefore never duplicates the row.
    ''' </summary>
    Public Sub New()
        TestData.Connect()
        TestData.Insert("Insert Into RDOC (DocCode, DocName, Template) Select N'K59L', N'K59 Layout', N'<report name=""K59""/>' Where Not Exists (Select 1 From RDOC Where DocCode = N'K59L')")
    End Sub

    <Fact>
    Public Sub J59_printing_sends_the_stored_layout_with_the_documents_key_to_the_printer()
        ' The log is deleted first so the later reads see only this job's output. Without this,
        ' entries left by earlier runs could satisfy the Contains checks.
        Dim printLog = Path.Combine(Path.GetTempPath(), "crystal-print-jobs.txt")
        If File.Exists(printLog) Then File.Delete(printLog)
        ' False marks the connection as not trusted, so the user and password are passed, and the
        ' log is expected to name user=sa.
        Dim exporter As New Global.IXLAREN.B1.CR.reportExporter("127.0.0.1,14330", "SBODEMO", False, "sa", "secret")
        exporter.printDocument("K59L", SAPbobsCOM.BoObjectTypes.oOrders, "42", "Office")

        Dim job = File.ReadAllText(printLog)
        Assert.Contains("printer=Office", job)
        Assert.Contains("layout=K59L.rpt", job)
        Assert.Contains("DocKey@=42", job)
        ' The ObjectId parameter carries the object type's numeric value, 17 for oOrders.
        Assert.Contains("ObjectId@=17", job)
        Assert.Contains("user=sa", job)
        ' The constructor adds no K59X row, so this print is expected to fail with "No matching
        ' records". This call also leaves out the printer argument.
        Assert.Contains("No matching records", ItemTests.Fails(Sub() exporter.printDocument("K59X", SAPbobsCOM.BoObjectTypes.oOrders, "42")))
    End Sub

    <Fact>
    Public Sub J59_a_trusted_export_writes_a_pdf_of_the_layout_and_its_parameters()
        Dim pdf = Path.Combine(Path.GetTempPath(), "K59.pdf")
        ' True with Nothing for both credentials selects a trusted connection, which the PDF text
        ' is expected to mention.
        Dim exporter As New Global.IXLAREN.B1.CR.reportExporter("127.0.0.1,14330", "SBODEMO", True, Nothing, Nothing)
        exporter.printDocumentToPdf("K59L", SAPbobsCOM.BoObjectTypes.oInvoices, "7", pdf)

        Dim text = File.ReadAllText(pdf)
        Assert.StartsWith("%PDF", text)
        Assert.Contains("K59L.rpt", text)
        Assert.Contains("trusted", text)
        Assert.Contains("DocKey@ = 7", text)
        ' oInvoices gives 13 here. The PDF spaces its parameters as "name = value", unlike the
        ' print log's "name=value".
        Assert.Contains("ObjectId@ = 13", text)
    End Sub
End Class
