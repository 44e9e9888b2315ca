''' <summary>
''' Drives WebForm1.aspx over HTTP through BrowserPage, posting expander clicks back with the
''' control IDs as __EVENTTARGET and index paths as __EVENTARGUMENT. One test checks that a tree's
''' items are neither duplicated nor lost across postbacks. The other checks that opening a
''' load-on-demand node adds exactly one child per opening.
''' </summary>
Public Class WebForm1Tests
    ''' <summary>
    ''' MYNODEVIEW_URL overrides the base address. When it is unset, the local address shown is
    ''' used.
    ''' </summary>
    Private Shared ReadOnly PageUrl As String = If(Environment.GetEnvironmentVariable("MYNODEVIEW_URL"), "http://127.0.0.1:8081") & "/WebForm1.aspx"

    <Fact>
    Public Sub SecondTreeIsBuiltOnceAndKeptOnPostBack()
        Dim page As New BrowserPage(PageUrl)
        Assert.Contains("<a href=""javascript:return false;"" onclick=""javascript:alert(&#39;coucou&#39;);"">Doc1</a>", page.Html)
        Assert.Contains(">Doc2</a>", page.Html)
        Assert.Contains(">alphaFolder1</a>", page.Html)
        Assert.DoesNotContain("Doc31", page.Html)

        page.PostBack("Mytreeview2", "2")
        ' A count of 1 shows that the postback did not add the tree's items a second time.
        Assert.Equal(1, page.Count(">Doc1</a>"))
        Assert.Equal(1, page.Count(">Doc31</a>"))
        Assert.Equal(1, page.Count(">Doc32</a>"))

        ' The same path toggles root item 2 closed again, which hides its children.
        page.PostBack("Mytreeview2", "2")
        Assert.Equal(1, page.Count(">alphaFolder1</a>"))
        Assert.DoesNotContain("Doc31", page.Html)
    End Sub

    <Fact>
    Public Sub OpeningLoadOnDemandNodeAddsOneNewNode()
        Dim page As New BrowserPage(PageUrl)
        Assert.DoesNotContain("New node", page.Html)

        page.PostBack("MyTreeView1", "0")
        Assert.Equal(1, page.Count("New node"))
        Assert.Contains("<input type=""checkbox"" name=""MyTreeView1$0_0"" /><img border=""0"" src=""images/page.gif"" /><a href=""http://www.sample-nodes.example"" onclick=""javascript:alert(&#39;coucou&#39;);"">New node</a>", page.Html)

        page.PostBack("MyTreeView1", "0")
        Assert.DoesNotContain("New node", page.Html)
        page.PostBack("MyTreeView1", "0")
        Assert.Equal(1, page.Count("New node"))

        ' "0_0" opens the added node itself, which adds its own child at path 0_0_0.
        page.PostBack("MyTreeView1", "0_0")
        Assert.Equal(2, page.Count("New node"))
        Assert.Contains("MyTreeView1$0_0_0", page.Html)
    End Sub
End Class
