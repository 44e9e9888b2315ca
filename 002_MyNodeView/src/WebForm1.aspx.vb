' Builds a small fixed tree in Mytreeview2 on the first request, and grows MyTreeView1 one child
' at a time through its OnNodeLoadOnDemand event. Root items are added straight to a control's
' Items collection, and nested items go into a parent item's Items.
Option Explicit On
Imports System.Web.UI
Imports FunkeLab

Public Class WebForm1
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents MyTreeView1 As FunkeLab.MyTreeView
	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub
    Protected WithEvents Mytreeview2 As FunkeLab.MyTreeView

#End Region

	''' <summary>
	''' Writes an inline script block to the response so that the browser shows msg in an alert box.
	''' </summary>
	Private Sub ShowMessage(ByVal msg As String)
		Response.Write("<script language=""javascript"">")
		Response.Write("  window.alert('" & msg & "');")
		Response.Write("</script>")
	End Sub
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs only on the first request and not on postbacks, so a postback does not add the
        ' items again.
        If Not (Page.IsPostBack) Then
            ' Lets fill the MyTree.Items collection with MyTreeViewItems.
            FunkeLab.MyTreeView.ImagesFolder = ""
            Dim i1, i2, i3, i31, i32 As MyTreeViewItem
            i1 = New MyTreeViewItem
            i1.Text = "Doc1"
            i1.OnClick = "javascript:alert('coucou');"
            i1.Link = "javascript:return false;"
            Mytreeview2.Items.Add(i1)

            i2 = New MyTreeViewItem
            i2.Text = "Doc2"
            Mytreeview2.Items.Add(i2)

            i3 = New MyTreeViewItem
            i3.Text = "alphaFolder1"
            Mytreeview2.Items.Add(i3)

            ' Doc31 and Doc32 go into i3.Items, so they become children of alphaFolder1 rather
            ' than root items.
            i31 = New MyTreeViewItem
            i31.Text = "Doc31"
            i3.Items.Add(i31)

            i32 = New MyTreeViewItem
            i32.Text = "Doc32"
            i3.Items.Add(i32)
        End If

    End Sub

    ''' <summary>
    ''' Adds a child only when the item has none, so a repeated event for the same item does not add
    ''' a second child.
    ''' </summary>
    Private Sub MyTreeView1_OnNodeLoadOnDemand(ByRef Item As FunkeLab.MyTreeViewItem) Handles MyTreeView1.OnNodeLoadOnDemand
        If Item.Items.Count = 0 Then

            Dim i As MyTreeViewItem = Item.Items.Add()
            i.Text = "New node"
            i.Image = "images/page.gif"
            i.Link = "http://www.sample-nodes.example"
            i.LoadOnExpand = True
            i.OnClick = "javascript:alert('coucou');"
            i.Selector = MyTreeViewItem.SelectionMode.CheckBox
            i = Nothing
        End If
    End Sub
End Class
