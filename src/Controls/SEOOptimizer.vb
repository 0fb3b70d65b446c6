' Server control that collects SEO values during the page lifecycle and writes them into the page.
' OnInit stores the instance in HttpContext.Items, so other code in the same request can set
' properties through Current. OnPreRender then adds robots, canonical, description, keywords and
' Open Graph tags to Page.Header and sets the page title. Render emits only the structured data
' object as a JSON-LD script.
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

Namespace Controls
Public Class SEOOptimizer
    Inherits Control

#Region "Members"
    Private m_canonicalUrl As String
    Private m_metaDescription As String
    Private m_metaKeyWords As String
    Private m_title As String
    Private m_structuredDataObject As StructuredData.StructuredDataItem
    ''' <summary>
    ''' Created up front so OpenGraph never returns Nothing and callers can set its fields directly.
    ''' </summary>
    Private m_opengraph As New OpenGraphData
    Private m_dontIndex As Boolean = False
#End Region

#Region "public API"
    Public Property DontIndex As Boolean
        Get
            Return m_dontIndex
        End Get
        Set(ByVal value As Boolean)
            m_dontIndex = value
        End Set
    End Property

    Public Property CanonicalUrl As String
        Get
            Return m_canonicalUrl
        End Get
        Set(ByVal value As String)
            m_canonicalUrl = value
        End Set
    End Property
    Public ReadOnly Property OpenGraph As OpenGraphData
        Get
            Return Me.m_opengraph
        End Get
    End Property

#Region "Shared"
    ''' <summary>
    ''' Provides a reference to the current instance of the SEOOptimizer. 
    ''' </summary>
    ''' <returns>SEOOptimizer</returns>
    Public Shared ReadOnly Property Current As SEOOptimizer
        Get
            ' Returns Nothing until an SEOOptimizer has run OnInit in this request.
            Return DirectCast(HttpContext.Current.Items(GetType(SEOOptimizer)), SEOOptimizer)
        End Get
    End Property
#End Region

#End Region

#Region "Protected API"
    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        ' Keyed by the type, so a second instance in the same request replaces the first as
        ' Current.
        HttpContext.Current.Items(GetType(SEOOptimizer)) = Me
    End Sub
    ''' <summary>
    ''' Needs a server-side head, because Page.Header is Nothing without one. Values must be set
    ''' before this runs, since later changes are not written.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        'Add various metadata to the page if it has been provided
        If Me.DontIndex Then
            Dim robots As New HtmlMeta
            robots.Name = "robots"
            robots.Content = "noindex"
            Me.Page.Header.Controls.Add(robots)
        End If
        If Not String.IsNullOrEmpty(Me.m_canonicalUrl) Then
            ' The comparison uses the full request URL, including the query string, and ignores
            ' case. For example, a canonical of /news against a request for /news?page=2 differs,
            ' so the link is written.
            If Not String.Equals(Me.m_canonicalUrl, Me.Page.Request.Url.ToString, StringComparison.InvariantCultureIgnoreCase) Then
                'Only write this to the header is the current page is not the same as the canonical version
                Dim canonicalLink As New HtmlLink
                canonicalLink.Attributes.Add("rel", "canonical")
                canonicalLink.Href = Me.m_canonicalUrl
                Me.Page.Header.Controls.Add(canonicalLink)
            End If
        End If
        If Not String.IsNullOrEmpty(Me.Description) Then
            Dim descriptionsMeta As New HtmlMeta
            descriptionsMeta.Name = "description"
            descriptionsMeta.Content = Me.Description
            Me.Page.Header.Controls.Add(descriptionsMeta)
        End If

        If Not String.IsNullOrEmpty(Me.Keywords) Then
            Dim keywordsMeta As New HtmlMeta
            keywordsMeta.Name = "keywords"
            keywordsMeta.Content = Me.Keywords
            Me.Page.Header.Controls.Add(keywordsMeta)
        End If
        ' With the type left at Unknown, no og:* tags are written at all, even if an image or
        ' title is set.
        If Not Me.OpenGraph.Type = OpenGraphContentType.Unknown Then
            ' og:title is written if either title exists. OpenGraph.Title wins, and the page Title
            ' is the fallback.
            If Not String.IsNullOrEmpty(Me.OpenGraph.Title) Or Not String.IsNullOrEmpty(Me.Title) Then
                Dim ogtitle As New HtmlMeta
                ogtitle.Name = "og:title"

                If Not String.IsNullOrEmpty(Me.OpenGraph.Title) Then
                    ogtitle.Content = Me.OpenGraph.Title
                ElseIf Not String.IsNullOrEmpty(Me.Title) Then
                    ogtitle.Content = Me.Title
                End If
                Me.Page.Header.Controls.Add(ogtitle)
            End If

            Dim ogtype As New HtmlMeta
            ogtype.Name = "og:type"
            ' The enum member name, lowercased, becomes the og:type value.
            ogtype.Content = Me.OpenGraph.Type.ToString.ToLower
            Me.Page.Header.Controls.Add(ogtype)


            Dim ogUrl As New HtmlMeta
            ogUrl.Name = "og:url"
            ' og:url is always the actual request URL, not CanonicalUrl.
            ogUrl.Content = HttpContext.Current.Request.Url.ToString
            Me.Page.Header.Controls.Add(ogUrl)
            If Not String.IsNullOrEmpty(Me.OpenGraph.Image) Then
                Dim imgMeta As New HtmlMeta
                imgMeta.Name = "og:image"
                imgMeta.Content = Me.OpenGraph.Image
                Me.Page.Header.Controls.Add(imgMeta)
            End If
        End If
        ' Applied last, and only when non-empty, so an empty Title leaves the page's own title
        ' untouched.
        If Not String.IsNullOrEmpty(Me.Title) Then
            Page.Title = Me.Title
        End If
    End Sub

    ''' <summary>
    ''' Uses a default JsonSerializer, so only converters declared on the serialized types
    ''' themselves apply. HTML characters in strings are escaped, so no value can close the script.
    ''' </summary>
    Protected Overrides Sub Render(writer As HtmlTextWriter)
        'Render the structured data as a JSON object if applicable
        If Me.StructuredDataObject IsNot Nothing Then
            ' The StringWriter appends into the same StringBuilder, so the JSON lands between the
            ' opening and closing tags. MyBase.Render is not called, so child controls produce no
            ' output.
            Dim sb As New StringBuilder
            sb.Append("<script type=""application/ld+json"">")
            Dim sw As New System.IO.StringWriter(sb)
            Dim jsonWriter = New Newtonsoft.Json.JsonTextWriter(sw) With {.StringEscapeHandling = Newtonsoft.Json.StringEscapeHandling.EscapeHtml}
            Dim jser As New Newtonsoft.Json.JsonSerializer()
            jser.Serialize(jsonWriter, Me.StructuredDataObject)
            ' Flush pushes the buffered JSON into the builder before the closing tag is appended.
            jsonWriter.Flush()
            sb.Append("</script>")
            writer.Write(sb)
        End If
    End Sub
#End Region

#Region "Protected members"
    Public Property Keywords As String
        Get
            Return Me.m_metaKeyWords
        End Get
        Set(ByVal value As String)
            Me.m_metaKeyWords = value
        End Set
    End Property
    Public Property Title As String
        Get
            Return Me.m_title
        End Get
        Set(ByVal value As String)
            Me.m_title = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return Me.m_metaDescription
        End Get
        Set(ByVal value As String)
            Me.m_metaDescription = value
        End Set
    End Property
    Public Property StructuredDataObject As StructuredData.StructuredDataItem
        Get
            Return m_structuredDataObject
        End Get
        Set(ByVal value As StructuredData.StructuredDataItem)
            m_structuredDataObject = value
        End Set
    End Property
#End Region

End Class
End Namespace
