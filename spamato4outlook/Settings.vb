Imports System.IO
Imports System.Xml
''' <summary>
''' The add-in's own settings, kept as key and text pairs in its config file
''' (Configuration.ADDONCONFIG_NAME, xml data). The keys are Configuration's KEY_ constants.
''' </summary>
Public Class Settings
    Private values As New Hashtable
    Private lockObject As New Object

    ''' <summary>Loads the config file at path when it exists.</summary>
    Public Sub New(ByVal path As String)
        If Not File.Exists(path) Then Return
        Dim doc As New XmlDocument
        doc.Load(path)
        For Each entry As XmlElement In doc.DocumentElement.GetElementsByTagName("entry")
            values(entry.GetAttribute("key")) = entry.InnerText
        Next
    End Sub

    ''' <summary>The stored text, or Nothing.</summary>
    Public Function GetValue(ByVal key As String) As String
        SyncLock lockObject
            Return CType(values(key), String)
        End SyncLock
    End Function

    ''' <summary>Stores the value as its text; an enum as its number.</summary>
    Public Sub SetValue(ByVal key As String, ByVal value As Object)
        SyncLock lockObject
            values(key) = CStr(value)
        End SyncLock
    End Sub

    Public Sub WriteToFile(ByVal path As String)
        Dim folder As String = IO.Path.GetDirectoryName(path.Replace("\", IO.Path.DirectorySeparatorChar))
        If folder <> "" Then Directory.CreateDirectory(folder)
        Dim xmlSettings As New XmlWriterSettings
        xmlSettings.Indent = True
        Using writer As XmlWriter = XmlWriter.Create(path, xmlSettings)
            writer.WriteStartElement("settings")
            SyncLock lockObject
                For Each key As String In values.Keys
                    writer.WriteStartElement("entry")
                    writer.WriteAttributeString("key", key)
                    writer.WriteString(CStr(values(key)))
                    writer.WriteEndElement()
                Next
            End SyncLock
            writer.WriteEndElement()
        End Using
    End Sub
End Class
