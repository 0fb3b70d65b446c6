Imports System.Web
Imports Newtonsoft.Json

Namespace Controls.StructuredData.Serialization
''' <summary>
''' Writes a LocalBusiness as a schema.org JSON-LD object; only writing is supported.
''' </summary>
Public Class LocalBusinessConverter
    Inherits JsonConverter

    ''' <summary>
    ''' The object is written by hand in a fixed property order, and the serializer argument is
    ''' never used. The value must be a LocalBusiness, or the DirectCast throws
    ''' InvalidCastException.
    ''' </summary>
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Dim business As LocalBusiness = DirectCast(value, LocalBusiness)
        writer.WriteStartObject()
        writer.WritePropertyName("@context")
        writer.WriteValue("http://schema.org")
        writer.WritePropertyName("@type")
        ' The @type value is the ToString text of business.Type, so renaming that value changes
        ' the emitted type.
        writer.WriteValue(business.Type.ToString())
        writer.WritePropertyName("@id")
        ' The @id is an absolute URL made from the current request's scheme and host plus the
        ' application-relative path of the ID. If the application runs under /shop, the path
        ' becomes /shop/ followed by the Guid's default hyphenated text. The port is not included.
        ' HttpContext.Current must be set, so this only works while an HTTP request is being
        ' handled.
        writer.WriteValue(String.Format("{0}://{1}{2}", HttpContext.Current.Request.Url.Scheme, HttpContext.Current.Request.Url.Host, VirtualPathUtility.ToAbsolute("~/" & business.ID.ToString())))
        writer.WritePropertyName("name")
        writer.WriteValue(business.Name)
        writer.WritePropertyName("url")
        ' name, url, telephone and priceRange are written even when Nothing, as JSON null.
        writer.WriteValue(business.Url)
        writer.WritePropertyName("telephone")
        writer.WriteValue(business.Phone)
        writer.WritePropertyName("priceRange")
        writer.WriteValue(business.PriceRange)
        writer.WritePropertyName("image")
        ' Always an array, empty when no images were added.
        writer.WriteStartArray()
        ' Images is created with the item and cannot be replaced, so the loop needs no null check.
        For Each image As String In business.Images
            writer.WriteValue(image)
        Next
        writer.WriteEndArray()
        ' address, geo and review appear only when their objects are set.
        If business.Address IsNot Nothing Then
            writer.WritePropertyName("address")
            writer.WriteStartObject()
            writer.WritePropertyName("@type")
            writer.WriteValue("PostalAddress")
            writer.WritePropertyName("streetAddress")
            ' Inside the address, Nothing fields are still written, as JSON null.
            writer.WriteValue(business.Address.Street)
            writer.WritePropertyName("addressLocality")
            writer.WriteValue(business.Address.City)
            writer.WritePropertyName("addressRegion")
            writer.WriteValue(business.Address.Region)
            writer.WritePropertyName("postalCode")
            writer.WriteValue(business.Address.PostalCode)
            writer.WritePropertyName("addressCountry")
            writer.WriteValue(business.Address.Country)
            writer.WriteEndObject()
        End If
        If business.Coordinates IsNot Nothing Then
            writer.WritePropertyName("geo")
            writer.WriteStartObject()
            writer.WritePropertyName("@type")
            writer.WriteValue("GeoCoordinates")
            writer.WritePropertyName("latitude")
            writer.WriteValue(business.Coordinates.Latitude)
            writer.WritePropertyName("longitude")
            writer.WriteValue(business.Coordinates.Longitude)
            writer.WriteEndObject()
        End If
        If business.Rating IsNot Nothing Then
            ' The review author name is fixed; only bestRating and ratingValue come from the item.
            writer.WritePropertyName("review")
            writer.WriteStartObject()
            writer.WritePropertyName("@type")
            writer.WriteValue("Review")
            writer.WritePropertyName("author")
            writer.WriteStartObject()
            writer.WritePropertyName("@type")
            writer.WriteValue("Person")
            writer.WritePropertyName("name")
            writer.WriteValue("Example Tourist Board")
            writer.WriteEndObject()
            writer.WritePropertyName("reviewRating")
            writer.WriteStartObject()
            writer.WritePropertyName("@type")
            writer.WriteValue("Rating")
            writer.WritePropertyName("bestRating")
            ' The rating scale comes from MaxRating and the score from Rating, so both must be set
            ' on the same scale.
            writer.WriteValue(business.Rating.MaxRating)
            writer.WritePropertyName("ratingValue")
            writer.WriteValue(business.Rating.Rating)
            writer.WriteEndObject()
            ' This closes the review object, after its author and reviewRating objects were closed
            ' above. Each WriteStartObject needs a matching WriteEndObject or the writer's nesting
            ' breaks.
            writer.WriteEndObject()
        End If
        writer.WriteEndObject()
    End Sub

    ''' <summary>
    ''' CanRead is not overridden, so any deserialization that reaches this converter fails with
    ''' this exception.
    ''' </summary>
    Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
        Throw New NotSupportedException("Reading a local business from JSON is not supported.")
    End Function

    Public Overrides Function CanConvert(objectType As Type) As Boolean
        ' Exact type match, so subclasses of LocalBusiness are not handled by this converter.
        Return objectType = GetType(LocalBusiness)
    End Function

End Class
End Namespace
