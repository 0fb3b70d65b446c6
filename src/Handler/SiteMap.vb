' Writes a list of SiteMapItem entries as a sitemap urlset, with one url element per item.
' XmlSerializer emits the urlset root from the XmlRoot attribute and then calls WriteXml to fill
' in its content.
Imports System.Globalization
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Namespace Handler


    <XmlRoot(ElementName:="urlset")>
    Public Class SiteMap
        Implements IXmlSerializable


        Public Sub New()
            m_items = New List(Of SiteMapItem)
        End Sub


        Private m_items As List(Of SiteMapItem)
        ''' <summary>
        ''' WriteXml enumerates this list, so it must not be Nothing when the map is serialized.
        ''' </summary>
        Public Property Items() As List(Of SiteMapItem)
            Get
                Return m_items
            End Get
            Set(ByVal value As List(Of SiteMapItem))
                m_items = value
            End Set
        End Property


        Public Sub ReadXml(ByVal reader As XmlReader) Implements IXmlSerializable.ReadXml
            Throw New NotImplementedException()
        End Sub

        ''' <summary>
        ''' Every item gets a loc element, and the others appear only when set: lastmod as
        ''' yyyy-MM-dd, changefreq as the lowercased enum name such as weekly, and priority when
        ''' above zero.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As XmlWriter) Implements IXmlSerializable.WriteXml
            For Each i As SiteMapItem In m_items
                writer.WriteStartElement("url")
                writer.WriteElementString("loc", i.Location)
                If i.LastModified.HasValue Then
                    writer.WriteElementString("lastmod", i.LastModified.Value.ToString("yyyy-MM-dd"))
                End If
                If i.ChangeFrequency <> ChangeFrequency.Unknown Then
                    writer.WriteElementString("changefreq", i.ChangeFrequency.ToString().ToLower())
                End If
                If i.Priority > 0 Then
                    ' Invariant culture keeps the decimal point, so 0.8 never becomes 0,8 under a
                    ' culture that uses a comma.
                    writer.WriteElementString("priority", i.Priority.ToString(CultureInfo.InvariantCulture))
                End If
                writer.WriteEndElement()
            Next
        End Sub

        Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
            Return Nothing
        End Function

    End Class
End Namespace
