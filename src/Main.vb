Namespace Global.IXLAREN

    ''' <summary>
    ''' General helpers shared by the library: T-SQL escaping, ISO dates, number parsing, joining
    ''' lists, XML tags and features, files and HTTP.
    ''' </summary>
    Public Module Main
        ''' <summary>Date format whose text SQL Server reads the same in every language.</summary>
        Public Const ISODateFormat As String = "yyyyMMdd"

        ''' <summary>Doubles single quotes, for text placed inside N'...'. Nothing stays Nothing.</summary>
        <Runtime.CompilerServices.Extension()>
        Public Function TSQL_Escape(ByVal text As String) As String
            If text Is Nothing Then Return Nothing
            Return text.Replace("'", "''")
        End Function

        Public Function IsISODate(ByVal text As String) As Boolean
            Dim d As Date
            Return text IsNot Nothing AndAlso Date.TryParseExact(text.Trim, New String() {ISODateFormat, "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
        End Function

        ''' <summary>Reads "yyyyMMdd" (or "yyyy-MM-dd"); an empty text gives Date.MinValue.</summary>
        Public Function ISODate2Date(ByVal text As String) As Date
            If String.IsNullOrEmpty(text) OrElse text.Trim = "" Then Return Date.MinValue
            Return Date.ParseExact(text.Trim, New String() {ISODateFormat, "yyyy-MM-dd"}, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
        End Function

        ''' <summary>Parses an integer; the message of a failure names what the value was.</summary>
        Public Function str2int(ByVal text As String, ByVal context As String, Optional ByVal defaultValue As Object = Nothing) As Integer
            Dim value As Integer
            If Integer.TryParse(text, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, value) Then Return value
            If defaultValue IsNot Nothing Then Return CInt(defaultValue)
            Throw New FormatException(String.Format("'{0}' is not a whole number ({1})", text, context))
        End Function

        ''' <summary>Parses a number with a point as decimal separator; failures name what the value was.</summary>
        Public Function str2double(ByVal text As String, ByVal context As String, Optional ByVal defaultValue As Object = Nothing) As Double
            Dim value As Double
            If Double.TryParse(text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, value) Then Return value
            If defaultValue IsNot Nothing Then Return CDbl(defaultValue)
            Throw New FormatException(String.Format("'{0}' is not a number ({1})", text, context))
        End Function

        ''' <summary>Joins the items' texts with the separator, each between prefix and suffix.</summary>
        Public Function Unsplit(ByVal items As IEnumerable, ByVal separator As String, Optional ByVal prefix As String = Nothing, Optional ByVal suffix As String = Nothing) As String
            Dim parts As New List(Of String)
            For Each item As Object In items
                parts.Add(prefix & Convert.ToString(item, Globalization.CultureInfo.InvariantCulture) & suffix)
            Next
            Return String.Join(separator, parts)
        End Function

        ''' <summary>Replaces in the text every tag (a key of tags) by its value.</summary>
        Public Sub Process_Tags(ByRef text As String, ByVal tags As MyHash)
            For Each key As Object In tags.Keys
                text = text.Replace(CStr(key), CStr(tags(key)))
            Next
        End Sub

        ''' <summary>
        ''' Removes under node every element whose "feature" attribute names a feature that is not
        ''' in featuresToKeep. Elements without the attribute stay; Nothing keeps everything.
        ''' </summary>
        Public Sub removeFeaturesFromXML(ByVal document As Xml.XmlDocument, ByVal node As Xml.XmlNode, ByVal featuresToKeep As String())
            If featuresToKeep Is Nothing Then Return
            For Each element As Xml.XmlElement In node.SelectNodes(".//*[@feature]")
                If Array.IndexOf(featuresToKeep, element.GetAttribute("feature")) < 0 AndAlso element.ParentNode IsNot Nothing Then
                    element.ParentNode.RemoveChild(element)
                End If
            Next
        End Sub

        ''' <summary>Replaces a "*" in the file name by the first number that names no file yet.</summary>
        Public Function getRealFileNameFromWildCardFileName(ByVal fileName As String) As String
            If Not fileName.Contains("*") Then Return fileName
            Dim counter As Integer = 1
            While IO.File.Exists(fileName.Replace("*", CStr(counter)))
                counter += 1
            End While
            Return fileName.Replace("*", CStr(counter))
        End Function

        ''' <summary>Opens the file with the program the system associates with it (on Unix xdg-open, given the path as Mono's MONO_IOMAP reads it).</summary>
        Public Sub Open_File(ByVal fileName As String)
            If Environment.OSVersion.Platform = PlatformID.Unix Then
                Process.Start(New ProcessStartInfo("xdg-open") With {.UseShellExecute = False, .Arguments = """" & fileName.Replace("\"c, "/"c) & """"})
            Else
                Process.Start(New ProcessStartInfo(fileName) With {.UseShellExecute = True})
            End If
        End Sub

        ''' <summary>Posts form data and returns the answer's body.</summary>
        Public Function HTTP_POST(ByVal url As String, ByVal postData As String) As String
            Using client As New Net.WebClient
                client.Headers(Net.HttpRequestHeader.ContentType) = "application/x-www-form-urlencoded"
                Return client.UploadString(url, postData)
            End Using
        End Function
    End Module

    ''' <summary>A Hashtable whose Update adds the key or replaces its value.</summary>
    Public Class MyHash
        Inherits Hashtable

        Public Sub Update(ByVal key As Object, ByVal value As Object)
            Me(key) = value
        End Sub
    End Class

    Public Class stringList
        Inherits List(Of String)
    End Class

End Namespace
