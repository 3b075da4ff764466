''' <summary>
''' 打印模板[实体类]
''' </summary>
Public Class LabelEntity
    ''' <summary>
    ''' Plain get/set over m_LabelName with no validation, so Nothing or empty names are accepted.
    ''' </summary>
    Public Property LabelName() As String
        Get
            Return m_LabelName
        End Get
        Set(value As String)
            m_LabelName = value
        End Set
    End Property
    Private m_LabelName As String
    ''' <summary>
    ''' Nothing in this class links LabelPath or LabelVersion to LabelData; each is set
    ''' independently.
    ''' </summary>
    Public Property LabelPath() As String
        Get
            Return m_LabelPath
        End Get
        Set(value As String)
            m_LabelPath = value
        End Set
    End Property
    Private m_LabelPath As String
    Public Property LabelVersion() As String
        Get
            Return m_LabelVersion
        End Get
        Set(value As String)
            m_LabelVersion = value
        End Set
    End Property
    Private m_LabelVersion As String
    ''' <summary>
    ''' Stores only the reference; the report itself is loaded when the reportStimu is constructed,
    ''' not when assigned here.
    ''' </summary>
    Public Property LabelData() As reportStimu
        Get
            Return m_LabelData
        End Get
        Set(value As reportStimu)
            m_LabelData = value
        End Set
    End Property
    Private m_LabelData As reportStimu
End Class
