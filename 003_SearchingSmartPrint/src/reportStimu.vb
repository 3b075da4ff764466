' Wraps a Stimulsoft StiReport together with a version and a report name, loading the report once
' in the constructor from either a file path or a byte array. After construction everything is
' exposed read-only. Load failures are rethrown as a plain Exception whose message is the original
' message with a suffix appended.
Imports Stimulsoft.Report

Public Class reportStimu
    Private _curVersion As String = ""
    Private _reportName As String = ""

    ''' <summary>
    ''' Created with the field, so each constructor only loads into it.
    ''' </summary>
    Private _reportFile As New StiReport
    ''' <summary>
    '''Version
    ''' </summary>
    Public ReadOnly Property CurVersion As String
        Get
            Return _curVersion
        End Get
    End Property
    ''' <summary>
    ''' Stimulsoft Report
    ''' </summary>
    Public ReadOnly Property Report As StiReport
        Get
            Return _reportFile
        End Get
    End Property
    ''' <summary>
    ''' Stimulsoft Report Name(Not File Path)
    ''' </summary>
    Public ReadOnly Property ReportName As String
        Get
            Return _reportName
        End Get
    End Property
    ''' <summary>
    ''' Path
    ''' </summary>
    Public Sub New(version As String, rn As String, path As String)
        Try
            ' If Load throws, the constructor throws too, so the caller never receives a partly
            ' loaded object.
            _curVersion = version
            _reportName = rn
            _reportFile.Load(path)
        Catch ex As Exception
            ' Message "X" and path "a.mrt" give "XLoad File Fails：a.mrt", with no separator.
            Throw New Exception(ex.Message + "Load File Fails：" + path)
        End Try
    End Sub
    ''' <summary>
    ''' Bytes
    ''' </summary>
    Public Sub New(version As String, rn As String, bytes As Byte())
        Try
            _curVersion = version
            _reportName = rn
            _reportFile.Load(bytes)
        Catch ex As Exception
            Throw New Exception(ex.Message + "Load Bytes Fails")
        End Try
    End Sub

End Class
