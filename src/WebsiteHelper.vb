' Shared helpers that resolve the current site's content root from the request host, build
' absolute URLs and decide navigation visibility. They also look up cshtml templates registered
' through assembly attributes and find descendant content through the Examine external searcher.
' Most methods read HttpContext.Current, and the root and content lookups use
' UmbracoContext.Current, so they run inside a request. The template registry is built once per
' application from the referenced assemblies and kept in a shared cache, while the root node is
' cached per request in HttpContext.Items.
Imports Examine.SearchCriteria
Imports System.Configuration
Imports System.Reflection
Imports System.Web.Compilation
Imports System.Web
Imports Umbraco.Core
Imports Umbraco.Core.Models
Imports Umbraco.Web

Public Class WebsiteHelper


#Region " properties "

#Region " navigation "

    ''' <summary>
    ''' Document type aliases excluded from navigation, shared by the whole application and
    ''' consulted by VisibleInNavigation. Registering the same alias twice keeps one entry, and
    ''' matching is case-sensitive.
    ''' </summary>
    Private Shared m_nonNavigatableDocumentTypes As List(Of String) = New List(Of String)
    Public Shared Sub RegisterNonNavigatableDocumentType(documentTypeAlias As String)
        If Not m_nonNavigatableDocumentTypes.Contains(documentTypeAlias) Then
            m_nonNavigatableDocumentTypes.Add(documentTypeAlias)
        End If
    End Sub

    Public Shared Function IsNonNavigatableDocumentType(documentTypeAlias As String) As Boolean
        Return m_nonNavigatableDocumentTypes.Contains(documentTypeAlias)
    End Function

#End Region

#End Region

#Region " functions "

#Region " templates "

    ''' <summary>
    ''' Pairs a template's model type with its cshtml location, as returned by GetTemplates.
    ''' </summary>
    Public Class TemplateInfo

        Public Sub New(type As Type, location As String)
            m_type = type
            m_location = location
        End Sub


        Private m_location As String
        Public ReadOnly Property Location() As String
            Get
                Return m_location
            End Get
        End Property


        Private m_type As Type
        Public ReadOnly Property Type() As Type
            Get
                Return m_type
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Maps each lowercased group name to model types and their template locations; it is built
    ''' once per application and guarded by m_templatesLock.
    ''' </summary>
    Private Shared m_templates As Dictionary(Of String, Dictionary(Of Type, String))
    Private Shared m_templatesLock As New Object
    ''' <summary>
    ''' An empty or null group name yields a fresh empty dictionary without building the cache.
    ''' Otherwise the cache is built with double-checked locking, and the group's cached dictionary
    ''' itself is returned rather than a copy.
    ''' </summary>
    Private Shared Function GetTemplatesInternal(groupname As String) As Dictionary(Of Type, String)
        If String.IsNullOrEmpty(groupname) Then
            Return New Dictionary(Of Type, String)
        End If
        If m_templates Is Nothing Then
            SyncLock m_templatesLock
                If m_templates Is Nothing Then
                    ' Filled before it is published, so a thread that skips the lock never reads
                    ' it half-built.
                    Dim templates As New Dictionary(Of String, Dictionary(Of Type, String))
                    For Each assembly As Assembly In BuildManager.GetReferencedAssemblies
                        For Each attribute As CALRIBEX.Umbraco.Attribute.TemplateAttribute In assembly.GetCustomAttributes(Of CALRIBEX.Umbraco.Attribute.TemplateAttribute)
                            ' Lowercasing merges groups that differ only in case, so Layout and
                            ' layout share one dictionary.
                            Dim templateGroup As String = attribute.GroupName.ToLower
                            If Not templates.ContainsKey(templateGroup) Then
                                templates.Add(templateGroup, New Dictionary(Of Type, String))
                            End If
                            Dim groupTemplates As Dictionary(Of Type, String) = templates.Item(templateGroup)
                            ' The first attribute seen for a model type within a group wins, and
                            ' later duplicates are ignored.
                            If Not groupTemplates.ContainsKey(attribute.Type) Then
                                groupTemplates.Add(attribute.Type, attribute.Location)
                            End If
                        Next
                    Next
                    m_templates = templates
                End If
            End SyncLock
        End If

        Dim key As String = groupname.ToLower

        ' An unknown group gives an empty dictionary rather than Nothing.
        If m_templates.ContainsKey(key) Then
            Return m_templates(key)
        Else
            Return New Dictionary(Of Type, String)
        End If
    End Function

    ''' <summary>
    ''' An exact type match wins. Otherwise the location comes from the first registered type, in
    ''' dictionary order, for which type.Inherits holds, and Nothing is returned when none does. For
    ''' example, when only a template for a base model is registered, a derived model gets that base
    ''' template.
    ''' </summary>
    Public Shared Function GetTemplate(groupName As String, type As Type) As String
        Dim all As Dictionary(Of Type, String) = GetTemplatesInternal(groupName)
        If all.ContainsKey(type) Then
            Return all(type)
        Else
            Return (From i In all
                Where type.Inherits(i.Key)
                Select i.Value).FirstOrDefault
        End If
    End Function

    ''' <summary>
    ''' The projection is lazy and reads the cached dictionary only when it is enumerated.
    ''' </summary>
    Public Shared Function GetTemplates(groupName As String) As IEnumerable(Of TemplateInfo)
        Dim all As Dictionary(Of Type, String) = GetTemplatesInternal(groupName)
        Return (From i In all Select New TemplateInfo(i.Key, i.Value))
    End Function

    Public Shared Function HasTemplate(groupName As String, type As Type) As Boolean
        Return HasTemplate(groupName, type, False)
    End Function

    ''' <summary>
    ''' With exactMatch only the exact type counts; otherwise a registered type for which
    ''' type.Inherits holds also counts, matching what GetTemplate would resolve.
    ''' </summary>
    Public Shared Function HasTemplate(groupName As String, type As Type, exactMatch As Boolean) As Boolean
        Dim all As Dictionary(Of Type, String) = GetTemplatesInternal(groupName)
        If all Is Nothing Then
            Return False
        Else
            If all.ContainsKey(type) Then
                Return True
            ElseIf exactMatch = True Then
                Return False
            Else
                Return (From i In all
                    Where type.Inherits(i.Key)
                    Select i.Value).Count > 0
            End If
        End If
    End Function

#End Region

    Public Shared Function GetRootNode() As IPublishedContent
        Dim root As IPublishedContent = HttpContext.Current.Items("CALRIBEX_CONTENT_ROOT_NODE")
        If root Is Nothing Then
            ' lookup by authority
            root = GetRootNode(HttpContext.Current.Request.Url.Authority)
            If root Is Nothing Then
                ' lookup with trailing slash
                root = GetRootNode(HttpContext.Current.Request.Url.Authority + "/")
            End If
            ' GetBaseUrl always ends in a slash, so the Substring below drops exactly that slash.
            Dim baseUrl As String = WebsiteHelper.GetBaseUrl(HttpContext.Current)
            If root Is Nothing Then
                ' lookup without trailing slash
                root = GetRootNode(baseUrl.Substring(0, baseUrl.Length - 1))
            End If
            If root Is Nothing Then
                ' lookup with trailing slash
                root = GetRootNode(baseUrl)
            End If
            If Not root Is Nothing Then
                HttpContext.Current.Items("CALRIBEX_CONTENT_ROOT_NODE") = root
            End If
        End If
        Return root
    End Function

    ''' <summary>
    ''' Returns the content at the domain's root node, or Nothing when no domain has this exact
    ''' name.
    ''' </summary>
    Public Shared Function GetRootNode(domainName As String) As IPublishedContent
        Dim domain As Global.Umbraco.Core.Models.IDomain = Global.Umbraco.Core.ApplicationContext.Current.Services _
            .DomainService.GetByName(domainName)
        If Not domain Is Nothing Then
            Dim helper = New Global.Umbraco.Web.UmbracoHelper(Global.Umbraco.Web.UmbracoContext.Current)
            Return helper.TypedContent(domain.RootContentId)
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function IsExternalUrl(url As String) As Boolean
        If String.IsNullOrEmpty(url) Then
            Return False
        End If
        If Not url.StartsWith("http://") And Not url.StartsWith("https://") Then
            Return False
        End If
        Dim absoluteUrl As Uri = Nothing
        ' A malformed URL, such as one without a host, is not external.
        If Not Uri.TryCreate(url, UriKind.Absolute, absoluteUrl) Then Return False
        Return Not String.Equals(absoluteUrl.DnsSafeHost, HttpContext.Current.Request.Url.DnsSafeHost, StringComparison.InvariantCultureIgnoreCase)
    End Function

    ''' <summary>
    ''' Reads comma-separated document type aliases from the website types app setting and walks
    ''' from the root node up through its parents to the first node whose alias is listed. For a
    ''' setting of home, site each entry is trimmed, so both aliases match. Nothing comes back when
    ''' the setting is missing, there is no root, or no ancestor matches.
    ''' </summary>
    Public Shared Function GetWebsite() As IPublishedContent
        Dim websiteTypes As String = ConfigurationManager.AppSettings("CALRIBEX.Umbraco.WebsiteTypes")
        If String.IsNullOrEmpty(websiteTypes) Then
            Return Nothing
        End If
        Dim nodeTypeAliases As List(Of String) = websiteTypes.Split(","c) _
            .Where(Function(i) Not String.IsNullOrEmpty(i)) _
            .Select(Function(i) i.Trim) _
            .ToList
        Dim node As IPublishedContent = WebsiteHelper.GetRootNode
        While Not node Is Nothing AndAlso Not nodeTypeAliases.Contains(node.DocumentTypeAlias)
            node = node.Parent
        End While
        Return node
    End Function

    Private Shared Function GetBaseUrl(context As HttpContext) As String
        ' sets the base url depending on the current domain
        Dim scheme As String = context.Request.Url.Scheme
        Dim baseUrl As String = ""
        Dim uri As Uri = context.Request.Url
        If uri.IsDefaultPort Then
            baseUrl = String.Format("{0}://{1}{2}", scheme, uri.DnsSafeHost, HttpContext.Current.Request.ApplicationPath)
        Else
            baseUrl = String.Format("{0}://{1}:{2}{3}", scheme, uri.DnsSafeHost, uri.Port, HttpContext.Current.Request.ApplicationPath)
        End If
        If Not baseUrl.EndsWith("/") Then
            baseUrl = baseUrl & "/"
        End If
        Return baseUrl
    End Function

    ''' <summary>
    ''' A node is hidden when it is missing, has no template, has a registered non-navigatable
    ''' alias, or has a checked umbracoNaviHide field.
    ''' </summary>
    Public Shared Function VisibleInNavigation(node As IPublishedContent) As Boolean
        If node Is Nothing Then Return False
        If node.TemplateId = 0 Then Return False
        If m_nonNavigatableDocumentTypes.Contains(node.DocumentTypeAlias) Then Return False
        Return Not TemplateContext.Current.HasField(node, "umbracoNaviHide") OrElse Not TemplateContext.Current.IsChecked(node, "umbracoNaviHide")
    End Function

    ''' <summary>
    ''' Absolute http or https paths pass through unchanged. Otherwise one leading tilde and then
    ''' one leading slash are removed, and the rest is joined to the base URL. Both ~/news and /news
    ''' become the base URL followed by news, and Nothing or empty gives the base URL with its
    ''' trailing slash.
    ''' </summary>
    Public Shared Function ToAbsoluteUrl(relativePath As String) As String
        If relativePath = Nothing Then
            relativePath = String.Empty
        End If
        If (relativePath.StartsWith("http://") Or relativePath.StartsWith("https://")) Then
            Return relativePath
        End If
        If relativePath.StartsWith("~") Then
            relativePath = relativePath.Substring(1)
        End If
        If relativePath.StartsWith("/") Then
            relativePath = relativePath.Substring(1)
        End If
        Dim baseUrl As String = WebsiteHelper.GetBaseUrl(HttpContext.Current)
        If baseUrl.EndsWith("/") Then
            baseUrl = baseUrl.Substring(0, baseUrl.Length - 1)
        End If
        Return String.Format("{0}/{1}", baseUrl, relativePath)
    End Function

    ''' <summary>
    ''' Returns the site's base URL, ending in a slash.
    ''' </summary>
    Public Shared Function ToAbsoluteUrl() As String
        Return ToAbsoluteUrl(String.Empty)
    End Function

    ''' <summary>
    ''' Searches below the current request's root node; with no root an empty list comes back.
    ''' </summary>
    Public Shared Function GetContent(ParamArray documentType() As String) As IEnumerable(Of IPublishedContent)
        Return GetContent(WebsiteHelper.GetRootNode, documentType)
    End Function

    ''' <summary>
    ''' Queries the Examine ExternalSearcher for documents whose searchablePath contains the node id
    ''' between pipes and whose nodeTypeAlias is any of the given aliases. Each hit is then loaded
    ''' as published content in result order.
    ''' </summary>
    Public Shared Function GetContent(content As IPublishedContent, ParamArray documentType() As String) As IEnumerable(Of IPublishedContent)
        ' Without an Umbraco context or a node no search runs and an empty list is returned.
        If UmbracoContext.Current Is Nothing OrElse content Is Nothing Then Return New List(Of IPublishedContent)

        Dim helper As UmbracoHelper = New UmbracoHelper(UmbracoContext.Current)

        Dim providerExternal = Examine.ExamineManager.Instance.SearchProviderCollection("ExternalSearcher")
        Dim searchCriteriaExternal As IBooleanOperation = providerExternal.CreateSearchCriteria.Field("searchablePath", "|" & content.Id & "|").And.GroupedOr({"nodeTypeAlias"}, documentType)
        Dim searchResults As List(Of IPublishedContent) = New List(Of IPublishedContent)
        For Each searchResult As Examine.SearchResult In providerExternal.Search(searchCriteriaExternal.Compile)
            searchResults.Add(helper.TypedContent(searchResult.Id))
        Next
        Return searchResults

    End Function

#End Region

End Class
