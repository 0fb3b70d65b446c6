' Renders its DataSource as JSON inside a script block of type application/json whose id is the
' control's ClientID, so page script can find the data by that id; nothing is written when
' DataSource is Nothing.
Imports Umbraco.Core.Models
Imports Umbraco.Web
Imports System.Web.UI
Imports Umbraco.Core
Imports Newtonsoft.Json
Imports CALRIBEX.Umbraco.Controls.StructuredData
Imports System.Web

Namespace Controls
	Public Class EmbeddedJsonObject
		Inherits Control

#Region "Member variables"
		Private m_datasource As Object
#End Region

		''' <summary>
		''' The object to be serialized
		''' </summary>
		Public Property DataSource() As Object
			Get
				Return m_datasource
			End Get
			Set(ByVal value As Object)
				m_datasource = value
			End Set
		End Property

		Protected Overrides Sub Render(writer As HtmlTextWriter)
			If DataSource IsNot Nothing Then
				writer.Write("<script type=""application/json"" id=""" & ClientID & """>")
				Dim data As String = JsonConvert.SerializeObject(DataSource, New JsonSerializerSettings With {.StringEscapeHandling = StringEscapeHandling.EscapeHtml})
				writer.Write(data)
				writer.Write("</script>")
			End If
		End Sub

	End Class
End Namespace
