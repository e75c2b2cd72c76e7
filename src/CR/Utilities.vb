' Shared constants name the report token braces, the .rpt extension, and the RDOC table's blob
' field and key segments; one helper returns the TEMP folder.
Namespace CR
Public Class Utilities
    Public Const STR_EMPTY = ""
    Public Const STR_B1RptTokenPrefix = "{"
    Public Const STR_B1RptTokenSuffix = "}"
    Public Const STR_REPORT_TYPE As String = "RCRI"
    Public Const STR_NODENAME As String = "node"
    Public Const STR_RPTEXTENSION As String = ".rpt"
    Public Const STR_RDOC_TableName As String = "RDOC"
    Public Const STR_Blob_FieldName As String = "Template"
    Public Const STR_DocCode_KeySegmentName As String = "DocCode"
    Public Const STR_LangCode_KeySegmentName As String = "LangCode"

    Public Shared Function GetTempFolder() As String

        Dim strTempFolder As String = System.Environment.GetEnvironmentVariable("TEMP")

        ' Unset or empty TEMP returns String.Empty rather than a path, so callers should check it
        ' before appending a file name.
        If String.IsNullOrEmpty(strTempFolder) Then
            Return String.Empty
        End If

        ' A trailing backslash lets callers append a file name directly, so C:\Temp becomes
        ' C:\Temp\.
        If Not strTempFolder.EndsWith("\") Then
            strTempFolder += "\"
        End If

        Return strTempFolder

    End Function


End Class
End Namespace
