' Stand-in for the Umbraco 7 host: the extensions on published content, and image crop URLs.
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json.Linq
Imports Umbraco.Core
Imports Umbraco.Core.Models
Imports Umbraco.Web.Models

Namespace Umbraco.Web

    Public Module PublishedContentExtensions
        <Extension()>
        Public Function GetPropertyValue(content As IPublishedContent, [alias] As String) As Object
            Dim [property] = content.GetProperty([alias])
            Return If([property] Is Nothing, Nothing, [property].Value)
        End Function

        <Extension()>
        Public Function HasValue(content As IPublishedContent, [alias] As String) As Boolean
            Dim [property] = content.GetProperty([alias])
            Return [property] IsNot Nothing AndAlso [property].HasValue
        End Function

        <Extension()>
        Public Function HasProperty(content As IPublishedContent, [alias] As String) As Boolean
            Return content.ContentType.GetPropertyType([alias]) IsNot Nothing
        End Function

        ''' <summary>
        ''' The URL with the scheme of the current request (http outside one) and the domain bound to
        ''' the content's top-level node, or else the request's own host.
        ''' </summary>
        <Extension()>
        Public Function UrlAbsolute(content As IPublishedContent) As String
            Dim request As HttpRequest = If(HttpContext.Current Is Nothing, Nothing, HttpContext.Current.Request)
            Dim authority As String = ApplicationContext.Current.ContentCache.GetDomainName(content)
            If authority Is Nothing AndAlso request IsNot Nothing Then authority = request.Url.Authority
            Return String.Format("{0}://{1}{2}", If(request Is Nothing, "http", request.Url.Scheme), authority, content.Url)
        End Function
    End Module

    Public Module ImageCropperTemplateExtensions
        <Extension()>
        Public Function GetCropUrl(content As IPublishedContent, propertyAlias As String, cropAlias As String) As String
            Return content.GetCropUrl(Nothing, Nothing, propertyAlias, cropAlias)
        End Function

        ''' <summary>
        ''' The image path stored in the property (a plain path, or the image cropper's JSON with src,
        ''' focalPoint and crops) with the resize parameters in its query string. A named crop gives
        ''' its own size and coordinates, and Nothing when the image has no such crop.
        ''' </summary>
        <Extension()>
        Public Function GetCropUrl(content As IPublishedContent, Optional width As Integer? = Nothing, Optional height As Integer? = Nothing, Optional propertyAlias As String = "umbracoFile", Optional cropAlias As String = Nothing, Optional quality As Integer? = Nothing, Optional imageCropMode As ImageCropMode? = Nothing, Optional preferFocalPoint As Boolean = False) As String
            Dim [property] = content.GetProperty(propertyAlias)
            If [property] Is Nothing OrElse Not [property].HasValue Then Return Nothing
            Dim src As String = CStr([property].DataValue).Trim()
            Dim parameters As New List(Of String)
            Dim cropper As JObject = If(src.StartsWith("{"), JObject.Parse(src), New JObject)
            If cropper("src") IsNot Nothing Then src = cropper.Value(Of String)("src")
            If cropAlias IsNot Nothing Then
                Dim crop = If(cropper("crops"), New JArray).FirstOrDefault(Function(c) c.Value(Of String)("alias") = cropAlias)
                If crop Is Nothing Then Return Nothing
                width = crop.Value(Of Integer)("width")
                height = crop.Value(Of Integer)("height")
                Dim coordinates = crop("coordinates")
                If coordinates IsNot Nothing AndAlso coordinates.HasValues Then
                    parameters.Add(String.Format(CultureInfo.InvariantCulture, "crop={0},{1},{2},{3}&cropmode=percentage", coordinates.Value(Of Decimal)("x1"), coordinates.Value(Of Decimal)("y1"), coordinates.Value(Of Decimal)("x2"), coordinates.Value(Of Decimal)("y2")))
                    preferFocalPoint = False
                End If
            End If
            If width.HasValue OrElse height.HasValue Then
                Dim focalPoint = cropper("focalPoint")
                If preferFocalPoint AndAlso focalPoint IsNot Nothing Then
                    parameters.Add(String.Format(CultureInfo.InvariantCulture, "center={0},{1}", focalPoint.Value(Of Decimal)("top"), focalPoint.Value(Of Decimal)("left")))
                End If
                parameters.Add("mode=" & If(imageCropMode, Global.Umbraco.Web.Models.ImageCropMode.Crop).ToString().ToLowerInvariant())
                If width.HasValue Then parameters.Add("width=" & width.Value)
                If height.HasValue Then parameters.Add("height=" & height.Value)
            End If
            If quality.HasValue Then parameters.Add("quality=" & quality.Value)
            Return If(parameters.Count = 0, src, src & "?" & String.Join("&", parameters))
        End Function
    End Module

End Namespace

Namespace Umbraco.Web.Models

    ''' <summary>
    ''' Only two modes exist in this stub; Umbraco's own ImageCropMode also has Stretch, Pad, BoxPad
    ''' and Min.
    ''' </summary>
    Public Enum ImageCropMode
        Crop
        Max
    End Enum

End Namespace
