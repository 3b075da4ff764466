Imports System.Xml

''' <summary>
''' Reads and writes the key/value settings of a config file (configuration/appSettings/add key
''' value). Changes stay in memory until SaveData writes the file; a missing file reads as empty.
''' </summary>
Public Class ConfigManager
    Private ReadOnly pPath As String
    Private ReadOnly pDoc As New XmlDocument

    Public Sub New(ByVal path As String)
        pPath = path
        If IO.File.Exists(path) Then
            pDoc.Load(path)
        Else
            pDoc.LoadXml("<configuration><appSettings /></configuration>")
        End If
    End Sub

    Private Function GetNode(ByVal key As String) As XmlElement
        Return pDoc.SelectSingleNode("/configuration/appSettings/add[@key='" & key & "']")
    End Function

    ''' <summary>
    ''' The stored text, or defaultValue when the key is not in the file.
    ''' </summary>
    Public Function GetValue(ByVal key As String, ByVal defaultValue As Object) As Object
        Dim node As XmlElement = GetNode(key)
        If node Is Nothing Then
            Return defaultValue
        End If
        Return node.GetAttribute("value")
    End Function

    Public Sub UpdateValue(ByVal key As String, ByVal value As Object)
        Dim node As XmlElement = GetNode(key)
        If node Is Nothing Then
            node = pDoc.CreateElement("add")
            node.SetAttribute("key", key)
            pDoc.SelectSingleNode("/configuration/appSettings").AppendChild(node)
        End If
        node.SetAttribute("value", CStr(value))
    End Sub

    Public Sub SaveData()
        pDoc.Save(pPath)
    End Sub
End Class
