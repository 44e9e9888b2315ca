/// <summary>A browser attached to the example page's list view part.</summary>
public class AttachTests
{
    /// <summary>
    /// The list view's ID as the folder links carry it: upper case, URL-encoded inside braces as
    /// %7b and %7d.
    /// </summary>
    private const string View = "0B1F7A2E-3C4D-4E5F-8A9B-1C2D3E4F5A61";

    [Theory]
    [InlineData("DocBrowser", "<h3>Document Library Browser")]
    [InlineData("DocBrowserDyn", "<h3>Dynamic Document Library Browser")]
    public void NodesPostRootFolderAndViewAndTheTreeOpensDownToThatFolder(string id, string heading)
    {
        var page = new BrowserPage("/Default.aspx").Submit(new() { ["MSOTlPn_SelectedWpId"] = id });
        string attach = page.FieldOf("Attach to a list view web part");
        // Naming the check box as __EVENTTARGET posts back as its change event does, before Apply
        // picks the list view part by its option value.
        page.Submit(new() { [attach] = "on", ["__EVENTTARGET"] = attach });
        string tree = BrowserTests.Apply(page, id, new() { ["SharedDocumentsView"] = "SharedDocumentsView", ["ToolPane$ctl00$txtbDepth"] = "2" }).Part(heading);
        Assert.Contains("<a href=\"javascript:return false;\" onclick=\"javascript:ClearSearchTerm(&#39;" + View + "&#39;);javascript:SubmitFormPost(&#39;"
            + BrowserPage.Site + "/Default.aspx?RootFolder=%2fShared+Documents%2fProjects&amp;View=%7b" + View + "%7d&#39;);javascript:return false;\">Projects", tree);
        Assert.Contains(">Alpha", page.Submit().Part(heading));

        // Posting to the link's URL, as its SubmitFormPost does, opens the tree down to Alpha: its
        // subfolder and file show, while draft1.txt and report.2005.pdf must not.
        tree = page.Submit(action: BrowserPage.Site + "/Default.aspx?RootFolder=%2fShared+Documents%2fProjects%2fAlpha&View=%7b" + View + "%7d").Part(heading);
        Assert.Contains(">Drafts", tree);
        Assert.Contains(">alpha plan.doc</a>", tree);
        Assert.DoesNotContain("draft1.txt", tree);
        Assert.DoesNotContain("report.2005.pdf", tree);
    }
}
