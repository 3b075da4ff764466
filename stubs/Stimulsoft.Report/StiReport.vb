Imports System.Drawing.Printing
Imports System.Text.RegularExpressions

Namespace Stimulsoft.Report
    ''' <summary>
    ''' Stand-in for Stimulsoft's StiReport with the members the print worker calls. A template is
    ''' a text file with {COLUMN} fields; Render makes one page per row of the registered
    ''' DataTables, and Print sends the pages to a printer through PrintDocument.
    ''' </summary>
    Public Class StiReport
        Implements IDisposable

        ' Mono's printing is not thread-safe: jobs from the printers' threads print one at a time.
        Private Shared ReadOnly PrintLock As New Object
        Private template As String = ""
        Private ReadOnly pages As New List(Of String)
        Public ReadOnly Property BusinessObjectsStore As New Dictionary(Of String, Object)

        Public Sub Load(ByVal path As String)
            template = IO.File.ReadAllText(path)
        End Sub

        Public Sub Load(ByVal bytes As Byte())
            template = Text.Encoding.UTF8.GetString(bytes)
        End Sub

        Public Function Clone() As StiReport
            Return New StiReport With {.template = template}
        End Function

        Public Sub RegBusinessObject(ByVal category As String, ByVal name As String, ByVal value As Object)
            BusinessObjectsStore(name) = value
        End Sub

        Public Sub Render(ByVal showProgress As Boolean)
            pages.Clear()
            For Each table As DataTable In BusinessObjectsStore.Values.OfType(Of DataTable)()
                For Each row As DataRow In table.Rows
                    pages.Add(Regex.Replace(template, "\{(\w+)\}", Function(m) If(table.Columns.Contains(m.Groups(1).Value), row(m.Groups(1).Value).ToString(), m.Value)))
                Next
            Next
        End Sub

        ''' <summary>
        ''' Prints the rendered pages, or the template itself when nothing was rendered, with the
        ''' settings' printer, copies and orientation.
        ''' </summary>
        Public Sub Print(ByVal showPrintDialog As Boolean, ByVal settings As PrinterSettings)
            Dim toPrint As List(Of String) = If(pages.Count > 0, pages, New List(Of String) From {template})
            Dim index As Integer = 0
            SyncLock PrintLock
                Using doc As New PrintDocument(), font As New Font(FontFamily.GenericMonospace, 10)
                    doc.PrinterSettings = settings
                    doc.DefaultPageSettings.Landscape = settings.DefaultPageSettings.Landscape
                    AddHandler doc.PrintPage, Sub(sender, e)
                                                  e.Graphics.DrawString(toPrint(index), font, Brushes.Black, e.MarginBounds)
                                                  index += 1
                                                  e.HasMorePages = index < toPrint.Count
                                              End Sub
                    doc.Print()
                End Using
            End SyncLock
        End Sub

        Public Sub ClearAllStates()
            pages.Clear()
        End Sub

        ''' <summary>
        ''' The stand-in keeps no image or report cache, so there is nothing to clear.
        ''' </summary>
        Public Shared Sub ClearImageCache()
        End Sub

        Public Shared Sub ClearReportCache()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
