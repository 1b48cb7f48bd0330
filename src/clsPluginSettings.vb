Imports System.Xml.Serialization
''' <summary>
''' The plug-in's settings, stored by the host as XML and shown in its PropertyGrid; a new instance
''' holds the defaults.
''' </summary>
Public Class clsPluginSettings
    Public Property SortOrder As Byte
    Public Property Enabled As Boolean = True
    Public Property RemoveNonActiveItems As Boolean

    Public Shared Function DeserializeFromXML(XML As String) As clsPluginSettings
        Using oReader As New IO.StringReader(XML)
            Return CType(New XmlSerializer(GetType(clsPluginSettings)).Deserialize(oReader), clsPluginSettings)
        End Using
    End Function

    Public Function SerializeToXML() As String
        Using oWriter As New IO.StringWriter
            Call New XmlSerializer(GetType(clsPluginSettings)).Serialize(oWriter, Me)
            Return oWriter.ToString
        End Using
    End Function
End Class
