/// <summary>DocumentLibraryBrowser, DocumentLibraryBrowserDyn and ConsumerWebPart1 on the example page.</summary>
public class BrowserTests
{
    /// <summary>
    /// Headings that Part cuts each browser's HTML from.
    /// </summary>
    private const string Browser = "<h3>Document Library Browser", Dynamic = "<h3>Dynamic Document Library Browser";

    /// <summary>Opens the part's settings panel, changes its fields as a user does and applies them.</summary>
    internal static BrowserPage Apply(BrowserPage page, string partId, Dictionary<string, string> changes)
    {
        page.Submit(new() { ["MSOTlPn_SelectedWpId"] = partId });
        // Keys starting with ToolPane are already field names. Any other key is label or option
        // text, which FieldOf turns into a field name by reading the panel that the submit above
        // has just opened, so these two steps must stay in this order.
        var fields = changes.ToDictionary(c => c.Key.StartsWith("ToolPane") ? c.Key : page.FieldOf(c.Key), c => c.Value);
        // Naming the Apply button among the posted fields is what makes the changes take effect.
        fields["ToolPane$Apply"] = "Apply";
        return page.Submit(fields);
    }

    [Fact]
    public void WholeTreeShowsFoldersAndFilesInViewOrder()
    {
        string tree = new BrowserPage("/Default.aspx").Part(Browser);
        Assert.Contains("<img border=\"0\" src=\"/_layouts/images/itdl.gif\" /><a href=\"#\">Shared Documents (6)</a>", tree);
        // Projects comes before Archive here, though Archive sorts first, as the hide-files test
        // shows: the full tree follows the view's order.
        Assert.True(tree.IndexOf(">Projects (1)<") < tree.IndexOf(">Archive (1)<"));
        Assert.Contains(">Alpha (1)</a>", tree);
        Assert.Contains("<img border=\"0\" src=\"/_layouts/images/ictxt.gif\" /><a href=\"/Shared Documents/readme.txt\" target=\"_blank\">readme.txt</a>", tree);
        // A file without an extension, LICENSE, gets the generic icon.
        Assert.Contains("src=\"/_layouts/images/icgen.gif\" /><a href=\"/Shared Documents/LICENSE\"", tree);
        Assert.DoesNotContain("Forms", tree);
        Assert.DoesNotContain("Drafts", tree);
    }

    [Theory]
    [InlineData("DocBrowser", Browser)]
    [InlineData("DocBrowserDyn", Dynamic)]
    public void HideFilesListsSortedFoldersWithoutSystemFolders(string id, string heading)
    {
        string tree = Apply(new BrowserPage("/Default.aspx"), id, new() { ["Hide the files"] = "on" }).Part(heading);
        // The > 0 check matters because a missing Archive gives IndexOf -1, which is less than any
        // index of Projects.
        Assert.True(tree.IndexOf(">Archive") > 0 && tree.IndexOf(">Archive") < tree.IndexOf(">Projects"));
        Assert.DoesNotContain("readme", tree);
        Assert.DoesNotContain(">_t", tree);
        Assert.DoesNotContain(">_w", tree);
        Assert.DoesNotContain("Forms", tree);
    }

    [Theory]
    [InlineData("DocBrowser", Browser)]
    [InlineData("DocBrowserDyn", Dynamic)]
    public void HideCountHideExtensionAndDepthOne(string id, string heading)
    {
        // Depth 1 stops below the library's direct children, so Alpha, inside Projects, is left
        // out.
        string tree = Apply(new BrowserPage("/Default.aspx"), id,
            new() { ["Hide the file count"] = "on", ["Hide file extensions"] = "on", ["ToolPane$ctl00$txtbDepth"] = "1" }).Part(heading);
        Assert.Contains(">Shared Documents</a>", tree);
        Assert.Contains(">Projects</a>", tree);
        Assert.Contains(">readme</a>", tree);
        Assert.Contains(">LICENSE</a>", tree);
        Assert.DoesNotContain("Alpha", tree);
    }

    [Fact]
    public void OpenFolderDocLibLinksToTheChosenViewOfTheFolder()
    {
        // Options are chosen by their value: the By Author view's ID and the _self link target.
        string tree = Apply(new BrowserPage("/Default.aspx"), "DocBrowser", new()
        {
            ["Open folders in the document library"] = "on",
            ["0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a62"] = "0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a62",
            ["_self"] = "_self"
        }).Part(Browser);
        Assert.Contains("<a href=\"" + BrowserPage.Site + "/Shared Documents/Forms/ByAuthor.aspx?RootFolder=%2fShared+Documents%2fProjects&amp;View=%7b0B1F7A2E-3C4D-4E5F-8A9B-1C2D3E4F5A62%7d\" target=\"_self\">Projects (1)</a>", tree);
    }

    [Fact]
    public void MessagesForNoMissingAndDeniedLibrary()
    {
        var page = new BrowserPage("/Messages.aspx");
        // Splitting on the message and taking one from the piece count counts its occurrences: two
        // occurrences give three pieces, so 2.
        Assert.Equal(2, page.Part("<h3>No library").Split("No document library have been chosen").Length - 1);
        Assert.Contains("<a href=\"javascript:MSOTlPn_ShowToolPane(1,'UnsetDyn');\">", page.Html);
        Assert.Equal(2, page.Part("<h3>Missing library").Split("Your document library doesn't exist anymore").Length - 1);
        // A library the user may not read renders nothing at all, not even a message.
        Assert.Equal("", page.Part("<h3>Denied library").Trim());
    }

    [Fact]
    public void DynamicTreeLoadsAFolderOnceWhenOpened()
    {
        var page = new BrowserPage("/Default.aspx");
        Assert.Contains(">Shared Documents (6)</a>", page.Part(Dynamic));
        Assert.Contains(">Projects (3)</a>", page.Part(Dynamic));
        Assert.DoesNotContain("Alpha", page.Part(Dynamic));

        // Posting the tree's event with argument 0_0 toggles the same node each time: it opens and
        // loads Projects' children, closes on the second post and reopens on the third with Alpha
        // still there just once.
        page.PostBack("DocBrowserDyn$ctl00", "0_0");
        Assert.Contains(">Alpha (2)</a>", page.Part(Dynamic));
        Assert.Contains("<a href=\"/Shared Documents/Projects/overview.xls\" target=\"_blank\">overview.xls</a>", page.Part(Dynamic));
        Assert.Contains("folderopen.gif\" /><a href=\"#\">Projects (3)", page.Part(Dynamic));

        page.PostBack("DocBrowserDyn$ctl00", "0_0");
        Assert.DoesNotContain("Alpha", page.Part(Dynamic));
        page.PostBack("DocBrowserDyn$ctl00", "0_0");
        Assert.Single(System.Text.RegularExpressions.Regex.Matches(page.Part(Dynamic), ">Alpha"));
    }

    [Fact]
    public void DynamicTreeAtDepthZeroLoadsTheRootWhenOpened()
    {
        // At depth 0 only the root is drawn, closed with a + expander, and nothing below it is
        // loaded.
        var page = Apply(new BrowserPage("/Default.aspx"), "DocBrowserDyn", new() { ["ToolPane$ctl00$txtbDepth"] = "0" });
        Assert.Contains("alt=\"+\" /></a><img border=\"0\" src=\"/_layouts/images/itdl.gif\" /><a href=\"#\">Shared Documents (6)</a>", page.Part(Dynamic));
        Assert.DoesNotContain("Projects", page.Part(Dynamic));

        // Argument 0 opens the root itself, which must load its children without an error.
        page.PostBack("DocBrowserDyn$ctl00", "0");
        Assert.Contains(">Projects (3)</a>", page.Part(Dynamic));
        Assert.DoesNotContain("Error", page.Part(Dynamic));
    }

    [Fact]
    public void ConsumerShowsItsTextOrTheConnectedCellEncoded()
    {
        var page = Apply(new BrowserPage("/Default.aspx"), "Consumer", new() { ["ToolPane$ctl01$Text"] = "<i>Mine</i>" });
        Assert.Contains("&lt;i&gt;Mine&lt;/i&gt;", page.Part("<h3>Cell provider and consumer"));
        // Sending a cell from the provider replaces the consumer's own text, and the cell is
        // HTML-encoded, & included.
        page.Submit(new() { ["CellProvider"] = "<b>R&D</b>", ["Send"] = "Send" });
        Assert.Contains("&lt;b&gt;R&amp;D&lt;/b&gt;", page.Part("<h3>Cell provider and consumer"));
        Assert.DoesNotContain("Mine", page.Part("<h3>Cell provider and consumer"));
    }
}
