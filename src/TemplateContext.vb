' Wraps an Umbraco published-content node and reads its properties for page templates: text,
' dates, links, colours, linked content nodes and image URLs. Content comes from a node given at
' construction or through IPageElement.SetNode; when none was set, it is the item the current
' request is rendering, found through a per-request UmbracoHelper. Most readers go through
' GetText, which returns the raw stored value and throws a descriptive exception via
' ThrowInvalidField when the property alias does not exist on the node. Image methods first look
' up the field's property editor alias, then dispatch to media-picker or cropper variants that
' build crop URLs with the shared image quality constant. Most readers come in pairs, and the
' overload without a node applies to Content.
Imports System.Collections.Generic
Imports System.Linq
Imports Newtonsoft.Json
Imports Umbraco.Core.Models
Imports Umbraco.Core.Models.Membership
Imports Umbraco.Core.Models.PublishedContent
Imports Umbraco.Web
Imports Umbraco.Web.Models
Imports CALRIBEX.Umbraco.Controls
Imports System.Drawing
Imports System.Web
Imports Umbraco.Core
Imports System.Text.RegularExpressions
''' <summary>
''' Implements IPageElement so page-building code can hand it a node through SetNode. An instance
''' with no node set reads from whatever item the current request is rendering.
''' </summary>
Public Class TemplateContext
    Implements IPageElement

    ''' <summary>
    ''' Holds the node read when m_isModelSet is True. It stays Nothing after the parameterless
    ''' constructor.
    ''' </summary>
    Private m_content As IPublishedContent
    ''' <summary>
    ''' Chooses the source for Content. False falls back to the request's assigned item. True uses
    ''' m_content even when it is Nothing, as happens when the id constructor finds no node.
    ''' </summary>
    Private m_isModelSet As Boolean = False

#Region "Properties"
    ''' <summary>
    ''' True once a node was supplied by a constructor or by SetNode.
    ''' </summary>
    Public ReadOnly Property IsModelSet As Boolean
        Get
            Return m_isModelSet
        End Get
    End Property

    Public Shared ReadOnly Property Umbraco As UmbracoHelper
        Get
            ' Outside an HTTP request there is nowhere to cache a helper, so a fresh one built
            ' with the parameterless constructor is returned on every access.
            If HttpContext.Current Is Nothing Then
                Return New UmbracoHelper
            Else
                ' The helper is cached in HttpContext.Items, keyed by the UmbracoHelper type. All
                ' TemplateContext instances within one request therefore share a single helper,
                ' and it is dropped when the request ends.
                Dim obj = HttpContext.Current.Items(GetType(UmbracoHelper))
                If obj Is Nothing Then
                    ' EnsureContext creates an UmbracoContext for this request when none exists
                    ' yet, because the helper constructor below takes UmbracoContext.Current.
                    If UmbracoContext.Current Is Nothing Then
                        UmbracoContext.EnsureContext(New HttpContextWrapper(HttpContext.Current), ApplicationContext.Current)
                    End If
                    obj = New UmbracoHelper(UmbracoContext.Current)
                    HttpContext.Current.Items(GetType(UmbracoHelper)) = obj
                End If
                Return CType(obj, UmbracoHelper)
            End If
        End Get
    End Property

    ''' <summary>
    ''' One instance is shared by the whole application and created with no model. Its Content
    ''' therefore resolves to the assigned item of whichever request reads it. Setting a node on it
    ''' through IPageElement would fix Content for every later caller.
    ''' </summary>
    Private Shared m_current As New TemplateContext
    Public Shared ReadOnly Property Current As TemplateContext
        Get
            Return m_current
        End Get
    End Property

    ''' <summary>
    ''' When no model was set, the value is resolved again on every read, so one instance follows
    ''' the request it is used in.
    ''' </summary>
    Public ReadOnly Property Content As IPublishedContent
        Get
            If Not m_isModelSet Then
                Return Umbraco.AssignedContentItem
            Else
                Return m_content
            End If
        End Get
    End Property

#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' The node is looked up once, here. An unknown id leaves m_content Nothing while IsModelSet is
    ''' True, so Content then returns Nothing instead of falling back to the assigned item.
    ''' </summary>
    Public Sub New(id As Integer)
        Me.m_content = Umbraco.TypedContent(id)
        m_isModelSet = True
    End Sub


    Public Sub New(model As IPublishedContent)
        Me.m_content = model
        m_isModelSet = True
    End Sub

    Public Function GetNode(field As String) As IPublishedContent
        Return GetNode(Content, field)
    End Function

    ''' <summary>
    ''' The field's raw stored value is passed to TypedContent as a single node id.
    ''' </summary>
    Public Function GetNode(node As IPublishedContent, field As String) As IPublishedContent
        Dim id As String = GetText(node, field)
        Return Umbraco.TypedContent(id)
    End Function

    Public Function GetNodes(field As String) As IEnumerable(Of IPublishedContent)
        Return GetNodes(Content, field)
    End Function

    ''' <summary>
    ''' Accepts a comma-separated id list. Example: "1051,,1052" splits into 1051 and 1052, because
    ''' RemoveEmptyEntries drops the empty entry. Ids that resolve to no node are skipped, while
    ''' order and duplicates are kept.
    ''' </summary>
    Public Function GetNodes(node As IPublishedContent, field As String) As IEnumerable(Of IPublishedContent)
        Dim lst As New List(Of IPublishedContent)
        Dim ids As String = GetText(node, field)

        ' An empty field returns the empty list without splitting.
        If String.IsNullOrEmpty(ids) Then Return lst

        Dim separator() As Char = New Char() {","c}
        Dim array() As String = ids.Split(separator, System.StringSplitOptions.RemoveEmptyEntries)

        For Each id As String In array
            Dim item = Umbraco.TypedContent(id)
            If item IsNot Nothing Then
                lst.Add(item)
            End If
        Next

        Return lst
    End Function

    Public Function GetNodeCollection(field As String) As IEnumerable(Of IPublishedContent)
        Return GetNodeCollection(Content, field)
    End Function

    ''' <summary>
    ''' Works like GetNodes, except that the split keeps empty entries, so "1051,,1052" also passes
    ''' an empty string to TypedContent. Only results that are not Nothing reach the list.
    ''' </summary>
    Public Function GetNodeCollection(content As IPublishedContent, field As String) As IEnumerable(Of IPublishedContent)
        Dim lst As New List(Of IPublishedContent)
        Dim ids As String = GetText(content, field)

        If String.IsNullOrEmpty(ids) Then Return lst

        Dim array() As String = ids.Split(","c)

        For Each id As String In array
            Dim item = Umbraco.TypedContent(id)
            If item IsNot Nothing Then
                lst.Add(item)
            End If
        Next

        Return lst
    End Function

    Public Function IsChecked(field As String) As Boolean
        Return IsChecked(Content, field)
    End Function

    Public Function IsChecked(node As IPublishedContent, field As String) As Boolean
        ' Only the exact stored string "1" counts as checked. An empty value gives False, and a
        ' missing property throws through GetText.
        Return GetText(node, field) = "1"
    End Function

    ''' <summary>
    ''' Original means that there are no manipulations to the image
    ''' </summary>
    ''' <param name="field"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOriginalImageUrl(field As String) As String
        Return GetOriginalImageUrl(Content, field)
    End Function

    ''' <summary>
    ''' Original means that there are no manipulations to the image
    ''' </summary>
    ''' <param name="field"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOriginalImageUrl(content As IPublishedContent, field As String) As String
        ' The editor alias comes from the content type's property definition, so dispatch works
        ' even when the field is empty. For media pickers, the picked media item's own Url is
        ' returned. Cropper and upload fields go through GetCropUrl on the node itself.
        Dim propertyEditorAlias = GetPropertyEditorAlias(content, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MediaPicker", "Umbraco.MediaPicker2", "Umbraco.MultipleMediaPicker"
                Return GetImageUrlByMediaPicker(content, field)
            Case "Umbraco.ImageCropper", "Umbraco.UploadField"
                Return GetImageUrlByCropper(content, field)
            Case Else
                ' Any other editor raises NotImplementedException, naming the field and the node
                ' id.
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, content.Id))
        End Select
    End Function

    ''' <summary>
    ''' Gives the zero-based position of Content among its parent's children, matched by Id, or -1
    ''' when no sibling matches. Example: the third child gives 2. The children are walked again on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property ItemIndex As Integer
        Get
            Dim count As Integer = 0
            For Each node In Content.Parent.Children
                If node.Id = Content.Id Then Return count
                count = count + 1
            Next

            Return -1
        End Get
    End Property

    Public Function GetColor(field As String) As String
        Return GetColor(Content, field)
    End Function

    Public Function GetColor(content As IPublishedContent, field As String) As String
        Dim [property] = content.GetProperty(field)
        If [property] IsNot Nothing Then
            If [property].HasValue Then
                ' The stored value has no leading hash, so one is added here. Example: stored
                ' "ff8800" returns "#ff8800". An existing but empty property gives String.Empty.
                Return "#" & [property].Value
            Else
                Return String.Empty
            End If
        End If

        ThrowInvalidField(content, field)
        ' This line is never reached, because ThrowInvalidField always throws.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Collapses the luminance to a flag: any colour with a non-zero weighted brightness gives
    ''' True, so only black gives False.
    ''' </summary>
    Public Function GetLuminance(field As String) As Boolean
        Return GetLuminance(Content, field) <> 0
    End Function

    Public Function GetLuminance(content As IPublishedContent, field As String) As Double
        Dim c As Color = ColorTranslator.FromHtml(GetColor(content, field))
        ' Computes a weighted sum of the red, green and blue bytes, using the standard luma
        ' weights 0.299, 0.587 and 0.114, and scales it to 0..1. Example: #FF8800 gives (0.299*255
        ' + 0.587*136 + 0.114*0) / 255, about 0.612.
        Return (0.299 * c.R + 0.587 * c.G + 0.114 * c.B) / 255
    End Function

    Public Function GetImageUrl(field As String, crop As String) As String
        Return GetImageUrl(Content, field, crop)
    End Function

    Public Function GetImageUrl(field As String, width As Integer, height As Integer) As String
        Return GetImageUrl(Content, field, width, height)
    End Function

    ''' <summary>
    ''' Fits the image to exactly width by height with ImageCropMode.Crop, using the focal point to
    ''' choose what is kept. The branch is picked by the field's editor alias, as in
    ''' GetOriginalImageUrl.
    ''' </summary>
    Public Function GetImageUrl(node As IPublishedContent, field As String, width As Integer, height As Integer) As String
        Dim propertyEditorAlias = GetPropertyEditorAlias(node, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MediaPicker", "Umbraco.MediaPicker2", "Umbraco.MultipleMediaPicker"
                Return GetImageUrlByMediaPicker(node, field, width, height)
            Case "Umbraco.ImageCropper", "Umbraco.UploadField"
                Return GetImageUrlByCropper(node, field, width, height)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, node.Id))
        End Select
    End Function

    ''' <summary>
    ''' Requests a named crop, either from the node's own cropper field or from the picked media
    ''' item's file property.
    ''' </summary>
    Public Function GetImageUrl(node As IPublishedContent, field As String, crop As String) As String
        Dim propertyEditorAlias = GetPropertyEditorAlias(node, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MediaPicker", "Umbraco.MediaPicker2", "Umbraco.MultipleMediaPicker"
                Return GetImageUrlByMediaPicker(node, field, crop)
            Case "Umbraco.ImageCropper", "Umbraco.UploadField"
                Return GetImageUrlByCropper(node, field, crop)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, node.Id))
        End Select
    End Function


    ''' <summary>
    ''' With no crop name or size, only the quality and focal-point options are applied to the
    ''' field's image.
    ''' </summary>
    Private Function GetImageUrlByCropper(content As IPublishedContent, field As String) As Object
        Return content.GetCropUrl(propertyAlias:=field, quality:=Constants.IMAGE_QUALITY, preferFocalPoint:=True)
    End Function

    Private Function GetImageUrlByCropper(content As IPublishedContent, field As String, crop As String) As String
        Dim url As String = content.GetCropUrl(field, crop)
        If Not String.IsNullOrEmpty(url) Then
            ' The quality parameter is appended with an ampersand, continuing the query string of
            ' the crop URL. An empty crop URL gives Nothing rather than an empty string.
            Return String.Format("{0}&quality={1}", url, Constants.IMAGE_QUALITY)
        End If
        Return Nothing
    End Function

    Private Function GetImageUrlByCropper(content As IPublishedContent, field As String, width As Integer, height As Integer) As String
        ' ImageCropMode.Crop fills the whole width by height box and cuts off the overflow around
        ' the focal point.
        Return content.GetCropUrl(width, height, field, quality:=Constants.IMAGE_QUALITY, imageCropMode:=ImageCropMode.Crop, preferFocalPoint:=True)
    End Function

    ''' <summary>
    ''' The picked value is cast to IPublishedContent, and that media item's plain Url is returned.
    ''' An empty field or no media gives String.Empty.
    ''' </summary>
    Private Function GetImageUrlByMediaPicker(content As IPublishedContent, field As String) As String
        Dim [property] = content.GetProperty(field)
        If [property].HasValue Then
            Dim media = DirectCast([property].Value, IPublishedContent)
            If media IsNot Nothing Then
                Return media.Url
            End If
        End If
        Return String.Empty
    End Function

    Private Function GetImageUrlByMediaPicker(content As IPublishedContent, field As String, crop As String) As String
        Dim [property] = content.GetProperty(field)
        If [property].HasValue Then
            Dim media = DirectCast([property].Value, IPublishedContent)
            If media IsNot Nothing Then
                ' Named crops are read from the umbracoFile property of the picked media item, not
                ' from the field on the page node.
                Return media.GetCropUrl(propertyAlias:="umbracoFile", cropAlias:=crop, quality:=Constants.IMAGE_QUALITY, preferFocalPoint:=True)
            End If
        End If
        Return String.Empty
    End Function

    Private Function GetImageUrlByMediaPicker(content As IPublishedContent, field As String, width As Integer, height As Integer) As String
        Dim [property] = content.GetProperty(field)
        If [property].HasValue Then
            Dim media = DirectCast([property].Value, IPublishedContent)
            If media IsNot Nothing Then
                Return media.GetCropUrl(width, height, "umbracoFile", quality:=Constants.IMAGE_QUALITY, imageCropMode:=ImageCropMode.Crop, preferFocalPoint:=True)
            End If
        End If
        Return String.Empty
    End Function

    Public Function GetImageUrlByMaxDimensions(field As String, width As Integer, height As Integer) As String
        Return GetImageUrlByMaxDimensions(Content, field, width, height)
    End Function

    ''' <summary>
    ''' Scales the image down to fit within width by height with ImageCropMode.Max, keeping its
    ''' aspect ratio. Unlike GetImageUrl, upload fields are not accepted here and fall into the
    ''' NotImplementedException branch.
    ''' </summary>
    Public Function GetImageUrlByMaxDimensions(node As IPublishedContent, field As String, width As Integer, height As Integer) As String
        Dim propertyEditorAlias = GetPropertyEditorAlias(node, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MediaPicker", "Umbraco.MediaPicker2", "Umbraco.MultipleMediaPicker"
                Return GetImageUrlByMaxDimensionsByMediaPicker(node, field, width, height)
            Case "Umbraco.ImageCropper"
                Return GetImageUrlByMaxDimensionsByCropper(node, field, width, height)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, node.Id))
        End Select
    End Function

    Private Function GetImageUrlByMaxDimensionsByCropper(content As IPublishedContent, field As String, maxWidth As Integer, maxHeight As Integer) As String
        Return content.GetCropUrl(maxWidth, maxHeight, field, quality:=Constants.IMAGE_QUALITY, imageCropMode:=ImageCropMode.Max, preferFocalPoint:=True)
    End Function

    Private Function GetImageUrlByMaxDimensionsByMediaPicker(node As IPublishedContent, field As String, maxWidth As Integer, maxHeight As Integer) As String
        ' The property's Value is assigned straight to an IPublishedContent variable, so the
        ' picker must yield a single media item. Nothing leads to String.Empty.
        Dim image As IPublishedContent = node.GetProperty(field).Value
        If image IsNot Nothing Then
            Return image.GetCropUrl(maxWidth, maxHeight, "umbracoFile", quality:=Constants.IMAGE_QUALITY, imageCropMode:=ImageCropMode.Max, preferFocalPoint:=True)
        Else
            Return String.Empty
        End If
    End Function

    Public Function GetImageUrlSet(field As String, width As Integer, height As Integer, ParamArray sizes() As Integer) As String
        Return GetImageUrlSet(Content, field, width, height, sizes)
    End Function

    ''' <summary>
    ''' Builds an HTML srcset value. The first entry is the base width by height crop. Each extra
    ''' size keeps the base aspect ratio, with its height rounded up. Example: width 800 and height
    ''' 400 (ratio 2) with sizes 400 and 1000 give "u1 800w, u2 400w, u3 1000w", cropped at 800x400,
    ''' 400x200 and 1000x500.
    ''' </summary>
    Public Function GetImageUrlSet(node As IPublishedContent, field As String, width As Integer, height As Integer, ParamArray sizes() As Integer) As String
        Dim ratio As Double = width / height
        Dim sizeVals As New List(Of String)
        'add default crop
        sizeVals.Add(String.Format("{0} {1}w", GetImageUrl(node, field, width, height), width))
        ' A ParamArray called without extra arguments arrives as an empty array, so the loop adds
        ' nothing. The check only matters when Nothing is passed explicitly.
        If sizes IsNot Nothing Then
            For Each value In sizes
                ' Math.Ceiling rounds the height up. Example: with ratio 2, size 335 gives 167.5
                ' and so 168.
                Dim newValue As Double = Math.Ceiling(value / ratio)
                sizeVals.Add(String.Format("{0} {1}w", GetImageUrl(node, field, value, CInt(newValue)), value))
            Next
        End If
        Return String.Join(", ", sizeVals)
    End Function

    ''' <summary>
    ''' Returns the original size when both sides are strictly smaller than their maximum. Otherwise
    ''' it scales both sides by the smaller of the two ratios, so neither side exceeds its limit.
    ''' Example: 2000x1000 into 800x600 gives factors 0.4 and 0.6, so 0.4 is used and the result is
    ''' 800x400.
    ''' </summary>
    Private Function GetSize(originalWidth As Integer, originalHeight As Integer, maxWidth As Integer, maxHeight As Integer) As Size
        If originalWidth < maxWidth And originalHeight < maxHeight Then
            'keep original
            Return New Size(originalWidth, originalHeight)
        End If
        Dim sizefactorizedWidth As Double = maxWidth / originalWidth
        Dim sizefactorizedHeight As Double = maxHeight / originalHeight
        Dim sizefactor As Double = Math.Min(sizefactorizedWidth, sizefactorizedHeight)
        Return New Size(CInt(originalWidth * sizefactor), CInt(originalHeight * sizefactor))
    End Function

    Public Function GetOriginalImageUrls(field As String) As IEnumerable(Of String)
        Return GetOriginalImageUrls(Content, field)
    End Function

    ''' <summary>
    ''' Only the multiple media picker is handled here, because its field holds a list of media ids.
    ''' Every other editor throws NotImplementedException.
    ''' </summary>
    Public Function GetOriginalImageUrls(content As IPublishedContent, field As String) As IEnumerable(Of String)
        Dim propertyEditorAlias = GetPropertyEditorAlias(content, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MultipleMediaPicker"
                Return GetOriginalImageUrlsByMediaPicker(content, field)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, content.Id))
        End Select
    End Function

    Private Function GetOriginalImageUrlsByMediaPicker(content As IPublishedContent, name As String) As IEnumerable(Of String)
        Dim nodes = GetMediaCollection(content, name)
        ' Select is lazy, so each media item's Url is read when the caller enumerates the result,
        ' not here.
        Return nodes.Select(Function(i) i.Url)
    End Function


    ''' <summary>
    ''' Returns the media behind the given field.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks>No quality for this method. It's direct from the server.</remarks>
    Private Function GetMediaCollection(content As IPublishedContent, name As String) As IEnumerable(Of IPublishedContent)
        ' The field's comma-separated media ids are passed to TypedMedia in one call. An empty
        ' field gives an empty list without any lookup.
        Dim text = GetText(content, name)
        If Not String.IsNullOrEmpty(text) Then
            Return Umbraco.TypedMedia(text.Split(",".ToCharArray()))
        Else
            Return New List(Of IPublishedContent)
        End If
    End Function

    Public Function GetImageUrls(field As String, width As Integer, height As Integer) As IEnumerable(Of String)
        Return GetImageUrls(Content, field, width, height)
    End Function

    Public Function GetImageUrls(content As IPublishedContent, field As String, width As Integer, height As Integer) As IEnumerable(Of String)
        Dim propertyEditorAlias = GetPropertyEditorAlias(content, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MultipleMediaPicker"
                Return GetImageUrlsByMediaPicker(content, field, width, height)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, content.Id))
        End Select
    End Function

    Private Function GetImageUrlsByMediaPicker(content As IPublishedContent, name As String, width As Integer, height As Integer) As IEnumerable(Of String)
        Dim nodes = GetMediaCollection(content, name)
        ' Every picked image is cropped to exactly width by height. The crop URLs are rebuilt each
        ' time the returned sequence is enumerated.
        Return nodes.Select(Function(i) i.GetCropUrl(width, height, "umbracoFile", quality:=Constants.IMAGE_QUALITY, imageCropMode:=ImageCropMode.Crop, preferFocalPoint:=True))
    End Function

    Public Function GetImageUrls(field As String, crop As String) As IEnumerable(Of String)
        Return GetImageUrls(Content, field, crop)
    End Function

    Public Function GetImageUrls(content As IPublishedContent, field As String, crop As String) As IEnumerable(Of String)
        Dim propertyEditorAlias = GetPropertyEditorAlias(content, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MultipleMediaPicker"
                Return GetImageUrlsByMediaPicker(content, field, crop)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, content.Id))
        End Select
    End Function

    Private Function GetImageUrlsByMediaPicker(content As IPublishedContent, name As String, crop As String) As IEnumerable(Of String)
        Dim nodes = GetMediaCollection(content, name)
        ' Each media item gets the named crop of its umbracoFile property, with the shared quality
        ' and the focal point.
        Return nodes.Select(Function(i) i.GetCropUrl(propertyAlias:="umbracoFile", cropAlias:=crop, quality:=Constants.IMAGE_QUALITY, preferFocalPoint:=True))
    End Function

    Public Function GetImageUrlsByMaxDimensions(field As String, maxWidth As Integer, maxHeight As Integer) As IEnumerable(Of String)
        Return GetImageUrlsByMaxDimensions(Content, field, maxWidth, maxHeight)
    End Function

    Public Function GetImageUrlsByMaxDimensions(content As IPublishedContent, field As String, maxWidth As Integer, maxHeight As Integer) As IEnumerable(Of String)
        Dim propertyEditorAlias = GetPropertyEditorAlias(content, field)
        Select Case propertyEditorAlias
            Case "Umbraco.MultipleMediaPicker"
                Return GetImageUrlsByMaxDimensionsByMediaPicker(content, field, maxWidth, maxHeight)
            Case Else
                Throw New NotImplementedException(String.Format("The propertytypelias for field {0} in content {1} is not yet implemented.", field, content.Id))
        End Select
    End Function

    Private Function GetImageUrlsByMaxDimensionsByMediaPicker(content As IPublishedContent, name As String, maxWidth As Integer, maxHeight As Integer) As IEnumerable(Of String)
        Dim nodes = GetMediaCollection(content, name)
        ' Max mode fits each image within maxWidth by maxHeight without cutting it.
        Return nodes.Select(Function(i) i.GetCropUrl(maxWidth, maxHeight, "umbracoFile", quality:=Constants.IMAGE_QUALITY, imageCropMode:=ImageCropMode.Max, preferFocalPoint:=True))
    End Function

    ''' <summary>
    ''' Returns the number of images within an media collection.
    ''' </summary>
    ''' <param name="field"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetImageCount(field As String) As Integer
        Return GetImageCount(Content, field)
    End Function

    ''' <summary>
    ''' Returns the number of images within an media collection.
    ''' </summary>
    ''' <param name="field"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetImageCount(content As IPublishedContent, field As String) As Integer
        ' Counts the items TypedMedia resolves from the stored ids, so an empty field counts 0.
        ' Unlike the URL methods, no editor alias is checked.
        Dim nodes = GetMediaCollection(content, field)
        Return nodes.Count
    End Function

    Public Function GetInteralLinkUrl(field As String) As String
        Return GetInteralLinkUrl(Content, field)
    End Function

    ''' <summary>
    ''' Has three outcomes. A stored id that resolves gives the linked node's Url. An id that
    ''' resolves to nothing gives "#". An empty field gives String.Empty. A missing property throws.
    ''' </summary>
    Public Function GetInteralLinkUrl(content As IPublishedContent, field As String) As String
        Dim [property] = content.GetProperty(field)
        If [property] IsNot Nothing Then
            If [property].HasValue Then
                ' DataValue holds the raw stored node id, not a converted object.
                Dim item = Umbraco.TypedContent([property].DataValue)
                If item IsNot Nothing Then
                    Return item.Url
                Else
                    Return "#"
                End If
            Else
                Return String.Empty
            End If
        End If

        ThrowInvalidField(content, field)
        Return String.Empty
    End Function

    Public Function GetInteralLinkUrl(field As String, parameterField As String) As String
        Return GetInteralLinkUrl(Content, field, parameterField)
    End Function

    ''' <summary>
    ''' Appends the text of parameterField as a query string. Example: link "/about/" and parameters
    ''' "tab=2" give "/about/?tab=2". An empty parameter field leaves the URL unchanged, and an
    ''' empty link with parameters gives just "?tab=2".
    ''' </summary>
    Public Function GetInteralLinkUrl(node As IPublishedContent, field As String, parameterField As String) As String
        Dim url As String = GetInteralLinkUrl(node, field)
        Dim params As String = GetText(node, parameterField)

        If Not String.IsNullOrEmpty(params) Then
            url = String.Format("{0}?{1}", url, params)
        End If
        Return url
    End Function

    Public Function GetLinkUrl(externallinkField As String, internalLinkField As String) As String
        Return GetLinkUrl(Content, externallinkField, internalLinkField)
    End Function

    ''' <summary>
    ''' The external link field wins when it exists and has a value; otherwise the internal link is
    ''' used. Both fields are tested with HasFieldAndValue, so a missing property moves on to the
    ''' next option instead of throwing.
    ''' </summary>
    Public Function GetLinkUrl(node As IPublishedContent, externallinkField As String, internalLinkField As String) As String
        If HasFieldAndValue(node, externallinkField) Then
            Return GetUrl(node, externallinkField)
        ElseIf HasFieldAndValue(node, internalLinkField) Then
            Return GetInteralLinkUrl(node, internalLinkField)
        Else
            Return String.Empty
        End If
    End Function

    Public Function GetLinkTarget(openInNewWindowField As String) As String
        Return GetLinkTarget(Content, openInNewWindowField)
    End Function

    Public Function GetLinkTarget(node As IPublishedContent, openInNewWindowField As String) As String
        ' Maps the checkbox to an HTML link target: checked gives _blank, and anything else gives
        ' _self.
        If IsChecked(node, openInNewWindowField) Then
            Return "_blank"
        Else
            Return "_self"
        End If
    End Function

    Public Function GetUrl(name As String) As String
        Return GetUrl(Content, name)
    End Function

    Public Function GetUrl(content As IPublishedContent, name As String) As String
        Dim url As String = GetText(content, name)
        If String.IsNullOrEmpty(url) Then Return url
        If url.StartsWith("tel:", StringComparison.InvariantCultureIgnoreCase) Then Return url
        If url.StartsWith("mailto:", StringComparison.InvariantCultureIgnoreCase) Then Return url
        If url.StartsWith("http://", StringComparison.InvariantCultureIgnoreCase) Or url.StartsWith("https://", StringComparison.InvariantCultureIgnoreCase) Then Return url
        Return String.Format("http://{0}", url)
    End Function

    Public Function GetChildByDocumentType(documentTypeAlias As String) As IPublishedContent
        Return GetChildByDocumentType(Content, documentTypeAlias)
    End Function

    ''' <summary>
    ''' Returns the first direct child whose DocumentTypeAlias equals the given alias, or Nothing
    ''' when none does. Deeper descendants are not searched.
    ''' </summary>
    Public Function GetChildByDocumentType(content As IPublishedContent, documentTypeAlias As String) As IPublishedContent
        Return content.Children.Where(Function(i) i.DocumentTypeAlias = documentTypeAlias).FirstOrDefault
    End Function

#Region "Date"

    Public Function GetDate(name As String) As Date?
        Return GetDate(Content, name)
    End Function

    Public Function GetDate(content As IPublishedContent, name As String) As Date?
        Dim value As String = GetText(content, name)
        If String.IsNullOrEmpty(value) Then Return Nothing
        ' Date.Parse reads the text with the current culture and throws FormatException for text
        ' it cannot parse. Only empty text yields Nothing.
        Return Date.Parse(value)
    End Function

#End Region

#Region "Text"

    Public Function GetText(name As String) As String
        Return GetText(Content, name)
    End Function

    Public Function GetText(content As IPublishedContent, name As String) As String
        Return GetText(content, name, String.Empty)
    End Function

    Public Function GetText(name As String, defaultText As String) As String
        Return GetText(Content, name, defaultText)
    End Function

    ''' <summary>
    ''' This is the reader most other methods go through. It returns DataValue, the raw stored value
    ''' rather than the converted Value, so pickers give their id strings. An existing but empty
    ''' property gives defaultText. A property alias unknown to the node throws through
    ''' ThrowInvalidField, so defaultText never covers a mistyped field name.
    ''' </summary>
    Public Function GetText(content As IPublishedContent, name As String, defaultText As String) As String
        Dim [property] = content.GetProperty(name)
        If [property] IsNot Nothing Then
            If [property].HasValue Then
                Return [property].DataValue
            Else
                Return defaultText
            End If
        End If
        ThrowInvalidField(content, name)
        ' This line is never reached, because ThrowInvalidField always throws before it.
        Return defaultText
    End Function

    Public Function GetTextArray(name As String) As IEnumerable(Of String)
        Return GetTextArray(Content, name)
    End Function

    Public Function GetTextArray(content As IPublishedContent, name As String) As IEnumerable(Of String)
        Dim value As String = GetText(content, name)
        ' The stored text is parsed as a JSON array of strings. Null and empty entries are dropped
        ' from the result; an empty field gives an empty list.
        Dim lst = JsonConvert.DeserializeObject(Of List(Of String))(value)
        If lst Is Nothing Then Return New List(Of String)
        Return lst.Where(Function(i) Not String.IsNullOrEmpty(i))
    End Function

    ''' <summary>
    ''' Turns editor text into HTML. Each Environment.NewLine becomes &lt;br&gt;, and every
    ''' bracketed run becomes a span without its brackets. Example: "Hello [World]" gives "Hello
    ''' &lt;span&gt;World&lt;/span&gt;". The lazy .*? stops at the first closing bracket, so "[a]
    ''' and [b]" yields two spans. Line breaks are replaced first, so a bracketed run that spanned
    ''' lines still matches, because . does not match a newline.
    ''' </summary>
    Public Function FormatText(rawText As String)
        If String.IsNullOrEmpty(rawText) Then Return String.Empty

        'Line breaks
        rawText = rawText.Replace(Environment.NewLine, "<br>")

        'Spans
        Dim myMatches As MatchCollection = Regex.Matches(rawText, "\[.*?\]")
        Dim ret As String = rawText
        For Each m As Match In myMatches
            Dim newText As String = "<span>" & m.Value.Substring(1, m.Value.Length - 2) & "</span>"
            ' Replace swaps every occurrence of the matched text at once, so a repeated bracket
            ' run is already converted by its first match and later identical matches change
            ' nothing.
            ret = ret.Replace(m.Value, newText)
        Next
        Return ret
    End Function

    Public Function GetFormattedText(name As String) As Object
        Return GetFormattedText(Content, name)
    End Function

    ''' <summary>
    ''' The ByRef parameter is only read, never reassigned, so the caller's variable stays as it
    ''' was.
    ''' </summary>
    Public Function GetFormattedText(ByRef content As IPublishedContent, name As String) As Object
        Dim rawText As String = GetText(content, name)
        Return FormatText(rawText)
    End Function

    ''' <summary>
    ''' Die Implementierung ist unschön, da wir ein Fehler bekommen wenn 
    ''' eine property fehlt. Nathürlich Gibt es eine hässlichere Methdode
    ''' als Exceptions, aber es gibt keine elegantere Methode.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDocumentUrl(name As String) As String
        Return GetDocumentUrl(Content, name)
    End Function

    ''' <summary>
    ''' Die Implementierung ist unschön, da wir ein Fehler bekommen wenn 
    ''' eine property fehlt. Nathürlich Gibt es eine hässlichere Methdode
    ''' als Exceptions, aber es gibt keine elegantere Methode.
    ''' </summary>
    ''' <param name="name"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDocumentUrl(node As IPublishedContent, name As String) As String
        ' Returns the raw stored value as the URL, or "#" when the property exists but is empty. A
        ' missing property throws through ThrowInvalidField.
        Dim [property] = node.GetProperty(name)
        If [property] IsNot Nothing Then
            If [property].HasValue Then
                Return [property].DataValue
            Else
                Return "#"
            End If
        End If
        ThrowInvalidField(node, name)

        Return "#"
    End Function

#End Region

#Region "HasValue, Has.. und so"

    ''' <summary>Gets a value indicating whether a property has value.</summary>
    ''' <param name="field">The property alias.</param>
    ''' <returns><c>true</c> if the property has a value; otherwise <c>false</c>.</returns>
    Public Function HasValue(field As String) As Boolean
        Return HasValue(Content, field)
    End Function

    Public Function HasValue(content As IPublishedContent, field As String) As Boolean
        Return content.HasValue(field)
    End Function

    Public Function HasField(field As String) As Boolean
        Return HasField(Content, field)
    End Function

    Public Function HasField(content As IPublishedContent, field As String) As Boolean
        Return content.HasProperty(field)
    End Function

    Public Function HasFieldAndValue(field As String) As Boolean
        Return HasFieldAndValue(Content, field)
    End Function

    ''' <summary>
    ''' Checks that the property exists before testing its value, so callers can probe optional
    ''' fields without reaching ThrowInvalidField.
    ''' </summary>
    Public Function HasFieldAndValue(content As IPublishedContent, field As String) As Boolean
        If Not HasField(content, field) Then Return False
        Return HasValue(content, field)
    End Function

#End Region

#Region "Supporting Functions"

    ''' <summary>
    ''' Builds a comma-separated list of every property alias on the node, for example "title, body,
    ''' image", and adds the node's absolute URL to the message. It then always throws a plain
    ''' Exception, so code after any call to it never runs.
    ''' </summary>
    Private Sub ThrowInvalidField(content As IPublishedContent, name As String)
        Dim properties As String = ""
        For Each p As IPublishedProperty In content.Properties
            If String.IsNullOrEmpty(properties) Then
                properties = p.PropertyTypeAlias
            Else
                properties = String.Format("{0}, {1}", properties, p.PropertyTypeAlias)
            End If
        Next
        Throw New Exception(String.Format("Invalid fieldname {0} in {1}. Available properties are {2}", name, content.UrlAbsolute(), properties))
    End Sub


    ''' <summary>
    ''' This replaces the stored model, so Content returns the value set here from then on.
    ''' </summary>
    Protected Overridable Sub SetNode(value As IPublishedContent)
        m_content = value
        m_isModelSet = True
    End Sub

    ''' <summary>
    ''' This explicit IPageElement implementation forwards to the overridable SetNode, so a subclass
    ''' override also runs when the node arrives through the interface.
    ''' </summary>
    Private Sub IPageElement_SetNode(value As IPublishedContent) Implements IPageElement.SetNode
        SetNode(value)
    End Sub


    ''' <summary>
    ''' Reads the editor alias from the content type's property definition rather than from the
    ''' value, so empty fields still dispatch. An alias the type does not define throws, listing the
    ''' properties that are available.
    ''' </summary>
    Private Function GetPropertyEditorAlias(content As IPublishedContent, field As String) As String
        Dim propertyType = content.ContentType.GetPropertyType(field)
        If propertyType IsNot Nothing Then Return propertyType.PropertyEditorAlias
        ThrowInvalidField(content, field)
        Return Nothing
    End Function


#End Region

End Class
