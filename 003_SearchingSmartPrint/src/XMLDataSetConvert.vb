' Converts between XML strings and DataSets in both directions: schema only, schema plus rows, and
' DataSet back to a UTF-16 string. Every method catches all exceptions and returns Nothing or an
' empty string, so callers must check the result instead of catching errors. The readers are built
' over a StringReader with XmlResolver cleared, so external resources referenced by the XML are
' not fetched.
Imports System.Data
Imports System.IO
Imports System.Xml
Imports System.Text

Public Class XMLDataSetConvert
    ''' <summary>
    ''' 把XML文件转化为DataSet,但只包含格式而不包括数据记录
    ''' </summary>
    ''' <param name="xmlData"></param>
    ''' <returns></returns>
    Public Shared Function ConvertXMLSchemaToDataSet(ByVal xmlData As String) As DataSet
        Dim stream As StringReader = Nothing
        Dim xmlReader As XmlTextReader = Nothing
        Try
            Dim xmlDs As New DataSet
            stream = New StringReader(xmlData)
            xmlReader = New XmlTextReader(stream)
            xmlReader.XmlResolver = Nothing
            ' Only the schema is loaded; data rows are ignored, so the tables come back empty.
            xmlDs.ReadXmlSchema(xmlReader)
            Return xmlDs
        Catch
            ' Any parse failure, including Nothing passed to StringReader, yields Nothing instead
            ' of an exception.
            Return Nothing
        Finally
            ' Closing the XmlTextReader also closes the StringReader beneath it.
            If xmlReader IsNot Nothing Then
                xmlReader.Close()
            End If
        End Try
    End Function
    ''' <summary>
    ''' 把XML数据转化为DATASET
    ''' </summary>
    ''' <param name="xmlData"></param>
    ''' <returns></returns>
    Public Shared Function ConvertXMLToDataSet(ByVal xmlData As String) As DataSet
        ' Nothing or empty input skips parsing and falls through to Nothing, whereas the schema
        ' method relies on its Catch.
        If Not String.IsNullOrEmpty(xmlData) Then
            Dim stream As StringReader = Nothing
            Dim xmlReader As XmlTextReader = Nothing
            Try
                Dim xmlDs As New DataSet
                stream = New StringReader(xmlData)
                xmlReader = New XmlTextReader(stream)
                xmlReader.XmlResolver = Nothing
                ' ReadXml loads rows as well as schema, inferring the schema when none is inline.
                xmlDs.ReadXml(xmlReader)
                Return xmlDs
            Catch
                Return Nothing
            Finally
                If xmlReader IsNot Nothing Then
                    xmlReader.Close()
                End If
            End Try
        End If
        ' Reached only for Nothing or empty input.
        Return Nothing
    End Function
    ''' <summary>
    ''' 把DataSet转化为XML字段
    ''' </summary>
    ''' <param name="xmlDS"></param>
    ''' <returns></returns>
    Public Shared Function ConvertDataSetToXML(ByVal xmlDS As DataSet) As String
        Dim stream As MemoryStream = Nothing
        Dim writer As XmlTextWriter = Nothing
        Try
            stream = New MemoryStream()
            ' No byte-order mark, so the returned string starts with the document itself.
            writer = New XmlTextWriter(stream, New UnicodeEncoding(False, False))
            ' A Nothing DataSet throws here and the method returns String.Empty.
            xmlDS.WriteXml(writer)

            ' UnicodeEncoding is UTF-16, two bytes per character, so a 10-character document
            ' gives 20 bytes, decoded below with UnicodeEncoding.
            Dim count As Integer = CInt(stream.Length)
            Dim arr As Byte() = New Byte(count - 1) {}
            stream.Seek(0, SeekOrigin.Begin)
            stream.Read(arr, 0, count)
            Dim utf As New UnicodeEncoding()
            ' Trim strips only leading and trailing whitespace from the decoded text.
            Return utf.GetString(arr).Trim()
        Catch
            ' Failure gives an empty string, not Nothing as the two read methods return.
            Return String.Empty
        Finally
            ' Closing the writer also closes the MemoryStream.
            If writer IsNot Nothing Then
                writer.Close()
            End If
        End Try
    End Function
End Class
