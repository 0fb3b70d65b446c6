' Master page base that gives templates the request's current TemplateContext, its published
' content as Model and its UmbracoHelper. It data-binds itself at most once per request, using a
' flag stored in HttpContext.Items.
#Region "Imports"
Imports System.Web
Imports System.Web.UI
Imports Umbraco.Core.Models
Imports Umbraco.Web
#End Region

Namespace Controls
Public Class ContentMasterPage
    Inherits MasterPage

    Public ReadOnly Property TemplateContext As TemplateContext
        Get
            Return CALRIBEX.Umbraco.TemplateContext.Current
        End Get
    End Property


    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)

        ' When the key is absent the comparison is not True, so the first master page loaded in a
        ' request binds. Nested master pages then see the flag and skip DataBind.
        If Not HttpContext.Current.Items("__PAGE_DATABOUND") = True Then
            HttpContext.Current.Items("__PAGE_DATABOUND") = True
            Me.DataBind()
        End If

    End Sub

    Protected Overridable ReadOnly Property Model As IPublishedContent
        Get
            Return TemplateContext.Content
        End Get
    End Property

    Protected ReadOnly Property Umbraco As UmbracoHelper
        Get
            Return TemplateContext.Umbraco
        End Get
    End Property


End Class
End Namespace
