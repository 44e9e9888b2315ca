/*
 * Checks the part that draws one tree per library of a web on Multi.aspx. Each test loads the
 * page, sometimes applies settings through BrowserTests.Apply, and compares the root titles that
 * Titles reads from the part's HTML. The settings' field names all share the ToolPane$ctl00$
 * prefix, so callers give only the last segment.
 */
using System.Text.RegularExpressions;

/// <summary>MultiDocumentLibraryBrowser on the example's Multi.aspx page.</summary>
public class MultiTests
{
    private const string Multi = "<h3>Multi Document Library Browser", Connected = "<h3>Connected Multi Document Library Browser";

    private static string[] Titles(string part)
    {
        // Matches each root node: a link whose script call ends with the argument '0', the
        // expander and icon images, then the title up to the space before its count. A title drawn
        // without a count is not matched.
        return Regex.Matches(part, "&#39;0&#39;\\)\"><img[^>]*></a><img[^>]*/><a href=\"#\">([^<(]+) \\(").Select(m => m.Groups[1].Value).ToArray();
    }

    private static BrowserPage Apply(Dictionary<string, string> changes)
    {
        return BrowserTests.Apply(new BrowserPage("/Multi.aspx"), "Multi", changes.ToDictionary(c => "ToolPane$ctl00$" + c.Key, c => c.Value));
    }

    [Fact]
    public void OneTreePerDocumentLibraryOfTheLocalWeb()
    {
        var page = new BrowserPage("/Multi.aspx");
        string part = page.Part(Multi);
        // Libraries appear in title order, all in a single table row.
        Assert.Equal(new[] { "Expense Forms", "Old Reports", "Pictures", "Shared Documents" }, Titles(part));
        Assert.DoesNotContain("ServerRelativeUrl", page.Html);
        Assert.Single(Regex.Matches(part, "<tr>"));
        Assert.Contains("<a href=\"/Pictures/team.jpg\" target=\"_blank\">team.jpg</a>", part);
    }

    [Theory]
    [InlineData("ListToInclude", "shared documents;PICTURES", "Pictures,Shared Documents")]
    [InlineData("ListToExclude", "Pictures;Old Reports", "Expense Forms,Shared Documents")]
    [InlineData("QuickLaunchOnly", "on", "Pictures,Shared Documents")]
    [InlineData("PictureLibraryOnly", "on", "Pictures")]
    [InlineData("FormLibraryOnly", "on", "Expense Forms")]
    [InlineData("DocumentLibraryOnly", "on", "Old Reports,Shared Documents")]
    public void ListFiltersTakeEffect(string setting, string value, string expected)
    {
        Assert.Equal(expected.Split(','), Titles(Apply(new() { [setting] = value }).Part(Multi)));
    }

    [Fact]
    public void RepeatColAndRepeatDirLayTheTreesOut()
    {
        // Four trees in two columns make two rows, so splitting on <tr> gives three pieces,
        // counting the text before the first row. Filling columns top to bottom puts Expense Forms
        // and Old Reports in the first column, so the first row holds Expense Forms and Pictures.
        string part = Apply(new() { ["RepeatCol"] = "2", ["RepeatDir"] = "Vertical" }).Part(Multi);
        string[] rows = part.Split("<tr>");
        Assert.Equal(3, rows.Length);
        Assert.Equal(new[] { "Expense Forms", "Pictures" }, Titles(rows[1]));
    }

    [Fact]
    public void ColumnNumberThatIsNotANumberIsRefused()
    {
        // A column count that is not a number keeps the panel open with its message and leaves the
        // layout at one row.
        var page = Apply(new() { ["RepeatCol"] = "x" });
        Assert.Contains("Column number : this value is not valid", page.Html);
        Assert.Contains("id=\"MSOTlPn_SelectedWpId\" value=\"Multi\"", page.Html);
        Assert.Single(Regex.Matches(page.Part(Multi), "<tr>"));
    }

    [Fact]
    public void WebIsChosenBySettingQueryStringOrConnectedCell()
    {
        string team = BrowserPage.Site + "/sites/team";
        Assert.Equal(new[] { "Team Documents" }, Titles(Apply(new() { ["WebSite"] = team }).Part(Multi)));
        Assert.Equal(new[] { "Team Documents" }, Titles(new BrowserPage("/Multi.aspx?UrlWSSdoc=" + team).Part(Multi)));

        var page = new BrowserPage("/Multi.aspx");
        Assert.Empty(Titles(page.Part(Connected)));
        string part = page.Submit(new() { ["SiteUrl"] = team, ["Send"] = "Send" }).Part(Connected);
        Assert.Equal(new[] { "Team Documents" }, Titles(part));
        Assert.Contains("<a href=\"/sites/team/Team Documents/roster.xls\" target=\"_blank\">roster.xls</a>", part);
    }

    [Fact]
    public void WrongUrlShowsItsMessage()
    {
        string part = new BrowserPage("/Multi.aspx?UrlWSSdoc=" + BrowserPage.Site + "/nowhere").Part(Multi);
        Assert.Contains("Error : <B>This site url is incorrect for the Multi Treeview WebPart</B>", part);
        Assert.Contains("MSOTlPn_ShowToolPane(1,'Multi')", part);
    }

    [Fact]
    public void OpeningAFolderInOneTreeLoadsIt()
    {
        var page = new BrowserPage("/Multi.aspx");
        Assert.DoesNotContain("Alpha", page.Html);
        string part = page.PostBack("Multi$ctl00$ctl03$ctl00", "0_0").Part(Multi);
        Assert.Single(Regex.Matches(part, ">Alpha \\(2\\)</a>"));
        Assert.Contains("folderopen.gif\" /><a href=\"#\">Projects (3)</a>", part);
        Assert.Equal(4, Titles(part).Length);
    }
}
