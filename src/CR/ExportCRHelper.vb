Namespace CR
''' <summary>
''' Fetches a Crystal layout stored in the company (RDOC.Template of one DocCode) through the DI
''' CompanyService's blob interface and writes it to a .rpt file in the temp folder.
''' </summary>
Public Class ExportCRHelper
    Private ReadOnly _company As SAPbobsCOM.Company

    Public Sub New(ByVal company As SAPbobsCOM.Company)
        _company = company
    End Sub

    ''' <summary>Returns the path of the written layout: the temp folder, the code and ".rpt".</summary>
    Public Function ExportReport(ByVal layoutCode As String) As String
        Dim service As SAPbobsCOM.CompanyService = _company.GetCompanyService()
        Dim blobParams As SAPbobsCOM.BlobParams = service.GetDataInterface(SAPbobsCOM.CompanyServiceDataInterfaces.csdiBlobParams)
        blobParams.Table = Utilities.STR_RDOC_TableName
        blobParams.Field = Utilities.STR_Blob_FieldName
        Dim keySegment As SAPbobsCOM.BlobTableKeySegment = blobParams.BlobTableKeySegments.Add()
        keySegment.Name = Utilities.STR_DocCode_KeySegmentName
        keySegment.Value = layoutCode

        Dim blob As SAPbobsCOM.Blob = service.GetBlob(blobParams)
        Dim fileName As String = Utilities.GetTempFolder() & layoutCode & Utilities.STR_RPTEXTENSION
        IO.File.WriteAllBytes(fileName, Convert.FromBase64String(blob.Content))
        Return fileName
    End Function
End Class
End Namespace
