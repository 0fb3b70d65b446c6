#Region "Imports"
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Umbraco.Core.Models
Imports Umbraco.Web.UI.Controls

#End Region

Namespace Controls

#Region "Base classes"

''' <summary>
''' Umbraco user control that renders one content node. The node arrives through SetNode; until then
''' the context is an empty one created with the control.
''' </summary>
Public Class PageElement
    Inherits UmbracoUserControl
    Implements IPageElement

#Region "Members"
    ''' <summary>
    ''' Member containing context for the node to be templated.
    ''' </summary>
    ''' <remarks></remarks>
    Private m_templateContext As New TemplateContext

#End Region

#Region "Public API"

    ''' <summary>
    ''' Retrieves the context for the node that should be handled
    ''' </summary>
    ''' <value>TemplateContext</value>
    ''' <returns>TemplateContext for node</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TemplateContext As TemplateContext
        Get
            Return m_templateContext
        End Get
    End Property

    ''' <summary>
    ''' Zero based index of current node in sequence where node originated from
    ''' </summary>
    ''' <value>Index</value>
    ''' <returns>Index</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ItemIndex() As Integer
        Get
            ' Counts siblings until the current node's id matches, so the third child gives 2.
            ' Needs Content and its Parent to be set; returns -1 when no sibling matches.
            Dim idx As Integer

            For Each sibling As IPublishedContent In Me.TemplateContext.Content.Parent.Children
                If sibling.Id = Me.TemplateContext.Content.Id Then
                    Return idx
                Else
                    idx += 1
                End If
            Next

            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Overrides standard databind. Adds EnsureChildControls() before it's parent impementation is called.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub DataBind()
        ' Child controls are created before binding so that controls built from child nodes are
        ' bound too.
        Me.EnsureChildControls()
        MyBase.DataBind()
    End Sub

    ''' <summary>
    ''' This method sets the Umbraco Content node for this UserControl and acts as the entry point for other controls to perform templating on this element, based on the supplied node.
    ''' </summary>
    ''' <param name="value">The Umbraco Node to render as an Element</param>
    ''' <remarks>ID of the umbraco page can be used to help during templating.</remarks>
    Protected Overridable Sub SetNode(value As IPublishedContent) Implements IPageElement.SetNode
        ' Replaces the context instead of updating it, so code holding the previous
        ' TemplateContext keeps the old node.
        m_templateContext = New TemplateContext(value)
    End Sub

#End Region
End Class
''' <summary>
''' Renders each sub node as its own control: through the macro for its document type, as a nested
''' DynamicContentBuilder when it has children, or as a warning on local requests.
''' </summary>
Public Class PageElementContainer
    Inherits PageElement

#Region "Protected API"

    ''' <summary>
    ''' Represents the container we will use to add our childnode controls to.
    ''' </summary>
    ''' <value>Control</value>
    ''' <returns>Control</returns>
    ''' <remarks></remarks>
    Protected Overridable ReadOnly Property ChildNodesContainer As Control
        Get
            ' Override to place child controls inside an inner control instead of directly in this
            ' one.
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Represents the nodes to use as child nodes for this container.
    ''' </summary>
    ''' <value>Iterateable Umbraco content</value>
    ''' <returns>Iterateable Umbraco content</returns>
    Protected Overridable ReadOnly Property SubNodes As IEnumerable(Of IPublishedContent)
        Get
            ' The For Each in CreateChildControls throws on Nothing, while DynamicContentBuilder
            ' checks for it and renders no sub nodes.
            If Me.TemplateContext Is Nothing OrElse Me.TemplateContext.Content Is Nothing Then
                Return Nothing 'Force error (So we can more easily recover from a mistake of not assigning a node to the page at render time.
            End If

            Return Me.TemplateContext.Content.Children 'Since we cannot pre-empt the Umbraco behaviour of how it initializes controls, we merely provide a way to dynamically adjust where we look for the data. 
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the container to add child node controls to. Falls back to this control when no container is provided.
    ''' </summary>
    ''' <returns>Control</returns>
    ''' <remarks></remarks>
    Protected Function GetChildNodesContainer() As Control
        ' An override that returns Nothing falls back to this control.
        Dim container As Control = ChildNodesContainer
        If container Is Nothing Then
            container = Me
        End If
        Return container
    End Function

#End Region

#Region "Public API"
    Public Shared Sub Create(container As Control, node As IPublishedContent, datasource As Object)
        PageElementContainer.Create(container, node, datasource, False)
    End Sub
    ''' <summary>
    ''' Order: macro for the node's document type, then a builder for its children, then the
    ''' warning. Macro rendering reads "pageElements" and "pageID" from the current request's Items.
    ''' </summary>
    Public Shared Sub Create(container As Control, node As IPublishedContent, datasource As Object, skipIfNotFound As Boolean)
        If PageElementContainer.HasMacro(node) Then
            Dim control = Global.umbraco.macro.GetMacro(node.DocumentTypeAlias).renderMacro(DirectCast(HttpContext.Current.Items("pageElements"), Hashtable), CInt(HttpContext.Current.Items("pageID")))
            ' Node and data source are set before the control joins the container, so its init and
            ' binding see them.
            If TypeOf control Is IPageElement Then
                DirectCast(control, IPageElement).SetNode(node)
            End If

            If TypeOf control Is IDataBoundPageElement Then
                DirectCast(control, IDataBoundPageElement).DataSource = datasource
            End If

            container.Controls.Add(control)
        Else
            ' A node without a macro but with children gets a builder that renders those children
            ' in turn.
            If node.Children.Count > 0 Then
                'Rendering additional child nodes.
                Dim wrapper As DynamicContentBuilder = DynamicContentBuilder.Create()
                ' SetNode must precede Add: once the container is initialized, Add runs the
                ' builder's OnInit, which otherwise looks up a root node through RootNodeAlias,
                ' unset on a builder from Create() and throwing when read.
                wrapper.SetNode(node)
                container.Controls.Add(wrapper)
            Else
                ' skipIfNotFound only suppresses the warning; the node renders nothing either way.
                If Not skipIfNotFound Then
                    PageElementContainer.RenderNoMacroWarning(container, node)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A node counts as templated when the macro found by its DocumentTypeAlias has a non-empty
    ''' alias.
    ''' </summary>
    Public Shared Function HasMacro(node As IPublishedContent) As Boolean
        Return Not String.IsNullOrEmpty(Global.umbraco.macro.GetMacro(node.DocumentTypeAlias).Alias)
    End Function
    ''' <summary>
    ''' Other requests get no output at all for the node.
    ''' </summary>
    Public Shared Sub RenderNoMacroWarning(container As Control, node As IPublishedContent)
        'When there is no macro attached to the page, and it is viewlocal, adda very clear warning to the output
        If HttpContext.Current.Request.IsLocal Then
            Dim literal As New WebControls.Literal
            literal.Text = String.Format("<span style=""color:red"">Cannot find template for {0}</span>", node.DocumentTypeAlias)
            container.Controls.Add(literal)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Same decision as Create, but passes no data source and always allows the warning. Throws
    ''' when SubNodes is Nothing.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Dim container As Control = GetChildNodesContainer()

        If TypeOf Me Is IPageEndElement Then
            'Do not resolve any child nodes automatically if the parent node is an IPageEndElement
            Return
        End If
        For Each item As IPublishedContent In SubNodes
            If PageElementContainer.HasMacro(item) Then
                PageElementContainer.Create(container, item, Nothing)
            Else
                If item.Children.Count > 0 Then
                    Dim wrapper As DynamicContentBuilder = DynamicContentBuilder.Create()
                    wrapper.SetNode(item)
                    container.Controls.Add(wrapper)
                Else
                    PageElementContainer.RenderNoMacroWarning(container, item)
                End If
            End If
        Next
    End Sub
End Class
''' <summary>
''' Container whose sub nodes come from a picker property named by SubNodesPropertyName instead of
''' the node's children. The list stays empty when the node has no value for that property.
''' </summary>
Public MustInherit Class PageElementContainerByNodePicker
    Inherits PageElementContainer

    Private m_subNodes As New List(Of IPublishedContent)

    Protected Sub New()
    End Sub

    Protected Overrides ReadOnly Property SubNodes As IEnumerable(Of IPublishedContent)
        Get
            Return m_subNodes
        End Get
    End Property

    Protected MustOverride ReadOnly Property SubNodesPropertyName As String

    ''' <summary>
    ''' The base SetNode must run first so TemplateContext holds the new node before the property is
    ''' read.
    ''' </summary>
    Protected Overrides Sub SetNode(value As IPublishedContent)
        MyBase.SetNode(value)
        'Make an attempt to load the subnodes from the template context.
        If Me.TemplateContext.HasValue(Me.SubNodesPropertyName) Then
            Me.m_subNodes = Me.TemplateContext.GetNodeCollection(Me.SubNodesPropertyName)
        End If
    End Sub
End Class
#End Region

#Region "DynamicContentBuilder"

''' <summary>
''' Renders the sub nodes of a root node, using a user control registered for the document type when
''' present and otherwise PageElementContainer.Create. The root is the first child, of the current
''' page or of the node passed to SetContent, whose alias equals RootNodeAlias.
''' </summary>
Public Class DynamicContentBuilder
    Inherits DataBoundPageElementContainer

#Region "Members"
    Private m_isRootNode As Boolean
    Private m_rootNodeAlias As String
    Private m_maxAmountOfElements As Integer
    Private m_itemCount As Integer
    Private m_isChildControlsCreated As Boolean = False
    Private m_skipIfMacroNotFound As Boolean = False
    Private m_registeredControls As New Dictionary(Of String, String)
#End Region

    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        ' Without a node set by a parent, the root is looked up under the current page; SetNode
        ' receives Nothing when no child matches.
        If Not Me.TemplateContext.IsModelSet Then
            Dim rootContent As IPublishedContent = (From i In TemplateContext.Umbraco.AssignedContentItem.Children Where i.DocumentTypeAlias = Me.RootNodeAlias).FirstOrDefault
            Me.SetNode(rootContent)
        End If
        Me.EnsureChildControls()
    End Sub

#Region "Public API"

    ''' <summary>
    ''' Can be used as a reference to indicate to the developer that a control should not be used if the macro itself is not found. If the macro is not found, no macro error will be shown. 
    ''' </summary>
    ''' <value>If true, no warnings will be shown if a macro cannot be found on a page</value>
    ''' <returns>Boolean indicating sensitive macro behaviour</returns>
    Public Property SkipIfMacroNotFound As Boolean
        Get
            Return m_skipIfMacroNotFound
        End Get
        Set(ByVal value As Boolean)
            m_skipIfMacroNotFound = value
        End Set
    End Property

    ''' <summary>
    ''' The DynamicContentBuilder is the ultimate entrypoint for controls that need to templtate only a section
    ''' of a page instead of the complete page. In such a case, there is no template context being set in the
    ''' DocTypebuildertemplate. Instead, a content node can be set directly to the builder. It will then
    ''' automatically snag the appropriate rootnode before processing child node. 
    ''' </summary>
    ''' <param name="content">The Umbraco Content Node that should be set as the root of this templating session.</param>
    Public Sub SetContent(content As IPublishedContent)
        ' Throws when content is Nothing; the root becomes Nothing when no child matches
        ' RootNodeAlias.
        Dim rootContent As IPublishedContent = (From i In content.Children Where i.DocumentTypeAlias = RootNodeAlias).FirstOrDefault
        Me.SetNode(rootContent)
        'Invoke childcontrolcreation if controls are already created.
        If m_isChildControlsCreated Then
            CreateChildControls()
        End If
    End Sub

    ''' <summary>
    ''' Static factory method to create an instance of a DynamicContentBuilder. When calling the constructor directly, OnInit event is not processed.
    ''' </summary>
    ''' <returns>A new DynamicContentBuilder ready for use</returns>
    ''' <remarks>This method does not register the control with the Page Lifecycle, and calling EnsureChildcontrols is required to force processing</remarks>
    Public Shared Function Create() As DynamicContentBuilder
        Return New DynamicContentBuilder()
    End Function

    ''' <summary>
    ''' Retrieves the total amount of subnodes that have been processed. Can be used from within a pageelement to determine if a pagecontent node contained any subnodes.
    ''' </summary>
    ''' <value>Integer zero based</value>
    ''' <returns>The total amount of subnodes</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ItemCount() As Integer
        Get
            Return Me.m_itemCount
        End Get
    End Property

    ''' <summary>
    ''' Maximum amount of nodes to render. E.g. if the overview has 3 subitems, but this property is set to 2, then only the first 2 are rendered. Removes the need to set a rangerestrictor filter, avoiding the need to query the external index
    ''' </summary>
    ''' <value>Integer value to demarcate maximum amount of nodes to include. Set to 0 to indicate no maximum</value>
    ''' <returns>The maximum amount of subnodes to retrieve. Ignored if set to 0</returns>
    ''' <remarks></remarks>
    Public Property MaxAmountOfElements() As Integer
        Get
            Return m_maxAmountOfElements
        End Get
        Set(ByVal value As Integer)
            m_maxAmountOfElements = value
        End Set
    End Property

    ''' <summary>
    ''' Accepted method of registring a user control for a specific documenttype alias. Should be called from OpenPage during pagetemplating per pageelement.
    ''' </summary>
    ''' <param name="documentTypeAlias">The alias of the documentype for which to register a usercontrol. Is always assumed to be in lowercase. Registrations during a session will cause any existing registration to be overwritten.</param>
    ''' <param name="virtualPath">The physical path to the usercontrol that should be used to render content of the specified documenttype. </param>
    ''' <remarks></remarks>
    Public Sub RegisterPageElement(documentTypeAlias As String, virtualPath As String)
        ' Empty or Nothing aliases are ignored. ToLower uses the current culture, matching the
        ' lookup in CreateChildControls.
        If Not String.IsNullOrEmpty(documentTypeAlias) Then
            'Force alias to always be in lowecase
            documentTypeAlias = documentTypeAlias.ToLower()
            If m_registeredControls.ContainsKey(documentTypeAlias) Then
                'Override all existing registrations automatically
                m_registeredControls(documentTypeAlias) = virtualPath
            Else
                m_registeredControls.Add(documentTypeAlias, virtualPath)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Overridden method to implement a dynamic child control creation based on the content that is attributed
    ''' to this control as TemplateContext. Overrides base behaviour on CreateChildControls.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub CreateChildControls()
        Dim container = GetChildNodesContainer()
        ' Cleared first so repeated calls from SetContent don't duplicate controls or counts.
        container.Controls.Clear()
        m_itemCount = 0
        If TypeOf Me Is IPageEndElement Then
            'If an endelement has been marked, no child nodes will be processed.
            m_isChildControlsCreated = True
            Return
        End If

        Dim idx As Integer = 0
        If SubNodes IsNot Nothing Then
            For Each subItem In SubNodes
                ' With MaxAmountOfElements = 2 and three sub nodes, only the first two are
                ' processed; 0 or less means no limit.
                If (Me.MaxAmountOfElements > 0) And (idx >= Me.MaxAmountOfElements) Then
                    'Do not process remaining elements
                    Exit For
                End If

                ' Registered controls take precedence over macros and receive the node and this
                ' builder's DataSource.
                If m_registeredControls.ContainsKey(subItem.DocumentTypeAlias.ToLower) Then
                    Dim controlPath As String = Me.m_registeredControls(subItem.DocumentTypeAlias.ToLower)
                    Dim control = TemplateControl.LoadControl(controlPath)
                    If TypeOf control Is IPageElement Then
                        DirectCast(control, IPageElement).SetNode(subItem)
                    End If

                    If TypeOf control Is IDataBoundPageElement Then
                        DirectCast(control, IDataBoundPageElement).DataSource = Me.DataSource
                    End If
                    container.Controls.Add(control)
                Else
                    PageElementContainer.Create(container, subItem, Me.DataSource)
                End If
                ' Counts every processed sub node, including those that produced only a warning or
                ' nothing.
                idx += 1
                Me.m_itemCount += 1
            Next
        End If

        m_isChildControlsCreated = True
    End Sub

    ''' <summary>
    ''' Abstract property to communicate the documenttype for the rootnode on which this dynamic content builde should work.
    ''' </summary>
    ''' <value>A String value that should be set to the alias of the rootnode documenttype.</value>
    ''' <returns>A String value representing the documenttypealias to work with.</returns>
    ''' <remarks>Should only be set by implementaions of the DynamicContentBuilder class, not by a template.</remarks>
    Public Property RootNodeAlias() As String
        Get
            ' Read only by OnInit without a set node and by SetContent, so builders given a node
            ' through SetNode never need it.
            If String.IsNullOrEmpty(m_rootNodeAlias) Then
                Throw New Exception("Rootnode alias is not set")
            End If
            Return m_rootNodeAlias
        End Get
        Set(ByVal value As String)
            m_rootNodeAlias = value
        End Set
    End Property

End Class
#End Region

End Namespace
