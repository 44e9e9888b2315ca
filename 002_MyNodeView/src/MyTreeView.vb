Option Explicit On

Namespace Global.FunkeLab

    ''' <summary>
    ''' A tree of MyTreeViewItem. An item with children or with LoadOnExpand gets an expander that
    ''' posts back; the control then toggles the item's Open state and raises the events for it.
    ''' The whole tree lives in view state, so a postback finds the same tree.
    ''' </summary>
    <ParseChildren(True, "Items")>
    Public Class MyTreeView
        Inherits WebControl
        Implements IPostBackEventHandler

        ''' <summary>URL prefix of the tree's own images, such as its expander images.</summary>
        Public Shared ImagesFolder As String = ""

        ''' <summary>
        ''' Handlers receive the item after RaisePostBackEvent has flipped its Open flag, so
        ''' OnNodeOpen and OnNodeLoadOnDemand see Open = True and OnNodeClose sees False.
        ''' </summary>
        Public Event OnNodeOpen(ByRef Item As MyTreeViewItem)
        Public Event OnNodeClose(ByRef Item As MyTreeViewItem)
        Public Event OnNodeLoadOnDemand(ByRef Item As MyTreeViewItem)

        ''' <summary>
        ''' LoadViewState replaces this root collection's contents with the saved tree on each
        ''' postback that carries state, so items that page code adds once are kept across
        ''' postbacks.
        ''' </summary>
        Private _items As New MyTreeViewItemCollection

        <PersistenceMode(PersistenceMode.InnerDefaultProperty)>
        Public ReadOnly Property Items() As MyTreeViewItemCollection
            Get
                Return _items
            End Get
        End Property

        Protected Overrides ReadOnly Property TagKey() As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Div
            End Get
        End Property

        Public Sub CloseAll()
            _items.CloseAll()
        End Sub

        ''' <summary>
        ''' The argument is the underscore-joined index path that RenderItems put in the expander
        ''' link. For example, "1_2" takes root item 1 and then that item's child 2. The last item
        ''' reached is the one toggled.
        ''' </summary>
        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim item As MyTreeViewItem = Nothing
            Dim level As MyTreeViewItemCollection = _items
            ' An empty or non-numeric segment makes CInt throw, and an index past a level's Count
            ' throws from the collection's indexer.
            For Each index As String In eventArgument.Split("_"c)
                item = level(CInt(index))
                level = item.Items
            Next
            item.Open = Not item.Open
            ' OnNodeLoadOnDemand follows OnNodeOpen on every opening while LoadOnExpand is True,
            ' because the control itself never clears that flag.
            If item.Open Then
                RaiseEvent OnNodeOpen(item)
                If item.LoadOnExpand Then RaiseEvent OnNodeLoadOnDemand(item)
            Else
                RaiseEvent OnNodeClose(item)
            End If
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' The returned reference is discarded. The call only makes the page emit its postback
            ' script, which the javascript: expander links rendered below depend on.
            Page.ClientScript.GetPostBackEventReference(Me, "")
        End Sub

        Protected Overrides Function SaveViewState() As Object
            ' The Pair keeps the base WebControl state apart from the tree, whose items become
            ' nested Object arrays.
            Return New Pair(MyBase.SaveViewState(), _items.SaveState())
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim state As Pair = CType(savedState, Pair)
            MyBase.LoadViewState(state.First)
            ' The Pair's Second holds the item arrays from MyTreeViewItemCollection.SaveState, and
            ' loading them rebuilds Items from scratch.
            _items.LoadState(CType(state.Second, Object()))
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            RenderItems(writer, _items, "")
        End Sub

        ''' <summary>
        ''' The path argument is "" at the root and the parent's path plus "_" below it, so item i
        ''' gets path &amp; i. For example, the first child of root item 0 gets "0_0", which serves
        ''' as both its postback argument and its checkbox name suffix.
        ''' </summary>
        Private Sub RenderItems(ByVal writer As HtmlTextWriter, ByVal items As MyTreeViewItemCollection, ByVal path As String)
            For i As Integer = 0 To items.Count - 1
                Dim item As MyTreeViewItem = items(i)
                Dim itemPath As String = path & i.ToString()
                writer.Write("<div style=""white-space:nowrap"">")
                ' A LoadOnExpand item gets an expander even with no children, so the user can open
                ' it and trigger loading.
                If item.Items.Count > 0 OrElse item.LoadOnExpand Then
                    Dim sign As String = IIf(item.Open, "-", "+")
                    ' The client hyperlink posts back to this control with itemPath as the
                    ' argument. It is attribute-encoded because it contains quotes.
                    writer.Write("<a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, itemPath)) & """>")
                    ' ImagesFolder is prepended as is, so it must end with any separator the image
                    ' URLs need.
                    writer.Write("<img border=""0"" src=""" & ImagesFolder & IIf(item.Open, "minus.gif", "plus.gif") & """ alt=""" & sign & """ /></a>")
                End If
                If item.Selector = MyTreeViewItem.SelectionMode.CheckBox Then
                    ' The name combines UniqueID, "$" and the item path, e.g. "MyTreeView1$0_0",
                    ' so each checkbox in the tree posts under its own name.
                    writer.Write("<input type=""checkbox"" name=""" & UniqueID & "$" & itemPath & """ />")
                End If
                If item.Image <> "" Then writer.Write("<img border=""0"" src=""" & HttpUtility.HtmlAttributeEncode(item.Image) & """ />")
                writer.Write("<a")
                If item.Link <> "" Then writer.Write(" href=""" & HttpUtility.HtmlAttributeEncode(item.Link) & """")
                If item.TargetFrame <> "" Then writer.Write(" target=""" & HttpUtility.HtmlAttributeEncode(item.TargetFrame) & """")
                If item.OnClick <> "" Then writer.Write(" onclick=""" & HttpUtility.HtmlAttributeEncode(item.OnClick) & """")
                ' Text goes out without encoding, so callers must pass markup-safe text.
                writer.Write(">" & item.Text & "</a></div>")
                ' Children render only when the item is open and has some. An open LoadOnExpand
                ' item that is still empty shows nothing beneath it.
                If item.Open AndAlso item.Items.Count > 0 Then
                    writer.Write("<div style=""margin-left:16px"">")
                    RenderItems(writer, item.Items, itemPath & "_")
                    writer.Write("</div>")
                End If
            Next
        End Sub
    End Class

    ''' <summary>One node of a MyTreeView. Text is written as given: callers encode it.</summary>
    Public Class MyTreeViewItem

        Public Enum SelectionMode
            None = 0
            CheckBox = 1
        End Enum

        Public Text As String = ""
        Public Value As String = ""
        Public Image As String = ""
        Public Link As String = ""
        Public OnClick As String = ""
        Public TargetFrame As String = ""
        Public Open As Boolean
        Public LoadOnExpand As Boolean
        Public Selector As SelectionMode = SelectionMode.None
        Private _items As New MyTreeViewItemCollection

        Public ReadOnly Property Items() As MyTreeViewItemCollection
            Get
                Return _items
            End Get
        End Property

        Friend Function SaveState() As Object
            ' Positions 0 to 9 must match the indices read in LoadState. Selector is stored as an
            ' Integer, and slot 9 nests the children's arrays.
            Return New Object() {Text, Value, Image, Link, OnClick, TargetFrame, Open, LoadOnExpand, CInt(Selector), _items.SaveState()}
        End Function

        Friend Sub LoadState(ByVal state As Object())
            ' Object values are converted implicitly to the field types here, which works because
            ' Option Strict is not set on.
            Text = state(0) : Value = state(1) : Image = state(2) : Link = state(3)
            OnClick = state(4) : TargetFrame = state(5) : Open = state(6) : LoadOnExpand = state(7)
            Selector = CType(state(8), SelectionMode)
            _items.LoadState(CType(state(9), Object()))
        End Sub
    End Class

    Public Class MyTreeViewItemCollection
        Inherits CollectionBase

        Default Public ReadOnly Property Item(ByVal index As Integer) As MyTreeViewItem
            Get
                Return CType(List(index), MyTreeViewItem)
            End Get
        End Property

        ''' <summary>
        ''' This overload returns a new blank item for the caller to fill in, as LoadState does.
        ''' </summary>
        Public Function Add() As MyTreeViewItem
            Return Add(New MyTreeViewItem)
        End Function

        Public Function Add(ByVal item As MyTreeViewItem) As MyTreeViewItem
            List.Add(item)
            Return item
        End Function

        ''' <summary>
        ''' This clears Open at every depth, so after a later postback only the opened branch shows.
        ''' </summary>
        Friend Sub CloseAll()
            For Each item As MyTreeViewItem In List
                item.Open = False
                item.Items.CloseAll()
            Next
        End Sub

        Friend Function SaveState() As Object()
            ' When Count is 0 this declares state(-1), an empty array, so a leaf saves no child
            ' states and its reload loop runs zero times.
            Dim state(Count - 1) As Object
            For i As Integer = 0 To Count - 1
                state(i) = Item(i).SaveState()
            Next
            Return state
        End Function

        Friend Sub LoadState(ByVal state As Object())
            ' Clearing first makes loading replace the collection's items rather than add to them.
            Clear()
            For Each itemState As Object() In state
                Add().LoadState(itemState)
            Next
        End Sub
    End Class

End Namespace
