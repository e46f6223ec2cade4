' Stand-in for the vendor's Telerik ASP.NET AJAX controls (Telerik.Web.UI), with only what add.aspx uses.
' It renders plain HTML and makes full postbacks, no partial updates.
Namespace Telerik.Web.UI

    Public Class RadScriptManager
        Inherits ScriptManager
    End Class

    ''' <summary>Renders its content as it is.</summary>
    Public Class RadCodeBlock
        Inherits Control
    End Class

    ''' <summary>A div around its content, with its Width, Height and CssClass.</summary>
    Public Class RadAjaxPanel
        Inherits Panel
    End Class

    Public Class AjaxUpdatedControl
        Public Property ControlID As String
        Public Property UpdatePanelRenderMode As String
    End Class

    <ParseChildren(True)>
    Public Class AjaxSetting
        Public Property AjaxControlID As String
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property UpdatedControls As New List(Of AjaxUpdatedControl)
    End Class

    <ParseChildren(True)>
    Public Class RadAjaxManager
        Inherits Control

        Public Property AsyncPostBackTimeout As Integer
        ''' <summary>
        ''' Nothing in this stub reads these settings; they are only parsed and stored. In Telerik,
        ''' each setting makes its updated controls refresh through an AJAX request when the named
        ''' control posts back.
        ''' </summary>
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property AjaxSettings As New List(Of AjaxSetting)

        ''' <summary>Shows the message in a browser alert when the response loads.</summary>
        Public Sub Alert(ByVal message As String)
            ScriptManager.RegisterStartupScript(Page, Page.GetType(), "RadAjaxManagerAlert", "alert('" & HttpUtility.JavaScriptStringEncode(message) & "');", True)
        End Sub
    End Class

    Public Class RadTab
        Public Property Text As String
    End Class

    ''' <summary>Links that show the page view of the same index in the multi page named by MultiPageID.</summary>
    <ParseChildren(True)>
    Public Class RadTabStrip
        Inherits WebControl

        Public Property SelectedIndex As Integer
        Public Property MultiPageID As String
        Public Property CausesValidation As Boolean
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Tabs As New List(Of RadTab)

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        ''' <summary>
        ''' A tab click only switches the shown view in the browser and posts nothing, so after a
        ''' postback the server shows the view at SelectedIndex again. Telerik's tab strip instead
        ''' keeps the chosen tab across postbacks in its client state.
        ''' </summary>
        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim views As New List(Of String)
            Dim multiPage As Control = NamingContainer.FindControl(MultiPageID)
            For Each view As Control In multiPage.Controls
                If TypeOf view Is RadPageView Then views.Add("'" & view.ClientID & "'")
            Next
            For i As Integer = 0 To Tabs.Count - 1
                writer.AddAttribute(HtmlTextWriterAttribute.Href, "#")
                writer.AddStyleAttribute(HtmlTextWriterStyle.Padding, "0 10px")
                If i = SelectedIndex Then writer.AddStyleAttribute(HtmlTextWriterStyle.FontWeight, "bold")
                writer.AddAttribute(HtmlTextWriterAttribute.Onclick, "var v=[" & String.Join(",", views) & "],a=this.parentNode.getElementsByTagName('a');" &
                    "for(var i=0;i<v.length;i++){document.getElementById(v[i]).style.display=i==" & i & "?'':'none';a[i].style.fontWeight=i==" & i & "?'bold':'';}return false;")
                writer.RenderBeginTag(HtmlTextWriterTag.A)
                writer.WriteEncodedText(Tabs(i).Text)
                writer.RenderEndTag()
            Next
        End Sub
    End Class

    ''' <summary>Shows the page view at SelectedIndex and hides the others.</summary>
    Public Class RadMultiPage
        Inherits Panel

        Public Property SelectedIndex As Integer

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            Dim index As Integer = 0
            For Each view As Control In Controls
                If TypeOf view Is RadPageView Then
                    If index <> SelectedIndex Then CType(view, RadPageView).Style(HtmlTextWriterStyle.Display) = "none"
                    index = index + 1
                End If
            Next
            MyBase.OnPreRender(e)
        End Sub
    End Class

    Public Class RadPageView
        Inherits Panel
    End Class

    Public Class RadComboBoxItem
        Private ReadOnly itemStyle As New Style
        Public Property Text As String = ""
        Public Property Value As String = ""
        ''' <summary>
        ''' ImageUrl is saved in view state, but RenderContents never writes it. Telerik's combo box
        ''' shows the image beside the item's text.
        ''' </summary>
        Public Property ImageUrl As String = ""
        Public Property Selected As Boolean

        Public ReadOnly Property Font As FontInfo
            Get
                Return itemStyle.Font
            End Get
        End Property
    End Class

    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>An HTML select of its items, kept in view state across postbacks.</summary>
    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Property AutoPostBack As Boolean
        Public Property CausesValidation As Boolean = True
        Public ReadOnly Property Items As New List(Of RadComboBoxItem)
        Public Event SelectedIndexChanged(ByVal sender As Object, ByVal e As RadComboBoxSelectedIndexChangedEventArgs)

        ''' <summary>The selected item, or the first one, which the select shows when none is selected.</summary>
        Public ReadOnly Property SelectedItem As RadComboBoxItem
            Get
                Dim item As RadComboBoxItem = Items.Find(Function(i) i.Selected)
                If item Is Nothing AndAlso Items.Count > 0 Then item = Items(0)
                Return item
            End Get
        End Property

        Public ReadOnly Property SelectedValue As String
            Get
                If SelectedItem Is Nothing Then Return ""
                Return SelectedItem.Value
            End Get
        End Property

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Select
            End Get
        End Property

        Protected Overrides Function SaveViewState() As Object
            Dim state As New List(Of Object())
            For Each item As RadComboBoxItem In Items
                state.Add(New Object() {item.Text, item.Value, item.ImageUrl, item.Selected, item.Font.Italic})
            Next
            Return New Pair(MyBase.SaveViewState(), state.ToArray())
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim state As Pair = CType(savedState, Pair)
            MyBase.LoadViewState(state.First)
            Items.Clear()
            For Each values As Object() In CType(state.Second, Object())
                Dim item As New RadComboBoxItem With {.Text = values(0), .Value = values(1), .ImageUrl = values(2), .Selected = values(3)}
                item.Font.Italic = values(4)
                Items.Add(item)
            Next
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim chosen As RadComboBoxItem = Items.Find(Function(i) i.Value = postCollection(postDataKey))
            If chosen Is Nothing OrElse chosen Is SelectedItem Then Return False
            For Each item As RadComboBoxItem In Items
                item.Selected = item Is chosen
            Next
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            If AutoPostBack Then
                Dim options As New PostBackOptions(Me) With {.PerformValidation = CausesValidation}
                writer.AddAttribute(HtmlTextWriterAttribute.Onchange, Page.ClientScript.GetPostBackEventReference(options, True))
            End If
            MyBase.AddAttributesToRender(writer)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim selected As RadComboBoxItem = SelectedItem
            For Each item As RadComboBoxItem In Items
                writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value)
                If item Is selected Then writer.AddAttribute(HtmlTextWriterAttribute.Selected, "selected")
                If item.Font.Italic Then writer.AddStyleAttribute(HtmlTextWriterStyle.FontStyle, "italic")
                writer.RenderBeginTag(HtmlTextWriterTag.Option)
                writer.WriteEncodedText(item.Text)
                writer.RenderEndTag()
            Next
        End Sub
    End Class

End Namespace
