// Stand-in for the SharePoint object model: webs, lists, views, folders and files read from the
// XML file that the site's web.config names in appSettings "SharePointContent".
using System;
using System.Collections;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Xml.Linq;
using Microsoft.SharePoint.WebPartPages;

namespace Microsoft.SharePoint
{
    public enum SPRights { Read, ViewListItems }
    public enum SPBaseType { GenericList, DocumentLibrary }
    public enum SPListTemplateType { GenericList, DocumentLibrary, PictureLibrary, XMLForm, WebTemplateCatalog, WebPartCatalog, ListTemplateCatalog, DataSources }

    /// <summary>
    /// A site collection opened at a web's URL, or at a page's URL for the deepest web that holds
    /// it; an unknown URL throws.
    /// </summary>
    public class SPSite : IDisposable
    {
        private readonly XElement webElement;
        private readonly string webUrl;
        /// <summary>
        /// Stored but never read in this stub; in SharePoint it decides whether an access-denied
        /// error redirects the user to the access denied page.
        /// </summary>
        public bool CatchAccessDeniedException { get; set; }

        /// <summary>
        /// Reads the webs from the XML content file each time a site is made, where SharePoint
        /// opens them from its content database.
        /// </summary>
        public SPSite(string requestUrl)
        {
            string content = HttpContext.Current.Server.MapPath("~/" + ConfigurationManager.AppSettings["SharePointContent"]);
            string authority = HttpContext.Current.Request.Url.GetLeftPart(UriPartial.Authority);
            string wanted = requestUrl.TrimEnd('/');
            foreach (XElement web in XDocument.Load(content).Root.Elements("Web"))
            {
                string url = authority + ((string)web.Attribute("Url")).TrimEnd('/');
                bool exact = string.Equals(url, wanted, StringComparison.OrdinalIgnoreCase);
                bool pageOfWeb = requestUrl.EndsWith(".aspx", StringComparison.OrdinalIgnoreCase)
                    && wanted.StartsWith(url + "/", StringComparison.OrdinalIgnoreCase) && (webElement == null || url.Length > webUrl.Length);
                if (exact || pageOfWeb)
                {
                    webElement = web;
                    webUrl = url;
                }
            }
            if (webElement == null)
                throw new FileNotFoundException("There is no Web named \"" + requestUrl + "\".");
        }

        public SPWeb OpenWeb()
        {
            return new SPWeb(this, webElement, webUrl);
        }

        /// <summary>Nothing is held open here: the content is read anew for each site.</summary>
        public void Dispose() { }
    }

    public class SPWeb : IDisposable
    {
        public SPSite Site { get; private set; }
        public string Url { get; private set; }
        public SPListCollection Lists { get; private set; }
        public bool AllowUnsafeUpdates { get; set; }
        internal string ServerRelativeUrl { get; private set; }

        internal SPWeb(SPSite site, XElement web, string url)
        {
            Site = site;
            Url = url;
            ServerRelativeUrl = ((string)web.Attribute("Url")).TrimEnd('/');
            Lists = new SPListCollection(web.Elements("List").Select(l => (string)l.Attribute("Template") == "GenericList" ? new SPList(this, l) : new SPDocumentLibrary(this, l)).ToList());
        }

        public void Dispose() { }

        /// <summary>The web parts on the current page.</summary>
        public SPWebPartCollection GetWebPartCollection(string strUrl, Storage storage)
        {
            var parts = new SPWebPartCollection();
            CollectParts((Page)HttpContext.Current.Handler, parts);
            return parts;
        }

        private static void CollectParts(Control control, SPWebPartCollection parts)
        {
            foreach (Control child in control.Controls)
            {
                if (child is WebPart) parts.Add((WebPart)child);
                CollectParts(child, parts);
            }
        }
    }

    public class SPListCollection : IEnumerable
    {
        private readonly List<SPList> lists;
        /// <summary>
        /// Ignored in this stub, where every list builds its root folder.
        /// </summary>
        public bool IncludeRootFolder { get; set; }
        /// <summary>When set, the lists that the user may not read are left out.</summary>
        public bool ListsForCurrentUser { get; set; }

        internal SPListCollection(List<SPList> lists) { this.lists = lists; }

        /// <summary>
        /// A missing title gives null in this stub, unlike SharePoint, which throws an
        /// ArgumentException.
        /// </summary>
        public SPList this[string title] { get { return lists.FirstOrDefault(l => l.Title == title); } }
        public SPList this[Guid id] { get { return lists.First(l => l.ID == id); } }

        public IEnumerator GetEnumerator()
        {
            return lists.Where(l => !ListsForCurrentUser || !l.ReadDenied).GetEnumerator();
        }
    }

    public class SPList
    {
        public Guid ID { get; private set; }
        public string Title { get; private set; }
        public SPListTemplateType BaseTemplate { get; private set; }
        public bool OnQuickLaunch { get; private set; }
        public SPFolder RootFolder { get; private set; }
        public SPViewCollection Views { get; private set; }
        internal bool ReadDenied { get; private set; }

        internal SPList(SPWeb web, XElement list)
        {
            ID = new Guid((string)list.Attribute("ID"));
            Title = (string)list.Attribute("Title");
            BaseTemplate = (SPListTemplateType)Enum.Parse(typeof(SPListTemplateType), (string)list.Attribute("Template"));
            OnQuickLaunch = (bool?)list.Attribute("OnQuickLaunch") ?? false;
            ReadDenied = (bool?)list.Attribute("ReadDenied") ?? false;
            string url = (string)list.Attribute("Url");
            RootFolder = new SPFolder(web, list, url, url);
            Views = new SPViewCollection(list.Elements("View").Select(v => new SPView(v, url)).ToList());
        }

        public SPBaseType BaseType { get { return BaseTemplate == SPListTemplateType.GenericList ? SPBaseType.GenericList : SPBaseType.DocumentLibrary; } }
        /// <summary>
        /// Fixed for every list in this stub, while SharePoint gives an icon that depends on the
        /// list's template.
        /// </summary>
        public string ImageUrl { get { return "/_layouts/images/itdl.gif"; } }
        public SPView DefaultView { get { return Views.Cast<SPView>().First(v => v.DefaultView); } }
        public SPPermissionCollection Permissions { get { return new SPPermissionCollection(this); } }

        /// <summary>Every file of the list, in all its folders.</summary>
        public SPListItemCollection Items
        {
            get { return new SPListItemCollection(RootFolder.AllFolders().SelectMany(f => f.Files.Cast<SPFile>()).Select(f => new SPListItem(f, null)).ToList()); }
        }
    }

    public class SPDocumentLibrary : SPList
    {
        internal SPDocumentLibrary(SPWeb web, XElement list) : base(web, list) { }

        /// <summary>A folder's subfolders, then its files; system folders are not list items.</summary>
        public SPListItemCollection GetItemsInFolder(SPView view, SPFolder folder)
        {
            var items = folder.SubFolders.Cast<SPFolder>().Where(f => !f.IsSystem).Select(f => new SPListItem(null, f)).ToList();
            items.AddRange(folder.Files.Cast<SPFile>().Select(f => new SPListItem(f, null)));
            return new SPListItemCollection(items);
        }
    }

    public class SPPermissionCollection
    {
        private readonly SPList list;
        internal SPPermissionCollection(SPList list) { this.list = list; }

        public void CheckPermissions(SPRights rights)
        {
            // The rights asked for are ignored in this stub: only the list's ReadDenied flag is
            // tested, while SharePoint checks the rights passed.
            if (list.ReadDenied) throw new UnauthorizedAccessException("Access denied to " + list.Title);
        }
    }

    public class SPView
    {
        public Guid ID { get; private set; }
        public string Title { get; private set; }
        public string Url { get; private set; }
        public bool DefaultView { get; private set; }
        public bool Hidden { get; private set; }

        internal SPView(XElement view, string listUrl)
        {
            ID = new Guid((string)view.Attribute("ID"));
            Title = (string)view.Attribute("Title");
            Url = listUrl + "/" + (string)view.Attribute("Url");
            DefaultView = (bool?)view.Attribute("Default") ?? false;
            Hidden = (bool?)view.Attribute("Hidden") ?? false;
        }
    }

    public class SPViewCollection : IEnumerable
    {
        private readonly List<SPView> views;
        internal SPViewCollection(List<SPView> views) { this.views = views; }
        public SPView this[Guid id] { get { return views.First(v => v.ID == id); } }
        public IEnumerator GetEnumerator() { return views.GetEnumerator(); }
    }

    public class SPFolder
    {
        public SPWeb ParentWeb { get; private set; }
        public string Name { get; private set; }
        /// <summary>The folder's URL relative to its web, such as "Shared Documents/Projects".</summary>
        public string Url { get; private set; }
        public SPFolderCollection SubFolders { get; private set; }
        public SPFileCollection Files { get; private set; }
        internal bool IsSystem { get; private set; }

        internal SPFolder(SPWeb web, XElement element, string name, string url)
        {
            ParentWeb = web;
            Name = name;
            Url = url;
            IsSystem = (bool?)element.Attribute("System") ?? false;
            SubFolders = new SPFolderCollection(element.Elements("Folder").Select(f => new SPFolder(web, f, (string)f.Attribute("Name"), url + "/" + (string)f.Attribute("Name"))).ToList());
            Files = new SPFileCollection(element.Elements("File").Select(f => new SPFile(this, (string)f.Attribute("Name"))).ToList());
        }

        public string ServerRelativeUrl { get { return ParentWeb.ServerRelativeUrl + "/" + Url; } }

        internal IEnumerable<SPFolder> AllFolders()
        {
            return new[] { this }.Concat(SubFolders.Cast<SPFolder>().Where(f => !f.IsSystem).SelectMany(f => f.AllFolders()));
        }
    }

    public class SPFolderCollection : IEnumerable
    {
        private readonly List<SPFolder> folders;
        internal SPFolderCollection(List<SPFolder> folders) { this.folders = folders; }

        public int Count { get { return folders.Count; } }
        public SPFolder this[int index] { get { return folders[index]; } }

        /// <summary>A subfolder by its name, its web-relative URL or its server-relative URL.</summary>
        public SPFolder this[string url]
        {
            get
            {
                string key = url.Trim('/');
                SPFolder folder = folders.FirstOrDefault(f => f.Name == key || f.Url == key || f.ServerRelativeUrl.Trim('/') == key);
                if (folder == null) throw new ArgumentException("No folder at " + url);
                return folder;
            }
        }

        public IEnumerator GetEnumerator() { return folders.GetEnumerator(); }
    }

    public class SPFile
    {
        private readonly SPFolder folder;
        public string Name { get; private set; }
        internal SPFile(SPFolder folder, string name) { this.folder = folder; Name = name; }

        public string ServerRelativeUrl { get { return folder.ServerRelativeUrl + "/" + Name; } }

        /// <summary>The icon's file name, from the extension: "icdoc.gif" for a .doc, "icgen.gif" without one.</summary>
        public string IconUrl
        {
            get
            {
                // Any extension becomes an icon name here, so an unknown .xyz gives icxyz.gif,
                // where SharePoint maps extensions through its icon table and falls back to
                // icgen.gif.
                string extension = Path.GetExtension(Name).TrimStart('.').ToLowerInvariant();
                return "ic" + (extension == "" ? "gen" : extension) + ".gif";
            }
        }
    }

    public class SPFileCollection : IEnumerable
    {
        private readonly List<SPFile> files;
        internal SPFileCollection(List<SPFile> files) { this.files = files; }
        public int Count { get { return files.Count; } }
        public IEnumerator GetEnumerator() { return files.GetEnumerator(); }
    }

    /// <summary>A file or a folder of a list, with the fields FSObjType ("1" for a folder) and FileRef.</summary>
    public class SPListItem
    {
        private readonly SPFolder folder;
        public SPFile File { get; private set; }
        internal SPListItem(SPFile file, SPFolder folder) { File = file; this.folder = folder; }

        public object this[string field]
        {
            get
            {
                if (field == "FSObjType") return folder != null ? "1" : "0";
                if (field == "FileRef") return folder != null ? folder.ServerRelativeUrl : File.ServerRelativeUrl;
                // Only FSObjType and FileRef are known here; SharePoint serves any field.
                throw new ArgumentException("Unknown field " + field);
            }
        }
    }

    public class SPListItemCollection : IEnumerable
    {
        private readonly List<SPListItem> items;
        internal SPListItemCollection(List<SPListItem> items) { this.items = items; }
        public int Count { get { return items.Count; } }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }
}

namespace Microsoft.SharePoint.Utilities
{
    public static class SPEncode
    {
        public static string HtmlEncode(string s) { return HttpUtility.HtmlEncode(s); }
        public static string HtmlEncodePreserveSpaces(string s) { return HttpUtility.HtmlEncode(s).Replace(" ", "&nbsp;").Replace("\n", "<br>"); }
        public static string UrlEncode(string s) { return HttpUtility.UrlEncode(s); }
        public static string ScriptEncode(string s) { return HttpUtility.JavaScriptStringEncode(s); }
    }
}

namespace Microsoft.SharePoint.WebControls
{
    public static class SPControl
    {
        public static SPWeb GetContextWeb(HttpContext context)
        {
            // Opens a new site from the request URL on each call, where SharePoint hands back the
            // web already held by the request's context.
            return new SPSite(context.Request.Url.GetLeftPart(UriPartial.Path)).OpenWeb();
        }
    }
}
