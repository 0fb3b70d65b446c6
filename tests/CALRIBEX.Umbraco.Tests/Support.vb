Imports System.Web.UI
Imports CALRIBEX.Umbraco.Attribute
Imports CALRIBEX.Umbraco.Controls

<Assembly: Template("TestGroup", GetType(CALRIBEX.Umbraco.Tests.TestTeaser), "~/tests/group.ascx")>
<Assembly: Template("testgroup", GetType(CALRIBEX.Umbraco.Tests.TestTeaser), "~/tests/exact.ascx")>
<Assembly: Template("TestGroup", GetType(Integer), "~/tests/group.ascx")>

' Controls and types that the tests' content and markup name.

Public Class TestTeaser
    ''' <summary>
    ''' The text a template shows when a teaser is its data source.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "teaser"
    End Function
End Class

Public Class TestSubTeaser
    Inherits TestTeaser
End Class

Public Class ItemTemplate
    Inherits Template

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' Writes the user control's file name and its data source through string formatting, so
        ' group.ascx bound to a TestTeaser writes [group=teaser].
        writer.Write("[{0}={1}]", Path.GetFileNameWithoutExtension(AppRelativeVirtualPath), DataSource)
    End Sub
End Class

Public Class TestElement
    Inherits PageElement

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' Writes the node name and item index, as in el A:0 of PageElementTests.
        writer.Write("<el {0}:{1}>", TemplateContext.Content.Name, ItemIndex)
    End Sub
End Class

Public Class TestContainer
    Inherits PageElementContainer

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<box {0}>", TemplateContext.Content.Name)
        ' The base class renders the children between the opening and closing text.
        MyBase.Render(writer)
        writer.Write("</box>")
    End Sub
End Class

''' <summary>
''' Same output as TestContainer, but as an end element its children are never built, so it renders
''' an empty box.
''' </summary>
Public Class TestEndContainer
    Inherits TestContainer
    Implements IPageEndElement
End Class

Public Class TestPicker
    Inherits PageElementContainerByNodePicker

    Protected Overrides ReadOnly Property SubNodesPropertyName As String
        Get
            ' That field holds comma-separated node ids, and the nodes render in that order.
            Return "items"
        End Get
    End Property
End Class

Public Class TestBoundContainer
    Inherits DataBoundPageElementContainer
End Class

Public Class TestBound
    Inherits DataBoundPageElement(Of String)

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' Nothing follows the colon when no data source was bound.
        writer.Write("<bound {0}:{1}>", TemplateContext.Content.Name, DataSource)
    End Sub
End Class

Public Class TestEndBuilder
    Inherits DynamicContentBuilder
    Implements IPageEndElement
End Class

Public Class CountingMaster
    Inherits ContentMasterPage

    ''' <summary>
    ''' Counts DataBind calls on this master instance.
    ''' </summary>
    Private m_binds As Integer

    Public Overrides Sub DataBind()
        m_binds += 1
        MyBase.DataBind()
    End Sub

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' Writes the count ahead of the master's own content, for example [About Us bound 1] for
        ' the about page bound once.
        writer.Write("[{0} bound {1}]", Model.Name, m_binds)
        MyBase.Render(writer)
    End Sub
End Class
