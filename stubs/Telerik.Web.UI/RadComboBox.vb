' Stand-in for the Telerik.Web.UI library's RadComboBox (see README.md): a plain HTML select, or a
' list of checkboxes with CheckBoxes, whose items and choices live through postbacks in view state.
Namespace Telerik.Web.UI

    ''' <summary>
    ''' Telerik's RadComboBoxSort also has Descending; this stub has only None and Ascending, so
    ''' SortItems here can sort only from A to Z.
    ''' </summary>
    Public Enum RadComboBoxSort
        None
        Ascending
    End Enum

    ''' <summary>
    ''' Telerik's event arguments carry the old and new Text and Value of the selection; this stub's
    ''' carry none.
    ''' </summary>
    Public Class RadComboBoxSelectedIndexChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class RadComboBoxItem
        Public Property Text As String = ""
        Public Property Value As String = ""
        Public Property ToolTip As String = ""
        Public Property ImageUrl As String = ""
        Public Property Selected As Boolean
        Public Property Checked As Boolean
        Public ReadOnly Property Attributes As New AttributeCollection(New StateBag())
    End Class

    <ParseChildren(True)>
    Public Class RadComboBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Event SelectedIndexChanged(sender As Object, e As RadComboBoxSelectedIndexChangedEventArgs)

        ''' <summary>
        ''' Items is a plain List here, where Telerik uses its own RadComboBoxItemCollection.
        ''' </summary>
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property Items As New List(Of RadComboBoxItem)
        Public Property AutoPostBack As Boolean
        Public Property CheckBoxes As Boolean
        Public Property Sort As RadComboBoxSort

        Public ReadOnly Property SelectedItem As RadComboBoxItem
            Get
                Return Items.FirstOrDefault(Function(item) item.Selected)
            End Get
        End Property

        Public Property SelectedValue As String
            Get
                Return If(SelectedItem Is Nothing, "", SelectedItem.Value)
            End Get
            Set(value As String)
                Dim item As RadComboBoxItem = FindItemByValue(value)
                If item IsNot Nothing Then
                    Items.ForEach(Sub(other) other.Selected = False)
                    item.Selected = True
                End If
            End Set
        End Property

        Public ReadOnly Property CheckedItems As IList(Of RadComboBoxItem)
            Get
                Return Items.Where(Function(item) item.Checked).ToList()
            End Get
        End Property

        Public Function FindItemByValue(value As String) As RadComboBoxItem
            Return Items.FirstOrDefault(Function(item) item.Value = value)
        End Function

        Public Sub SortItems()
            If Sort = RadComboBoxSort.Ascending Then
                Items.Sort(Function(a, b) String.Compare(a.Text, b.Text, StringComparison.CurrentCultureIgnoreCase))
            End If
        End Sub

        Protected Overrides Function SaveViewState() As Object
            Dim saved As New List(Of Object)
            For Each item As RadComboBoxItem In Items
                Dim attributes As New List(Of String)
                For Each key As String In item.Attributes.Keys
                    attributes.Add(key)
                    attributes.Add(item.Attributes(key))
                Next
                saved.Add(New Object() {item.Text, item.Value, item.ToolTip, item.ImageUrl, item.Selected, item.Checked, attributes.ToArray()})
            Next
            Return New Pair(MyBase.SaveViewState(), saved.ToArray())
        End Function

        Protected Overrides Sub LoadViewState(state As Object)
            Dim saved As Pair = DirectCast(state, Pair)
            MyBase.LoadViewState(saved.First)
            Items.Clear()
            For Each fields As Object() In DirectCast(saved.Second, Object())
                Dim item As New RadComboBoxItem With {.Text = fields(0), .Value = fields(1), .ToolTip = fields(2), .ImageUrl = fields(3), .Selected = fields(4), .Checked = fields(5)}
                Dim attributes As String() = fields(6)
                For i As Integer = 0 To attributes.Length - 1 Step 2
                    item.Attributes.Add(attributes(i), attributes(i + 1))
                Next
                Items.Add(item)
            Next
        End Sub

        ' With CheckBoxes, an unticked list posts nothing, so the page must ask for the post data.
        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If CheckBoxes Then Page.RegisterRequiresPostBack(Me)
        End Sub

        Public Function LoadPostData(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            If CheckBoxes Then
                Dim posted As String() = If(postCollection.GetValues(postDataKey), New String() {})
                Dim changed As Boolean = False
                For Each item As RadComboBoxItem In Items
                    Dim isChecked As Boolean = posted.Contains(item.Value)
                    changed = changed Or isChecked <> item.Checked
                    item.Checked = isChecked
                Next
                Return changed
            End If
            ' A select with no chosen item shows its first one, so that one counts as chosen before.
            Dim before As RadComboBoxItem = If(SelectedItem, Items.FirstOrDefault())
            Dim chosen As RadComboBoxItem = FindItemByValue(postCollection(postDataKey))
            If chosen Is Nothing OrElse chosen Is before Then Return False
            SelectedValue = chosen.Value
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedIndexChanged(Me, New RadComboBoxSelectedIndexChangedEventArgs())
        End Sub

        ''' <summary>
        ''' Telerik renders a combo box as a div holding a text input and a script-driven drop-down.
        ''' This stub renders a plain select, or a div of checkbox labels when CheckBoxes is set, so
        ''' its markup and client-side API differ.
        ''' </summary>
        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return If(CheckBoxes, HtmlTextWriterTag.Div, HtmlTextWriterTag.Select)
            End Get
        End Property

        Private ReadOnly Property PostBackScript As String
            Get
                Return If(AutoPostBack, Page.ClientScript.GetPostBackEventReference(Me, ""), Nothing)
            End Get
        End Property

        Protected Overrides Sub AddAttributesToRender(writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            If Not CheckBoxes Then
                writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onchange, PostBackScript)
            End If
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            For Each item As RadComboBoxItem In Items
                If CheckBoxes Then
                    If item.ToolTip <> "" Then writer.AddAttribute(HtmlTextWriterAttribute.Title, item.ToolTip)
                    writer.RenderBeginTag(HtmlTextWriterTag.Label)
                    writer.AddAttribute(HtmlTextWriterAttribute.Type, "checkbox")
                    writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
                    writer.AddAttribute(HtmlTextWriterAttribute.Value, item.Value)
                    If item.Checked Then writer.AddAttribute(HtmlTextWriterAttribute.Checked, "checked")
                    If AutoPostBack Then writer.AddAttribute(HtmlTextWriterAttribute.Onclick, PostBackScript)
                    writer.RenderBeginTag(HtmlTextWriterTag.Input)
                    writer.RenderEndTag()
                    writer.WriteEncodedText(item.Text)
                    writer.RenderEndTag()
                    writer.WriteBreak()
                Else
                    writer.WriteBeginTag("option")
                    writer.WriteAttribute("value", item.Value, True)
                    If item.Selected Then writer.WriteAttribute("selected", "selected")
                    If item.ToolTip <> "" Then writer.WriteAttribute("title", item.ToolTip, True)
                    writer.Write(HtmlTextWriter.TagRightChar)
                    writer.WriteEncodedText(item.Text)
                    writer.WriteEndTag("option")
                End If
            Next
        End Sub

    End Class

End Namespace
