' Stand-in for the Umbraco 7 host: the published-content cache, read from a file in the shape of
' Umbraco 7's XML cache (App_Data/umbraco.config). Each element with an isDoc attribute is a
' document named after its document type alias; its other child elements are its properties, and
' an editor attribute on a property names its property editor. Beside the documents, the root
' holds what that shape lacks: <domains><domain name="host:port" root="id"/></domains>,
' <templates><template id="id" path="~/x.master"/></templates>,
' <macros><macro alias="docTypeAlias" control="~/x.ascx or Namespace.Type, Assembly"/></macros>
' and <media>, whose items have the documents' shape.
Imports System.Globalization
Imports Umbraco.Core.Models
Imports Umbraco.Core.Models.PublishedContent

Namespace Umbraco.Web.PublishedCache

    Public Class PublishedContentCache
        Private ReadOnly m_documents As New Dictionary(Of Integer, IPublishedContent)
        Private ReadOnly m_media As New Dictionary(Of Integer, IPublishedContent)
        Private ReadOnly m_roots As New List(Of IPublishedContent)
        Private ReadOnly m_domains As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_templates As New Dictionary(Of Integer, String)
        Private ReadOnly m_macros As New Dictionary(Of String, String)

        Public Shared Function Load(fileName As String) As PublishedContentCache
            Dim cache As New PublishedContentCache
            Dim root As XElement = XElement.Load(fileName)
            For Each element In root.Elements()
                Select Case element.Name.LocalName
                    Case "domains"
                        For Each domain In element.Elements("domain")
                            cache.m_domains(domain.Attribute("name").Value) = CInt(domain.Attribute("root").Value)
                        Next
                    Case "templates"
                        For Each template In element.Elements("template")
                            cache.m_templates(CInt(template.Attribute("id").Value)) = template.Attribute("path").Value
                        Next
                    Case "macros"
                        For Each macro In element.Elements("macro")
                            cache.m_macros(macro.Attribute("alias").Value) = macro.Attribute("control").Value
                        Next
                    Case "media"
                        For Each item In element.Elements()
                            cache.Add(item, Nothing, cache.m_media)
                        Next
                    Case Else
                        If element.Attribute("isDoc") IsNot Nothing Then
                            cache.m_roots.Add(cache.Add(element, Nothing, cache.m_documents))
                        End If
                End Select
            Next
            Return cache
        End Function

        Private Function Add(element As XElement, parent As XmlPublishedContent, store As Dictionary(Of Integer, IPublishedContent)) As XmlPublishedContent
            Dim node As New XmlPublishedContent(element, parent, Me)
            store.Add(node.Id, node)
            For Each child In element.Elements().Where(Function(e) e.Attribute("isDoc") IsNot Nothing)
                node.AddChild(Add(child, node, store))
            Next
            Return node
        End Function

        Public ReadOnly Property Documents As IEnumerable(Of IPublishedContent)
            Get
                Return m_documents.Values
            End Get
        End Property

        Public ReadOnly Property Domains As Dictionary(Of String, Integer)
            Get
                Return m_domains
            End Get
        End Property

        Public ReadOnly Property Templates As Dictionary(Of Integer, String)
            Get
                Return m_templates
            End Get
        End Property

        Public ReadOnly Property Macros As Dictionary(Of String, String)
            Get
                Return m_macros
            End Get
        End Property

        Public Function GetById(id As Integer) As IPublishedContent
            Dim content As IPublishedContent = Nothing
            m_documents.TryGetValue(id, content)
            Return content
        End Function

        Public Function GetMediaById(id As Integer) As IPublishedContent
            Dim media As IPublishedContent = Nothing
            m_media.TryGetValue(id, media)
            Return media
        End Function

        ''' <summary>
        ''' "1050/about" is the page "about" under the node 1050; "/about" is the page "about" under
        ''' a top-level node, whose own name stays out of the path; "/" is the first top-level node.
        ''' </summary>
        Public Function GetByRoute(route As String) As IPublishedContent
            Dim slash As Integer = route.IndexOf("/"c)
            Dim segments As String() = route.Substring(slash + 1).Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim starts As IEnumerable(Of IPublishedContent) = m_roots
            If slash > 0 Then starts = {GetById(CInt(route.Substring(0, slash)))}
            For Each start In starts.Where(Function(s) s IsNot Nothing)
                Dim node As IPublishedContent = start
                For Each segment In segments
                    node = node.Children.FirstOrDefault(Function(c) String.Equals(DirectCast(c, XmlPublishedContent).UrlName, segment, StringComparison.OrdinalIgnoreCase))
                    If node Is Nothing Then Exit For
                Next
                If node IsNot Nothing Then Return node
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The first domain name bound to the top-level node above content, or Nothing.
        ''' </summary>
        Public Function GetDomainName(content As IPublishedContent) As String
            Dim root As IPublishedContent = content
            While root.Parent IsNot Nothing
                root = root.Parent
            End While
            Return m_domains.Where(Function(d) d.Value = root.Id).Select(Function(d) d.Key).FirstOrDefault()
        End Function
    End Class

    Public Class XmlPublishedContent
        Implements IPublishedContent

        Private ReadOnly m_element As XElement
        Private ReadOnly m_parent As XmlPublishedContent
        Private ReadOnly m_cache As PublishedContentCache
        Private ReadOnly m_children As New List(Of IPublishedContent)
        Private ReadOnly m_properties As New List(Of IPublishedProperty)
        Private ReadOnly m_contentType As PublishedContentType

        Friend Sub New(element As XElement, parent As XmlPublishedContent, cache As PublishedContentCache)
            m_element = element
            m_parent = parent
            m_cache = cache
            Dim editors As New Dictionary(Of String, String)
            For Each p In element.Elements().Where(Function(e) e.Attribute("isDoc") Is Nothing)
                Dim editor As String = CStr(p.Attribute("editor"))
                editors(p.Name.LocalName) = editor
                m_properties.Add(New XmlPublishedProperty(p.Name.LocalName, editor, p.Value, cache))
            Next
            m_contentType = New PublishedContentType(editors)
        End Sub

        Friend Sub AddChild(child As IPublishedContent)
            m_children.Add(child)
        End Sub

        Public ReadOnly Property Id As Integer Implements IPublishedContent.Id
            Get
                Return CInt(m_element.Attribute("id").Value)
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IPublishedContent.Name
            Get
                Return CStr(m_element.Attribute("nodeName"))
            End Get
        End Property

        Public ReadOnly Property UrlName As String
            Get
                ' When the element has no urlName, this stub only lowercases the name and turns
                ' spaces into dashes, so "About Us" gives "about-us". Umbraco's own URL segments
                ' also drop or replace other characters, so names with punctuation can route
                ' differently.
                Return If(CStr(m_element.Attribute("urlName")), Name.ToLowerInvariant().Replace(" ", "-"))
            End Get
        End Property

        Public ReadOnly Property DocumentTypeAlias As String Implements IPublishedContent.DocumentTypeAlias
            Get
                Return m_element.Name.LocalName
            End Get
        End Property

        Public ReadOnly Property TemplateId As Integer Implements IPublishedContent.TemplateId
            Get
                Return If(m_element.Attribute("template") Is Nothing, 0, CInt(m_element.Attribute("template").Value))
            End Get
        End Property

        Public ReadOnly Property UpdateDate As DateTime Implements IPublishedContent.UpdateDate
            Get
                Return If(m_element.Attribute("updateDate") Is Nothing, DateTime.MinValue, DateTime.Parse(m_element.Attribute("updateDate").Value, CultureInfo.InvariantCulture))
            End Get
        End Property

        ''' <summary>
        ''' The ids from the top, "-1,1050,1051".
        ''' </summary>
        Public ReadOnly Property Path As String Implements IPublishedContent.Path
            Get
                Return If(m_parent Is Nothing, "-1", m_parent.Path) & "," & Id
            End Get
        End Property

        ''' <summary>
        ''' A media item's file; a document's path below its top-level node, "/" for that node and
        ''' "/about/team/" below it.
        ''' </summary>
        Public ReadOnly Property Url As String Implements IPublishedContent.Url
            Get
                Dim file As IPublishedProperty = GetProperty("umbracoFile")
                If file IsNot Nothing Then
                    Dim stored As String = CStr(file.DataValue).Trim()
                    Return If(stored.StartsWith("{"), Newtonsoft.Json.Linq.JObject.Parse(stored).Value(Of String)("src"), stored)
                End If
                If m_parent Is Nothing Then Return "/"
                Return m_parent.Url & UrlName & "/"
            End Get
        End Property

        Public ReadOnly Property Parent As IPublishedContent Implements IPublishedContent.Parent
            Get
                Return m_parent
            End Get
        End Property

        Public ReadOnly Property Children As IEnumerable(Of IPublishedContent) Implements IPublishedContent.Children
            Get
                Return m_children
            End Get
        End Property

        Public ReadOnly Property Properties As ICollection(Of IPublishedProperty) Implements IPublishedContent.Properties
            Get
                Return m_properties
            End Get
        End Property

        Public ReadOnly Property ContentType As PublishedContentType Implements IPublishedContent.ContentType
            Get
                Return m_contentType
            End Get
        End Property

        Public Function GetProperty([alias] As String) As IPublishedProperty Implements IPublishedContent.GetProperty
            Return m_properties.FirstOrDefault(Function(p) p.PropertyTypeAlias = [alias])
        End Function
    End Class

    Public Class XmlPublishedProperty
        Implements IPublishedProperty

        Private ReadOnly m_alias As String
        Private ReadOnly m_editorAlias As String
        Private ReadOnly m_text As String
        Private ReadOnly m_cache As PublishedContentCache

        Friend Sub New([alias] As String, editorAlias As String, text As String, cache As PublishedContentCache)
            m_alias = [alias]
            m_editorAlias = editorAlias
            m_text = text
            m_cache = cache
        End Sub

        Public ReadOnly Property PropertyTypeAlias As String Implements IPublishedProperty.PropertyTypeAlias
            Get
                Return m_alias
            End Get
        End Property

        Public ReadOnly Property HasValue As Boolean Implements IPublishedProperty.HasValue
            Get
                Return Not String.IsNullOrWhiteSpace(m_text)
            End Get
        End Property

        Public ReadOnly Property DataValue As Object Implements IPublishedProperty.DataValue
            Get
                Return m_text
            End Get
        End Property

        ''' <summary>
        ''' A content picker gives the content it names; a media picker its media item, or a list of
        ''' them when it names several.
        ''' </summary>
        Public ReadOnly Property Value As Object Implements IPublishedProperty.Value
            Get
                ' Editors not listed here give their stored text unchanged; in Umbraco, value
                ' converters turn, for instance, a true/false editor's value into a Boolean and a
                ' rich text editor's into an HTML string.
                Select Case m_editorAlias
                    Case "Umbraco.ContentPickerAlias", "Umbraco.ContentPicker2"
                        Dim id As Integer
                        Return If(Integer.TryParse(m_text, id), m_cache.GetById(id), Nothing)
                    Case "Umbraco.MediaPicker", "Umbraco.MediaPicker2", "Umbraco.MultipleMediaPicker"
                        Dim media As New List(Of IPublishedContent)
                        For Each part In m_text.Split(","c)
                            Dim id As Integer
                            Dim item As IPublishedContent = If(Integer.TryParse(part, id), m_cache.GetMediaById(id), Nothing)
                            If item IsNot Nothing Then media.Add(item)
                        Next
                        ' This stub returns a list only when more than one id resolves to media. A
                        ' multiple media picker naming one item, or one whose other ids are
                        ' missing, therefore gives a single item; Umbraco's converter chooses by
                        ' whether the picker is set to allow several.
                        If media.Count > 1 Then Return media
                        Return media.FirstOrDefault()
                    Case Else
                        Return m_text
                End Select
            End Get
        End Property
    End Class

End Namespace
