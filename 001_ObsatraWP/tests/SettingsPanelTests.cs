/// <summary>The browsers' settings panel and the About panel, in the example page's tool pane.</summary>
public class SettingsPanelTests
{
    /// <summary>
    /// Opens a part's settings panel by posting its ID as the selected web part.
    /// </summary>
    private static BrowserPage OpenPanel(string partId)
    {
        return new BrowserPage("/Default.aspx").Submit(new() { ["MSOTlPn_SelectedWpId"] = partId });
    }

    /// <summary>
    /// Selects the option in the list that holds it and posts back with that list as __EVENTTARGET,
    /// as its change event does, so the page is redrawn for the new choice.
    /// </summary>
    private static BrowserPage Choose(BrowserPage page, string option)
    {
        string list = page.FieldOf(option);
        return page.Submit(new() { [list] = option, ["__EVENTTARGET"] = list });
    }

    [Fact]
    public void AppliedSettingsRebuildTheTreeAndLastForTheSession()
    {
        var page = BrowserTests.Apply(new BrowserPage("/Default.aspx"), "DocBrowserDyn",
            new() { ["_self"] = "_self", ["Hide the file count"] = "on", ["ToolPane$ctl00$txtbDepth"] = "2" });
        // An empty MSOTlPn_SelectedWpId means the tool pane has closed.
        Assert.Contains("name=\"MSOTlPn_SelectedWpId\" id=\"MSOTlPn_SelectedWpId\" value=\"\"", page.Html);
        // A fresh GET with the same client, and so the same cookies, must still show depth 2, the
        // _self target and no counts: applied settings last for the session.
        string tree = page.Get("/Default.aspx").Part("<h3>Dynamic Document Library Browser");
        Assert.Contains(">Alpha</a>", tree);
        Assert.Contains("<a href=\"/Shared Documents/readme.txt\" target=\"_self\">readme.txt</a>", tree);
        Assert.DoesNotContain("(6)", tree);
    }

    [Theory]
    [InlineData("DocBrowser", "<h3>Document Library Browser")]
    [InlineData("DocBrowserDyn", "<h3>Dynamic Document Library Browser")]
    public void ChangingTheLanguageRelabelsThePanelAndLasts(string id, string heading)
    {
        var page = Choose(OpenPanel(id), "FR");
        Assert.Contains("<legend>Param&#232;tres</legend>", page.Html);
        // Choosing a library while in French keeps the French labels and selects that library's
        // default view.
        page = Choose(page, "Old Reports");
        Assert.Contains(">Masquer les fichiers</label>", page.Html);
        Assert.Contains("<option selected=\"selected\" value=\"6c4f0e35-8d2a-4b97-c3e1-9a5b7d2f4c39\">All Documents (default view)</option>", page.Html);
        page = Choose(page, "GE");
        Assert.Contains(">Dateien ausblenden</label>", page.Html);
        Assert.Contains("<span>Dokumentbibliothek wählen</span>", page.Html);
        page = Choose(page, "US");
        Assert.Contains(">Hide the files</label>", page.Html);
        Assert.DoesNotContain("Error", page.Html);
        // Applying after the language round trip must still use Old Reports, chosen along the way.
        string tree = page.Submit(new() { ["ToolPane$Apply"] = "Apply" }).Part(heading);
        Assert.Contains(">Old Reports (1)</a>", tree);
    }

    [Fact]
    public void DepthThatIsNotOneDigitIsRefused()
    {
        // Twelve is two digits, so it is refused: the panel stays open and keeps the value typed.
        var page = BrowserTests.Apply(new BrowserPage("/Default.aspx"), "DocBrowser", new() { ["ToolPane$ctl00$txtbDepth"] = "12" });
        Assert.Contains("Please enter a single digit (0-9)", page.Html);
        Assert.Contains("id=\"MSOTlPn_SelectedWpId\" value=\"DocBrowser\"", page.Html);
        Assert.Contains("value=\"12\"", page.Html);
    }

    [Fact]
    public void ViewListMarksTheDefaultViewAndSelectsTheStoredOne()
    {
        var page = OpenPanel("DocBrowser");
        // The library's default view is marked and selected while none is stored, and Explorer
        // View is not offered.
        Assert.Contains("<option selected=\"selected\" value=\"0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a61\">All Documents (default view)</option>", page.Html);
        Assert.DoesNotContain("Explorer View", page.Html);
        // Choosing By Author and reopening the panel must show it selected, so the list follows
        // the stored view, not the default.
        BrowserTests.Apply(page, "DocBrowser", new() { ["0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a62"] = "0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a62" });
        page.Submit(new() { ["MSOTlPn_SelectedWpId"] = "DocBrowser" });
        Assert.Contains("<option selected=\"selected\" value=\"0b1f7a2e-3c4d-4e5f-8a9b-1c2d3e4f5a62\">By Author</option>", page.Html);
    }

    [Fact]
    public void AttachListHoldsOnlyTheListViewPartsOfTheChosenLibrary()
    {
        var page = OpenPanel("DocBrowserDyn");
        Assert.Contains("<option value=\"SharedDocumentsView\">Shared Documents</option>", page.Html);
        // Private Documents has no list view part on the page, so the attach list falls back to
        // its message.
        page = Choose(page, "Private Documents");
        Assert.DoesNotContain("SharedDocumentsView", page.Html);
        Assert.Contains("No Doc Lib webpart to attach ...", page.Html);
    }

    [Fact]
    public void AboutPanelShowsTheAssemblyVersion()
    {
        var page = OpenPanel("DocBrowser");
        Assert.Contains("<legend>About</legend>", page.Html);
        Assert.Contains("<STRONG>Current version</STRONG> : 1.0", page.Html);
    }
}
