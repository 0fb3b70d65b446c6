' Serializes a LocalEvent as JSON-LD: a graph holding one Event object per entry in Dates, each
' repeating the event's shared name, url, description, images, place and review. The converter
' only writes; ReadJson throws, and CanConvert accepts LocalEvent itself.
Imports Newtonsoft.Json
Imports System.Web

Namespace Controls.StructuredData.Serialization
	Public Class EventConverter
		Inherits JsonConverter

		Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
			Dim evt As LocalEvent = DirectCast(value, LocalEvent)
			writer.WriteStartObject()

			writer.WritePropertyName("@context")
			writer.WriteValue("http://schema.org")

			writer.WritePropertyName("@graph")
			writer.WriteStartArray()

			' An event with no dates yields an empty @graph array.
			For Each occurrence In evt.Dates
				writer.WriteStartObject()

				writer.WritePropertyName("@context")
				writer.WriteValue("http://schema.org")

				writer.WritePropertyName("@type")
				writer.WriteValue("Event")


				writer.WritePropertyName("@id")
				' The id is the current request's scheme and host followed by the
				' application-relative path of the event ID; the port and query string are left
				' out.
				writer.WriteValue(String.Format("{0}://{1}{2}", HttpContext.Current.Request.Url.Scheme, HttpContext.Current.Request.Url.Host, VirtualPathUtility.ToAbsolute("~/" + evt.ID.ToString())))

				writer.WritePropertyName("name")
				writer.WriteValue(evt.Name)

				writer.WritePropertyName("url")
				writer.WriteValue(evt.Url)

				writer.WritePropertyName("description")
				writer.WriteValue(evt.Description)


				writer.WritePropertyName("startDate")
				writer.WriteValue(occurrence.StartDate)

				writer.WritePropertyName("endDate")
				If occurrence.EndDate.HasValue = True Then
					writer.WriteValue(occurrence.EndDate)
				Else
					' Without an end date the event ends exactly one day after it starts, e.g. a
					' 10:00 start on the 5th ends at 10:00 on the 6th.
					writer.WriteValue(occurrence.StartDate.AddDays(1))
				End If

				writer.WritePropertyName("image")
				writer.WriteStartArray()
				For Each img In evt.Images
					writer.WriteValue(img)
				Next
				writer.WriteEndArray()

				' The location block is written only when an address is present; its name comes
				' from Location, not from the address.
				If evt.Address IsNot Nothing Then
					writer.WritePropertyName("location")
					writer.WriteStartObject()

					writer.WritePropertyName("@type")
					writer.WriteValue("Place")

					writer.WritePropertyName("name")
					writer.WriteValue(evt.Location)

					writer.WritePropertyName("address")
					writer.WriteStartObject()
					writer.WritePropertyName("@type")
					writer.WriteValue("PostalAddress")

					writer.WritePropertyName("streetAddress")
					writer.WriteValue(evt.Address.Street)

					writer.WritePropertyName("addressLocality")
					writer.WriteValue(evt.Address.City)

					writer.WritePropertyName("addressRegion")
					writer.WriteValue(evt.Address.Region)

					writer.WritePropertyName("postalCode")
					writer.WriteValue(evt.Address.PostalCode)

					writer.WritePropertyName("addressCountry")
					writer.WriteValue(evt.Address.Country)
					writer.WriteEndObject()

					writer.WriteEndObject()
				End If

				' A review is added only when a Rating is set, with a fixed organisation name as
				' author and MaxRating written as bestRating.
				If evt.Rating IsNot Nothing Then
					writer.WritePropertyName("review")
					writer.WriteStartObject()

					writer.WritePropertyName("@type")
					writer.WriteValue("Review")

					writer.WritePropertyName("author")
					writer.WriteStartObject()
					writer.WritePropertyName("@type")
					writer.WriteValue("Person")
					writer.WritePropertyName("name")
					writer.WriteValue("Sample Tourist Office")
					writer.WriteEndObject()

					writer.WritePropertyName("reviewRating")
					writer.WriteStartObject()

					writer.WritePropertyName("@type")
					writer.WriteValue("Rating")
					writer.WritePropertyName("bestRating")
					writer.WriteValue(evt.Rating.MaxRating)
					writer.WritePropertyName("ratingValue")
					writer.WriteValue(evt.Rating.Rating)

					writer.WriteEndObject()

					writer.WriteEndObject()
				End If

				writer.WriteEndObject()
			Next

			writer.WriteEndArray()


			writer.WriteEndObject()
		End Sub

		Public Overrides Function ReadJson(reader As JsonReader, objectType As Type, existingValue As Object, serializer As JsonSerializer) As Object
			Throw New NotImplementedException()
		End Function

		''' <summary>
		''' Matches LocalEvent itself only, not types derived from it.
		''' </summary>
		Public Overrides Function CanConvert(objectType As Type) As Boolean
			Return objectType = GetType(LocalEvent)
		End Function
	End Class
End Namespace
