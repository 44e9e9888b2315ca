/*
 * Builds a lazily loaded tree of one SharePoint document library's folders, and optionally its
 * files, for a page control. The constructor copies display options from the IMultiParameter and
 * hooks the node-open and pre-render events. On pre-render with no nodes, LoadDataFromStart builds
 * the root, fills its first level and pre-expands folders to the configured depth. Later, opening
 * an empty Folder or Root node reads the folder URL packed into the node's Value, resolves the
 * SPFolder by walking down from the library root, and fills that node. InitDataFromDocLib must run
 * before any fill, because it sets docLib and view.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using Obsatra.WP.Utility;
using System.Data.SqlClient;
using FunkeLab;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;

namespace Obsatra.WP
{
    public class TreeViewDocLib : MyTreeView
    {
        /// <summary>
        /// Trace category for the warning that logs the web URL in the constructor.
        /// </summary>
        private const string TRACE_CLASS_ID = "TreeViewDocLib";

        /// <summary>
        /// The library being shown. It is set through DocLibrary or, when still null, looked up by
        /// title in InitDataFromDocLib.
        /// </summary>
        private SPList _doclibrary;
        private IMultiParameter _Param;

        /// <summary>
        /// Image folder path. Folder icons are built by appending "\folder.gif" or
        /// "\folderopen.gif" to it.
        /// </summary>
        private string _classressource;
        private SPWeb _currentWeb;

        string txt = "";
        string sMsgError = string.Empty;
        MyTreeView TreeView = new MyTreeView();

        /// <summary>
        /// Set by InitDataFromDocLib and read by the fill and link methods, so that method has to
        /// run before them.
        /// </summary>
        SPDocumentLibrary docLib = null;
        SPView view = null;
        SPWeb Web = null;
        bool hideFiles = false;
        /// <summary>
        /// These defaults are overwritten in the constructor by SetInternalValue.
        /// </summary>
        bool hideCount = true;
        bool hideExtension = false;
        /// <summary>
        /// 0 leaves the root closed, 1 opens the root only, and a value n &gt; 1 also fills and
        /// opens folder levels below it through ManageOpenFolderDepth.
        /// </summary>
        int depthopenfolder = 1;
        string idwpdoclib = string.Empty;
        string requestGet = string.Empty;
        bool dosync = false;
        /// <summary>
        /// Frame name for every link. It stays empty unless the parameter gives a non-empty name.
        /// </summary>
        string targetName = string.Empty;
        bool openfolderDocLib = false;
        bool bOpenEvent = false;

        string[] arrRootFolder = { };
        int iPosRootFolder = 0;

        /// <summary>
        /// Only the names matter: ToString() gives "Folder", "File" or "Root", which prefixes each
        /// node's Value and is matched with StartsWith or Split.
        /// </summary>
        private enum eTypeItem
        {
            Folder = 0,
            File = 1,
            Root = 3
        }

        /// <summary>
        /// Compared with the FSObjType field of a list item, where "1" marks a folder.
        /// </summary>
        private const string ISFOLDER = "1";
        private const string ISFILE = "0";


        /// <summary>
        /// Web must be non-null, since its Url is traced here. ImagesFolder is set through the type
        /// name, so the value is shared by every MyTreeView.
        /// </summary>
        public TreeViewDocLib(string ImagePath, SPWeb Web, IMultiParameter Param)
        {
            // Utilisation du répertoire passé pour les icônes
            FunkeLab.MyTreeView.ImagesFolder = ImagePath;

            _classressource = ImagePath;

            _currentWeb = Web;
            _Param = Param;
            this.Context.Trace.Warn(TRACE_CLASS_ID, "Web debug: " + _currentWeb.Url);

            SetInternalValue();

            // Node opening drives lazy loading, and pre-render builds the initial tree.
            this.OnNodeOpen += new MyTreeView.OnNodeOpenEventHandler(TreeViewDocLib_OnNodeOpen);
            this.PreRender += new EventHandler(TreeViewDocLib_PreRender);
        }

       #region properties
        public SPList DocLibrary
        {
            get
            {
                return _doclibrary;
            }
            set
            {
                // Title and default view ID go to ViewState so they survive across requests;
                // InitDataFromDocLib finds the list again by this title when _doclibrary is null.
                // A null value throws here.
                _doclibrary = value;
                docLibName = _doclibrary.Title;
                docLibViewId = _doclibrary.DefaultView.ID.ToString();
            }
        }
        public String ClassRessource
        {
            get
            {
                return _classressource;
            }
            set
            {
                _classressource = value;
            }
        }
        // Le nom de la librairie de document
        private string docLibName
        {
            get
            {
                if (this.ViewState["docLibName"] != null) return this.ViewState["docLibName"].ToString();
                else return string.Empty;
            }
            set
            {
                this.ViewState["docLibName"] = value;
            }
        }
        // Identifiant de la vue par défaut
        private string docLibViewId
        {
            get
            {
                if (this.ViewState["docLibViewId"] != null) return this.ViewState["docLibViewId"].ToString();
                else return string.Empty;
            }
            set
            {
                this.ViewState["docLibViewId"] = value;
            }
        }

        public SPWeb CurrentWeb
        {
            get
            {
                return _currentWeb;
            }
            set
            {
                _currentWeb = value;
            }
        }
#endregion

        #region methods
        /// <summary>
        /// Fills a Folder or Root node on its first opening. File nodes match neither prefix and
        /// are ignored.
        /// </summary>
        void TreeViewDocLib_OnNodeOpen(ref MyTreeViewItem Item)
        {
            if (Item.Value.StartsWith(eTypeItem.Folder.ToString()))
            {
                Item.Image = _classressource + "\\folderopen.gif";
                bOpenEvent = true;
                // Only an empty node is filled, so reopening a node already loaded, by an earlier
                // open or by ManageOpenFolderDepth, does not add its children twice.
                if(Item.Items.Count == 0)
                {
                    InitDataFromDocLib();
                    // Value is "Type:name:url", and index 2 is the folder's URL. For example
                    // "Folder:A:Shared Documents/A" yields "Shared Documents/A".
                    string[] temp = Item.Value.Split(':');
                    string value = temp[2];
                    SPFolder oFld = GetSPFolderByPath(value);
                    FillThisFolderWithItems(Item, oFld);
                }
            }

            // The root keeps the library's own image, and only its contents are loaded.
            if (Item.Value.StartsWith(eTypeItem.Root.ToString()))
            {
                bOpenEvent = true;
                if(Item.Items.Count == 0)
                {
                    InitDataFromDocLib();
                    string[] temp = Item.Value.Split(':');
                    string value = temp[2];
                    SPFolder oFld = GetSPFolderByPath(value);
                    FillThisFolderWithItems(Item, oFld);
                }
            }           
        }

        /// <summary>
        /// The whole tree is built only when no nodes exist yet; otherwise the existing nodes
        /// render as they are.
        /// </summary>
        void TreeViewDocLib_PreRender(object sender, EventArgs e)
        {
            if (this.Items.Count == 0)
            {
                this.Items.Clear();
                LoadDataFromStart();
            }
        }

        private void SetInternalValue()
        {
            depthopenfolder = _Param.DepthOpenFolder;
            hideCount = _Param.HideCount;
            hideFiles = _Param.HideFiles;
            hideExtension = _Param.HideExtension;
            openfolderDocLib = _Param.OpenFolderDocLib;
            if (_Param.TargetName != string.Empty)
                targetName = _Param.TargetName;

        }

        /// <summary>
        /// Example with depthopenfolder = 2: the root is filled and opened, each first-level folder
        /// is filled and opened if it has children, and second-level folders are filled but left
        /// closed.
        /// </summary>
        private void LoadDataFromStart()
        {
            this.Items.Clear();
            InitDataFromDocLib();

            MyTreeViewItem oFld = new MyTreeViewItem();
            FillTheRootFolder(oFld);
            this.Items.Add(oFld);

            if (depthopenfolder != 0)
            {
                FillThisFolderWithItems(oFld, _doclibrary.RootFolder);
                oFld.Open = true;

                if (depthopenfolder > 1)
                    ManageOpenFolderDepth(oFld, depthopenfolder);
            }
        }

        /// <summary>
        /// Resolves the library from the current web by the title kept in ViewState when the field
        /// is null. It then sets docLib and view. It returns true whenever it does not throw.
        /// </summary>
        private bool InitDataFromDocLib()
        {
            string TRACE_METHOD_ID = "TreeViewDocLib_InitDataFromDocLib";
            try
            {
                if (_doclibrary == null)
                {
                    this.Context.Trace.Warn("_currentWeb", _currentWeb.Url);
                    Web = _currentWeb;
                    SPSite site = Web.Site;
                    // Denied access raises an exception instead of redirecting, and the list
                    // lookup is limited to lists the current user can see, with root folders
                    // included.
                    site.CatchAccessDeniedException = true;
                    Web.Lists.ListsForCurrentUser = true;
                    Web.Lists.IncludeRootFolder = true;

                    _doclibrary = Web.Lists[docLibName];
                }

                // The cast throws when the list is not a document library. Like a failed title
                // lookup, that error is wrapped below.
                docLib = (SPDocumentLibrary)_doclibrary;
                view = _doclibrary.DefaultView;
            }

            catch (Exception e)
            {
                // Every failure surfaces as an exception whose message is "FillTreeView", with the
                // cause as inner exception.
                throw new Exception("FillTreeView", e);
            }

            return true;
        }

        private void FillTheRootFolder(MyTreeViewItem pRoot)
        {
            if (hideCount)
                pRoot.Text = this.Context.Server.HtmlEncode(string.Format("{0}", _doclibrary.Title));
            else
                pRoot.Text = this.Context.Server.HtmlEncode(string.Format("{0} ({1})", _doclibrary.Title, docLib.Items.Count));
            pRoot.Image = _doclibrary.ImageUrl;
            // The root's URL is what GetSPFolderByPath receives when the root is opened. A single
            // segment there returns the root folder itself.
            pRoot.Value = eTypeItem.Root.ToString() + ":" + _doclibrary.RootFolder.Name + ":" + _doclibrary.RootFolder.Url;
            // Marks the root as expandable, so opening it raises OnNodeOpen.
            pRoot.LoadOnExpand = true;

            // When set, clicking opens the library's default view on this folder in targetName;
            // otherwise "#" makes the label inert.
            if (openfolderDocLib)
            {
                // Put this item root clickable to ....
                pRoot.Link = getQueryFolderDocExplore(docLib.RootFolder);
                pRoot.TargetFrame = targetName;
            }
            else
                pRoot.Link = "#";
        }

        private void FillThisFolderWithItems(MyTreeViewItem pFolder, SPFolder pSPfolder)
        {
            try
            {
                // With files hidden, subfolders come from SortSPFolder in name order, and the _t,
                // _w and Forms folders are skipped.
                if (hideFiles)
                {
                    SPFolder[] arrsortedfolders = Obsatra.WP.Utility.SortSPFolder.GetSortedArrayFromCollection(pSPfolder.SubFolders);
                    foreach (SPFolder subFolder in arrsortedfolders)
                    {
                        if (CorrectFolder(subFolder))
                            CreateNewFolderTv(pFolder, subFolder);
                    }
                }
                else
                {
                    // Otherwise items come in the order of the default view restricted to this
                    // folder. Here folders are added without the CorrectFolder filter.
                    foreach (SPListItem itm in docLib.GetItemsInFolder(DocLibrary.DefaultView, pSPfolder))
                    {
                        if (itm["FSObjType"].ToString() == ISFOLDER)
                        {
                            // The FileRef value is used as the key into the parent's SubFolders.
                            SPFolder f = pSPfolder.SubFolders[itm["FileRef"].ToString()];
                            CreateNewFolderTv(pFolder, f);
                        }
                        else
                            if (!hideFiles)
                            {
                                SPFile ofile = itm.File;
                                MyTreeViewItem oitem = new MyTreeViewItem();
                                // File values use "/" instead of ":", so they never match the
                                // Folder or Root prefixes used by OnNodeOpen and
                                // ManageOpenFolderDepth.
                                oitem.Value = eTypeItem.File.ToString() + "/" + ofile.Name;
                                // With hideExtension, "report.pdf" is shown as "report", and a
                                // name without a dot is shown whole. A name like ".config" becomes
                                // an empty label.
                                int extensionPos = ofile.Name.LastIndexOf(".");
                                if (!hideExtension || extensionPos < 0)
                                    oitem.Text = this.Context.Server.HtmlEncode(string.Format("{0}", ofile.Name));
                                else
                                    oitem.Text = this.Context.Server.HtmlEncode(string.Format("{0}", ofile.Name.Substring(0, extensionPos)));
                                // IconUrl is treated as a file name under the shared layouts
                                // images path.
                                oitem.Image = "/_layouts/images/" + ofile.IconUrl;

                                oitem.Link = ofile.ServerRelativeUrl;
                                oitem.TargetFrame = targetName;
                                pFolder.Items.Add(oitem);
                            }
                    }
                }
            }

            catch (Exception e)
            {
                throw new Exception("FillThisFolderWithItems", e);
            }
        }

        private void CreateNewFolderTv(MyTreeViewItem pFolder, SPFolder subFolder)
        {
            MyTreeViewItem oFld = new MyTreeViewItem();

            if (hideCount)
                oFld.Text = this.Context.Server.HtmlEncode(string.Format("{0}", subFolder.Name));
            else
            {
                int total = 0;
                // Example: a folder holding 3 files plus a subfolder with 2 files is shown as
                // "Name (5)". Folders themselves are not counted.
                GetTotalCount(subFolder, ref total);
                oFld.Text = this.Context.Server.HtmlEncode(string.Format("{0} ({1})", subFolder.Name, total));
            }

            oFld.Image = _classressource + "\\folder.gif";
            oFld.Value = "" + eTypeItem.Folder.ToString() + ":" + subFolder.Name + ":" + subFolder.Url;

            // The expand marker appears only when opening could add nodes. With files hidden only
            // subfolders count, so a folder holding just files looks like a leaf.
            if (hideFiles)
            {
                if (subFolder.SubFolders.Count != 0)
                    oFld.LoadOnExpand = true;
            }
            else if (subFolder.SubFolders.Count != 0 || subFolder.Files.Count != 0)
                oFld.LoadOnExpand = true;

            if (openfolderDocLib)
            {
                // Put this item folder clickable to ....

                oFld.Link = getQueryFolderDocExplore(subFolder);
                oFld.TargetFrame = targetName;
            }
            else
                oFld.Link = "#";


            pFolder.Items.Add(oFld);
        }

        /// <summary>
        /// Applies images and open state top-down, filling each Folder child and recursing with
        /// pDepthLevel - 1 until it reaches 0. The children of the last level are filled but not
        /// opened.
        /// </summary>
        private void ManageOpenFolderDepth(MyTreeViewItem oTreeItem, int pDepthLevel)
        {
            if (depthopenfolder == 0)
                oTreeItem.Open = false;
            else
            {
                if (pDepthLevel == 0)
                    return;

                // Ce n'est pas la Root
                if (oTreeItem.Value.Split(':')[0] != eTypeItem.Root.ToString())
                {
                    if (depthopenfolder > pDepthLevel - 1)
                    {
                        // Il y a des enfants on l'ouvre et on met le bon image
                        if (oTreeItem.Items.Count != 0)
                        {
                            oTreeItem.Open = true;
                            oTreeItem.Image = _classressource + "\\folderopen.gif";
                        }
                        else // Le dossier est vide, on met le bon image
                        {
                            oTreeItem.Image = _classressource + "\\folder.gif";
                        }
                    }
                    else // Le dossier est fermé, on met le bon image
                    {
                        oTreeItem.Image = _classressource + "\\folder.gif";
                    }
                }

                foreach (MyTreeViewItem item in oTreeItem.Items)
                {
                    // File children are skipped; only folder nodes are filled and recursed into.
                    if (item.Value.StartsWith(eTypeItem.Folder.ToString()))
                    {
                        string[] temp = item.Value.Split(':');
                        string value = temp[2];

                        SPFolder oFld = GetSPFolderByPath(value);
                        FillThisFolderWithItems(item, oFld);
                        ManageOpenFolderDepth(item, pDepthLevel - 1);
                    }
                }
            }
        }

        /// <summary>
        /// True unless the name equals "_t", "_w" or "Forms", ignoring case.
        /// </summary>
        private bool CorrectFolder(SPFolder subFolder)
        {
            if (string.Compare(subFolder.Name, "_t", true) != 0
                && string.Compare(subFolder.Name, "_w", true) != 0
                && string.Compare(subFolder.Name, "Forms", true) != 0)
                return true;
            return false;
        }

        /// <summary>
        /// Adds file counts of this folder and every non-excluded descendant into Total. The caller
        /// must start Total at 0.
        /// </summary>
        private void GetTotalCount(SPFolder ofolder, ref int Total)
        {
            Total += ofolder.Files.Count;
            foreach (SPFolder oFld in ofolder.SubFolders)
            {
                if (CorrectFolder(oFld))
                    GetTotalCount(oFld, ref Total);
            }
        }

        private string getQueryDocExplore(SPFolder pFolder)
        {
            // Get the javascript to clear the Query
            string Query = string.Empty;
            Query = "javascript:ClearSearchTerm('" + SPEncode.UrlEncode(docLibViewId) + "');";

            string format = string.Format("RootFolder={0}&View=%7b{1}%7d", SPEncode.UrlEncode(pFolder.ServerRelativeUrl), SPEncode.UrlEncode(docLibViewId));

            // Getting the url of the current page to append the query string and the new url to go
            string currentUrl = this.Context.Request.Url.ToString();
            if (currentUrl.IndexOf("?") != -1)
                currentUrl = currentUrl.Substring(0, currentUrl.IndexOf("?"));

            Query = Query + "javascript:SubmitFormPost('" + currentUrl + "?" + format + "');javascript:return false;";
            return Query;
        }

        /// <summary>
        /// Uses the view field, so InitDataFromDocLib must have run first. The result is an
        /// absolute URL to the default view page.
        /// </summary>
        private string getQueryFolderDocExplore(SPFolder pFolder)
        {
            string TRACE_METHOD_ID = "TreeViewDocLib_getQueryFolderDocExplore";

            string format = string.Empty;
            format = String.Format("{0}/{1}", pFolder.ParentWeb.Url, DocLibrary.DefaultView.Url);
            // RootFolder carries the encoded server-relative folder path, and %7b/%7d are the
            // encoded braces around the upper-cased view GUID.
            format += String.Format("?RootFolder={0}&View=%7b{1}%7d"
                , SPEncode.UrlEncode(pFolder.ServerRelativeUrl), SPEncode.UrlEncode(view.ID.ToString()).ToUpper());
            return format;
        }

        private SPFolder GetSPFolderByPath(string pPath)
        {
            try
            {
                // Starting position 1 means the path's first segment is taken to be the root
                // folder itself.
                return GetSPFolderByName(docLib.RootFolder, pPath, 1);
            }
            catch (Exception e)
            {
                throw new Exception("GetSPFolderByName", e);
            }
        }

        /// <summary>
        /// Cette méthode retourne un folder Parent voulu.
        /// </summary>
        /// <param name="pfolder">Le point de départ de la recherche</param>
        /// <param name="pPath">La nouvelle position relative du folder par rapport au parent</param>
        /// <param name="pPosition">La position dans le tableau des path</param>
        /// <returns></returns>
        private SPFolder GetSPFolderByName(SPFolder pfolder, string pPath, int pPosition)
        {
            try
            {
                char[] delimiter = { '/' };
                string[] tempPath = pPath.Split(delimiter);
                // Example for "Docs/A/B": position 1 becomes 2, looking up "Docs/A" under the
                // root, then position 3 looks up "Docs/A/B" under A. At position 3 the path length
                // is reached and B is returned.
                if (pPosition != tempPath.Length)
                {
                    pPosition++;
                    string temp = string.Join("/", tempPath, 0, pPosition);
                    // The key is the cumulative path from the start, not the single segment name.
                    SPFolder s = pfolder.SubFolders[temp];
                    return GetSPFolderByName(s, pPath, pPosition);
                }
                else
                    return pfolder;
            }

            catch (Exception e)
            {
                // Each recursion level wraps again, so a failure deep in the path arrives as
                // nested exceptions.
                throw new Exception("GetSPFolderByName", e);
            }
        }

        #endregion
    }
}
