using System.Net;
using System.Text.RegularExpressions;

/// <summary>
/// Talks to a page of the example site as a browser does: GET it, then submit its form with the
/// fields a browser would send, changed as a user changes them.
/// </summary>
public class BrowserPage
{
    public static readonly string Site = Environment.GetEnvironmentVariable("EXAMPLE_URL") ?? "http://127.0.0.1:8082";
    private readonly HttpClient client = new HttpClient(new HttpClientHandler { CookieContainer = new CookieContainer() });
    public string Html = "";

    public BrowserPage(string path) { Get(path); }

    public BrowserPage Get(string path)
    {
        Html = client.GetStringAsync(Site + path).Result;
        return this;
    }

    /// <summary>Submits the form to its action, or to the URL a script posts it to.</summary>
    public BrowserPage Submit(Dictionary<string, string>? changes = null, string? action = null)
    {
        var fields = new Dictionary<string, string>();
        foreach (Match input in Regex.Matches(Html, "<input [^>]*>"))
        {
            string type = Attribute(input.Value, "type"), name = Attribute(input.Value, "name");
            if (type == "hidden" || type == "text" || (type == "checkbox" && input.Value.Contains("checked=\"checked\"")))
                fields[name] = type == "checkbox" ? "on" : WebUtility.HtmlDecode(Attribute(input.Value, "value"));
        }
        foreach (Match select in Regex.Matches(Html, "<select name=\"([^\"]+)\"[^>]*>(.*?)</select>", RegexOptions.Singleline))
        {
            Match option = Regex.Match(select.Groups[2].Value, "<option selected=\"selected\" value=\"([^\"]*)\"");
            if (!option.Success) option = Regex.Match(select.Groups[2].Value, "<option [^>]*value=\"([^\"]*)\"");
            if (option.Success) fields[select.Groups[1].Value] = WebUtility.HtmlDecode(option.Groups[1].Value);
        }
        foreach (var change in changes ?? new Dictionary<string, string>())
            if (change.Value == null) fields.Remove(change.Key); else fields[change.Key] = change.Value;
        string url = action ?? Site + "/" + WebUtility.HtmlDecode(Attribute(Regex.Match(Html, "<form [^>]*>").Value, "action"));
        var response = client.PostAsync(url, new FormUrlEncodedContent(fields)).Result;
        Html = response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result;
        return this;
    }

    public BrowserPage PostBack(string target, string argument)
    {
        return Submit(new Dictionary<string, string> { ["__EVENTTARGET"] = target, ["__EVENTARGUMENT"] = argument });
    }

    /// <summary>The name of the check box or text box whose label, or of the list one of whose options, is the text.</summary>
    public string FieldOf(string text)
    {
        Match label = Regex.Match(Html, "<label for=\"([^\"]+)\">" + Regex.Escape(text) + "</label>");
        if (label.Success) return Attribute(Regex.Match(Html, "<input [^>]*id=\"" + label.Groups[1].Value + "\"[^>]*>").Value, "name");
        return Regex.Match(Html, "<select name=\"([^\"]+)\"[^>]*>(?:(?!</select>).)*value=\"" + Regex.Escape(text) + "\"", RegexOptions.Singleline).Groups[1].Value;
    }

    /// <summary>The HTML of a web part: from its heading to the next one.</summary>
    public string Part(string heading)
    {
        return Regex.Match(Html, Regex.Escape(heading) + ".*?</h3>(.*?)(<h3>|</form>)", RegexOptions.Singleline).Groups[1].Value;
    }

    private static string Attribute(string tag, string name)
    {
        return Regex.Match(tag, "\\b" + name + "=\"([^\"]*)\"").Groups[1].Value;
    }
}
