/*
 * Renders a SharePoint document library as a tree of folders and, unless hidden, files inside a
 * web part, using the FunkeLab tree control. CreateChildControls creates the tree and hooks its
 * open, close and pre-render events. At the tree's pre-render, the tree is either built from the
 * library root down to DepthOpenFolder levels or, when attached to a list view web part, reopened
 * along the RootFolder path named in the request. Each node stores its kind and server path in its
 * Value string, and the open handler splits that string to find the SPFolder whose children it
 * loads on demand. Errors collect as HTML in sMsgError, and a non-empty message replaces the tree
 * at render time.
 */
using System;
using System.ComponentModel;
using System.Xml.Serialization;
using System.Runtime.InteropServices;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using System.IO;

using Obsatra.WP.Utility;


namespace Obsatra.WP
{
    /// <summary>
    /// Properties with WebPartStorage Shared are saved for all users and Text is saved per user.
    /// DoSync is not stored, so a value set on it lasts only for the request in which it is set.
    /// </summary>
    [DefaultProperty("Text"),
    ToolboxData("<{0}:DocumentLibraryBrowserDyn runat=server></{0}:DocumentLibraryBrowserDyn>"),
    XmlRoot(Namespace = "DocumentLibraryBrowserDyn")]
    public class DocumentLibraryBrowserDyn : Microsoft.SharePoint.WebPartPages.WebPart, IDocumentLibraryBrowser
    {
        /// <summary>
        /// Starting value of Text, matching its DefaultValue attribute.
        /// </summary>
        private const string defaultText = "Obsatra Dynamic Document Library Browser ";
        /// <summary>
        /// Values of the SharePoint FSObjType field. The fill methods treat an item whose value is
        /// "1" as a folder and every other item as a file.
        /// </summary>
        private const string ISFOLDER = "1";
        private const string ISFILE = "0";

        private string text;
        private string txt;
        /// <summary>
        /// Accumulated HTML error text. It is reset to empty in the constructor, and once
        /// non-empty, RenderWebPart shows it instead of the tree.
        /// </summary>
        private string sMsgError;


        /// <summary>
        /// Replaced by a new instance in CreateChildControls, which is the instance that gets its
        /// event handlers.
        /// </summary>
        private FunkeLab.MyTreeView TreeView;
        /// <summary>
        /// docLib, view and Web are null until InitDataFromDocLib succeeds in the current request,
        /// so every path that reads them calls it first.
        /// </summary>
        private SPDocumentLibrary docLib;
        private SPView view;
        private SPWeb Web;

        private string docLibName;
        private string docLibViewId;
        private bool hideFiles;
        private bool hideCount;
        private bool hideExtension;
        private int depthopenfolder;
        private bool attachwpdoclib;
        private string idwpdoclib;
        /// <summary>
        /// Holds the HTML-decoded RootFolder request value captured while locating the attached web
        /// part.
        /// </summary>
        private String requestGet;
        bool dosync;
        private string targetName;
        private bool openfolderDocLib;
        /// <summary>
        /// Set by the node open and close handlers. When it is set, TreeView_PreRender skips
        /// re-syncing to the request's RootFolder, so a user's own expand or collapse is not
        /// undone, provided those events are raised before the tree's pre-render.
        /// </summary>
        private bool bOpenEvent;
        /// <summary>
        /// Segments of the requested RootFolder path, starting at the library root folder, plus the
        /// index of the next segment ExecFolderOpen must match. Index 0 is the root folder itself,
        /// so matching starts at 1.
        /// </summary>
        private string[] arrRootFolder;
        private int iPosRootFolder;
        private string slangue;

        /// <summary>
        /// ToString of these names gives the prefixes of node Value strings, such as
        /// "Folder:Reports:Docs/Reports" for a folder and "File/plan.docx" for a file.
        /// </summary>
        private enum eTypeItem { Folder, File, Root = 3 }

        /// <summary>
        /// Gives each field its starting value. Stored property values are applied afterwards and
        /// override these.
        /// </summary>
        public DocumentLibraryBrowserDyn()
        {
            text = defaultText;
            txt = "";
            sMsgError = String.Empty;
            TreeView = new FunkeLab.MyTreeView();
            docLib = null;
            view = null;
            Web = null;
            docLibName = String.Empty;
            docLibViewId = String.Empty;
            hideFiles = false;
            hideCount = true;
            hideExtension = false;
            depthopenfolder = 1;
            attachwpdoclib = false;
            idwpdoclib = String.Empty;
            requestGet = String.Empty;
            dosync = false;
            targetName = String.Empty;
            openfolderDocLib = false;
            bOpenEvent = false;
            arrRootFolder = new string[0];
            iPosRootFolder = 0;
            slangue = String.Empty;
        }


        [FriendlyNameAttribute("Text"),
        Description("Text Property"),
        Browsable(true),
        Category("Miscellaneous"),
        DefaultValue("Obsatra Dynamic Document Library Browser "),
        WebPartStorage(Storage.Personal)]
        public string Text
        {
            get
            {
                return text;
            }
            set
            {
                text = value;
            }
        }

        /// <summary>
        /// Returns three tool parts in display order: ToolPartDocumentLibraryBrowser, the about
        /// part (which receives the class resource folder with a trailing backslash), and the
        /// standard WebPartToolPart.
        /// </summary>
        public override ToolPart[] GetToolParts()
        {
            ToolPart[] toolparts = new ToolPart[3];

            toolparts[0] = new ToolPartDocumentLibraryBrowser();
            toolparts[1] = new ToolPartAbout(this.ClassResourcePath + "\\");
            toolparts[2] = new WebPartToolPart();
            return toolparts;
        }

        /// <summary>
        /// Brace-free GUID of the attached list view web part's view, kept in ViewState so it
        /// survives postbacks. It is empty until InitDataFromDocLib finds the attached web part,
        /// and a non-empty value switches every folder link to the postback script from
        /// getQueryDocExplore.
        /// </summary>
        private string viewID
        {
            get
            {
                if (this.ViewState["viewID"] != null)
                    return this.ViewState["viewID"].ToString();
                else
                    return String.Empty;
            }
            set
            {
                this.ViewState["viewID"] = value;
            }
        }

        /// <summary>
        /// Hidden and not stored. When it is true at the tree's pre-render, the tree is rebuilt
        /// from the root once and the flag is cleared.
        /// </summary>
        [ Browsable(false),
           WebPartStorageAttribute( Storage.None ),
            FriendlyName("DoSync"),
           DefaultValue(false),
           Category("Miscellaneous")]
        public bool DoSync
        {
            get
            {
                return dosync;
            }
            set
            {
                dosync = value;
            }
        }

        [FriendlyName("DocLibName"),
           Description("Document Library"),
           DefaultValue(""),
           Browsable(true),
           Category("Miscellaneous"),
           WebPartStorage(Storage.Shared)]
        public string DocLibName
        {
            get
            {
                return docLibName;
            }
            set
            {
                docLibName = value;
            }
        }

        [FriendlyName("DocLibViewId"),
           Description("Document Library View"),
           DefaultValue(""),
           Browsable(true),
           Category("Miscellaneous"),
           WebPartStorage(Storage.Shared)]
        public string DocLibViewId
        {
            get
            {
                return docLibViewId;
            }
            set
            {
                docLibViewId = value;
            }
        }

        /// <summary>
        /// 0 leaves the root closed and unloaded, 1 loads and opens only the root, and larger
        /// values let ManageOpenFolderDepth load and open deeper levels.
        /// </summary>
        [FriendlyName("DepthOpenFolder"),
           Description("Depth of Folder to init the treeview"),
           DefaultValue(1),
           Browsable(true),
           Category("Miscellaneous"),
           WebPartStorage(Storage.Shared)]
        public int DepthOpenFolder
        {
            get
            {
                return depthopenfolder;
            }
            set
            {
                depthopenfolder = value;
            }
        }

        [FriendlyName("Hide the files"),
           Description("Show or not the file in the Treeview"),
           DefaultValue(false),
           Browsable(true),
           Category("Miscellaneous"),
           WebPartStorage(Storage.Shared)]
        public bool HideFiles
        {
            get
            {
                return hideFiles;
            }
            set
            {
                hideFiles = value;
            }
        }

        /// <summary>
        /// When false, each folder shows the recursive file count computed by GetTotalCount and the
        /// root shows the library's item count.
        /// </summary>
        [FriendlyName("Hide the count info"),
          Description("Show or not the file count in the Treeview"),
          DefaultValue(true),
          Browsable(true),
          Category("Miscellaneous"),
          WebPartStorage(Storage.Shared)]
        public bool HideCount
        {
            get
            {
                return hideCount;
            }
            set
            {
                hideCount = value;
            }
        }

        /// <summary>
        /// When true, a file name loses the text from its last dot onward.
        /// </summary>
        [FriendlyName("Hide file's extension"),
          Description("Show or not the file's extension"),
          DefaultValue(false),
          Browsable(true),
          Category("Miscellaneous"),
          WebPartStorage(Storage.Shared)]
        public bool HideExtension
        {
            get
            {
                return hideExtension;
            }
            set
            {
                hideExtension = value;
            }
        }

        /// <summary>
        /// Takes effect only together with a non-empty IdWPDocLib. The view of that web part then
        /// replaces the DocLibViewId view, and folder clicks post back to it.
        /// </summary>
        [FriendlyName("Attacher to a WebPart"),
          Description("Attach to sync event"),
          DefaultValue(false),
          Browsable(true),
          Category("Miscellaneous"),
          WebPartStorage(Storage.Shared)]
        public bool AttachWPDocLib
        {
            get
            {
                return attachwpdoclib;
            }
            set
            {
                attachwpdoclib = value;
            }
        }

        [FriendlyName("Id of the Attach WP"),
         Description("use to identificate the WP"),
         DefaultValue(""),
         Browsable(true),
         Category("Miscellaneous"),
         WebPartStorage(Storage.Shared)]
        public string IdWPDocLib
        {
            get
            {
                return idwpdoclib;
            }
            set
            {
                idwpdoclib = value;
            }
        }

        /// <summary>
        /// Frame used by file links from FillThisFolderWithItems and by folder links when
        /// OpenFolderDocLib applies.
        /// </summary>
        [FriendlyName("target for file/folder"),
         Description("use for the target frame"),
         DefaultValue(""),
         Browsable(true),
         Category("Miscellaneous"),
         WebPartStorage(Storage.Shared)]
        public string TargetName
        {
            get
            {
                return targetName;
            }
            set
            {
                targetName = value;
            }
        }

        /// <summary>
        /// When viewID is empty, folder and root links point to the library view page for that
        /// folder, built by getQueryFolderDocExplore.
        /// </summary>
        [FriendlyName("Open the folder out"),
        Description("use a view on the target document library"),
         DefaultValue(false),
         Browsable(true),
         Category("Miscellaneous"),
         WebPartStorage(Storage.Shared)]
        public bool OpenFolderDocLib
        {
            get
            {
                return openfolderDocLib;
            }
            set
            {
                openfolderDocLib = value;
            }
        }

        [FriendlyName("Language"),
        Description("Admin language"),
           DefaultValue("US"),
           Browsable(true),
           Category("Miscellaneous"),
           WebPartStorage(Storage.Shared)]
        public string Langue
        {
            get
            {
                return slangue;
            }
            set
            {
                slangue = value;
            }
        }


        /// <summary>
        /// Sets the image folder on the tree type itself, so every tree instance shares it, then
        /// creates the tree and wires its events. No data is loaded here: loading waits for the
        /// tree's pre-render, and a failure is recorded in sMsgError rather than thrown.
        /// </summary>
        protected override void CreateChildControls()
        {
            try
            {
                FunkeLab.MyTreeView.ImagesFolder = this.ClassResourcePath + "\\";

                this.TreeView = new FunkeLab.MyTreeView();
                this.TreeView.OnNodeOpen += new FunkeLab.MyTreeView.OnNodeOpenEventHandler(TreeView_OnNodeOpen);
                this.TreeView.OnNodeClose += new FunkeLab.MyTreeView.OnNodeCloseEventHandler(TreeView_OnNodeClose);
                this.TreeView.PreRender += new EventHandler(TreeView_PreRender);
                this.Controls.Add(this.TreeView);
                base.CreateChildControls();
            }
            catch (Exception ex)
            {
                displayError("CreateChildControls", ex.ToString());
            }
        }

        /// <summary>
        /// Picks one of three paths. A pending DoSync rebuilds everything, and an empty tree is
        /// built from the root. Otherwise, in attached mode outside design mode, and only when the
        /// user opened or closed no node in this request, the tree is collapsed and reopened along
        /// the request's RootFolder.
        /// </summary>
        void TreeView_PreRender(object sender, EventArgs e)
        {
            if (DoSync)
            {
                LoadDataFromStart();
                DoSync = false;
                dosync = false;
            }
            else
            {
                if (TreeView.Items.Count == 0)
                {
                    TreeView.Items.Clear();
                    LoadDataFromStart();
                }
                else
                    if (!bOpenEvent && this.attachwpdoclib && !BrowserDesignMode)
                {
                    // initFolderManage must run before ExecFolderOpen, because it fills
                    // arrRootFolder and iPosRootFolder, which ExecFolderOpen consumes while
                    // walking down from the root node.
                    initFolderManage();
                    TreeView.CloseAll();

                    TreeView.Items[0].Open = true;
                    ExecFolderOpen(TreeView.Items[0]);
                }
            }
        }

        /// <summary>
        /// Loads children only on the first open of a node, so a reopened node keeps the children
        /// it already has. The Value is split on ':' and its third part is the folder path passed
        /// to GetSPFolderByPath. InitDataFromDocLib runs first because docLib and view are null at
        /// the start of every request.
        /// </summary>
        private void TreeView_OnNodeOpen(ref FunkeLab.MyTreeViewItem Item)
        {
            if (Item.Value.StartsWith(eTypeItem.Folder.ToString()))
            {
                Item.Image = this.ClassResourcePath + "\\folderopen.gif";
                this.bOpenEvent = true;

                if (Item.Items.Count == 0)
                {
                    InitDataFromDocLib();
                    string[] str = Item.Value.Split(':');
                    string sPathFolder = str[2];

                    SPFolder ofolder;
                    ofolder = GetSPFolderByPath(sPathFolder);
                    FillThisFolderWithItems(Item, ofolder);
                }
            }
            // The root node follows the same lazy load but keeps its library icon instead of
            // switching to the open folder image.
            if (Item.Value.StartsWith(eTypeItem.Root.ToString()))
            {
                this.bOpenEvent = true;
                if (Item.Items.Count == 0)
                {
                    InitDataFromDocLib();
                    string[] str = Item.Value.Split(':');
                    string sPathFolder = str[2];

                    SPFolder ofolder;
                    ofolder = GetSPFolderByPath(sPathFolder);
                    FillThisFolderWithItems(Item, ofolder);
                }
            }
        }

        /// <summary>
        /// Only swaps the folder icon; both branches set bOpenEvent so pre-render leaves the user's
        /// collapse in place.
        /// </summary>
        private void TreeView_OnNodeClose(ref FunkeLab.MyTreeViewItem Item)
        {
            if (Item.Value.StartsWith(eTypeItem.Folder.ToString()))
            {
                Item.Image = this.ClassResourcePath + "\\folder.gif";
                this.bOpenEvent = true;
            }
            else
            {
                if (Item.Value.StartsWith(eTypeItem.Root.ToString()))
                {
                    this.bOpenEvent = true;
                }
            }

        }

        /// <summary>
        /// A non-empty sMsgError replaces the tree with the messages plus a link that opens the
        /// tool pane. A rendering failure is appended to the messages and written at once.
        /// </summary>
        protected override void RenderWebPart(HtmlTextWriter output)
        {
            this.EnsureChildControls();
            if (sMsgError != String.Empty)
                this.displayError(sMsgError, output);

            else
            {
                try
                {
                    if (this.BrowserDesignMode)
                        output.Write("<HR>Obsatra Dynamic Document Library Browser <HR>");

                    this.TreeView.RenderControl(output);


                }
                catch (Exception ex)
                {
                    displayError("RenderWebPart", ex.ToString());
                    output.Write(sMsgError);
                }
            }
        }

        /// <summary>
        /// Builds the root node with the library title, its total item count unless HideCount is
        /// set, the library icon, and Value "Root:&lt;root name&gt;:&lt;root url&gt;". LoadOnExpand
        /// lets a closed root load on its first open, and the link is chosen like a folder's:
        /// attached view postback first, then the view page, otherwise "#".
        /// </summary>
        private FunkeLab.MyTreeViewItem CreateRoot()
        {
            FunkeLab.MyTreeViewItem Root = new FunkeLab.MyTreeViewItem();
            if (hideCount)
                Root.Text = String.Format("{0}", docLib.Title);
            else
                Root.Text = String.Format("{0} ({1})", docLib.Title, docLib.Items.Count);
            Root.Image = docLib.ImageUrl;
            Root.Value = eTypeItem.Root.ToString() + ":" + docLib.RootFolder.Name + ":" + docLib.RootFolder.Url;
            Root.LoadOnExpand = true;
            Root.Open = depthopenfolder != 0;

            if (viewID != string.Empty)
            {
                // remove the link on the title
                Root.Link = "javascript:return false;";

                Root.OnClick = getQueryDocExplore(docLib.RootFolder);

            }
            else
                // use the open link on a other Document Library
                if (openfolderDocLib)
            {
                Root.Link = getQueryFolderDocExplore(docLib.RootFolder);
                Root.TargetFrame = targetName;

            }
                else
                    Root.Link = "#";

            TreeView.Items.Add(Root);
            return Root;
        }

        /// <summary>
        /// Clears the tree and stops silently if the library can't be resolved, leaving the reason
        /// in sMsgError for render. With depth 0 only the closed root is added; with depth 1 the
        /// root is filled; with 2 or more ManageOpenFolderDepth goes deeper.
        /// </summary>
        private void LoadDataFromStart()
        {
            TreeView.Items.Clear();
            if (!InitDataFromDocLib()) return;

            FunkeLab.MyTreeViewItem Root = CreateRoot();
            if (depthopenfolder != 0)
            {
                FillThisFolderWithItems(Root, docLib.RootFolder);
                if (depthopenfolder > 1)
                    ManageOpenFolderDepth(Root, depthopenfolder);

            }
        }

        /// <summary>
        /// open the root by the deep <level>
        /// </summary>
        /// <param name="oTreeItem"></param>
        /// <param name="pDepthLevel"></param>
        private void ManageOpenFolderDepth(FunkeLab.MyTreeViewItem oTreeItem, int pDepthLevel)
        {
            // pDepthLevel counts down from depthopenfolder, and the call for level 0 returns at
            // once.
            if (depthopenfolder == 0)
                oTreeItem.Open = false;
            else
            {
                if (pDepthLevel == 0) return;

                // Because pDepthLevel never exceeds depthopenfolder, this test holds at every
                // level reached. A node opens only when it has children; otherwise it keeps the
                // closed icon.
                if (depthopenfolder > pDepthLevel - 1)
                    if (oTreeItem.Items.Count != 0)
                {
                    oTreeItem.Open = true;
                    oTreeItem.Image = this.ClassResourcePath + "\\folderopen.gif";
                }
                    else
                        oTreeItem.Image = this.ClassResourcePath + "\\folder.gif";
                else
                    oTreeItem.Image = this.ClassResourcePath + "\\folder.gif";

                // Each folder child is filled before the recursion. For depth 2: the root and its
                // folders open, and the next level is shown closed but with its own children
                // already loaded, because the call at level 0 stops before opening anything.
                foreach (FunkeLab.MyTreeViewItem oTreeItemSub in oTreeItem.Items)
                {
                    if (oTreeItemSub.Value.StartsWith(eTypeItem.Folder.ToString()))
                    {
                        string[] str = oTreeItemSub.Value.Split(':');
                        string sPathFolder = str[2];

                        SPFolder ofolder = GetSPFolderByPath(sPathFolder);

                        FillThisFolderWithItems(oTreeItemSub, ofolder);
                        ManageOpenFolderDepth(oTreeItemSub, pDepthLevel - 1);
                    }
                }
            }
        }


        /// <summary>
        /// Lists a folder's view items in view order. Compared with FillThisFolderWithItems, a
        /// folder's count here is only its direct files, file links open in "_blank", and errors
        /// are recorded in sMsgError instead of thrown.
        /// </summary>
        private void FillThisFolderWithItems_Original(FunkeLab.MyTreeViewItem pFolder, SPFolder pSPfolder)
        {
            try
            {
                foreach (SPListItem item in this.docLib.GetItemsInFolder(this.view, pSPfolder))
                {
                    if (item["FSObjType"].ToString() == ISFOLDER)
                    {
                        // The item's FileRef, its server-relative URL, is the key used to fetch
                        // the matching SPFolder from the parent's SubFolders.
                        SPFolder subFolder = pSPfolder.SubFolders[item["FileRef"].ToString()];
                        FunkeLab.MyTreeViewItem child = new FunkeLab.MyTreeViewItem();
                        if (hideCount)
                            child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", subFolder.Name));
                        else
                            child.Text = this.Context.Server.HtmlDecode(String.Format("{0} ({1})", subFolder.Name, subFolder.Files.Count));
                        child.Image = this.ClassResourcePath + "\\folder.gif";
                        // Same colon-separated Value format the open handler splits to get the
                        // folder path.
                        child.Value = eTypeItem.Folder.ToString() + ":" + subFolder.Name + ":" + subFolder.Url;
                        if (hideFiles)
                        {
                            if (subFolder.SubFolders.Count != 0)
                                child.LoadOnExpand = true;
                        }
                        else
                            if (subFolder.SubFolders.Count != 0 || subFolder.Files.Count != 0)
                            child.LoadOnExpand = true;

                        if (viewID != string.Empty)
                        {
                            child.Link = "javascript:return false;";
                            child.OnClick = getQueryDocExplore(subFolder);
                        }
                        else
                        {
                            if (openfolderDocLib)
                            {
                                child.Link = getQueryFolderDocExplore(subFolder);
                                child.TargetFrame = targetName;

                            }
                            else
                                child.Link = "#";
                        }

                        pFolder.Items.Add(child);
                    }
                    else if (!hideFiles)
                    {
                        SPFile file = item.File;

                        FunkeLab.MyTreeViewItem child = new FunkeLab.MyTreeViewItem();
                        child.Value = eTypeItem.File.ToString() + "/" + file.Name;
                        if (!hideExtension || file.Name.LastIndexOf(".") < 0)
                            child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", file.Name));
                        else
                            child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", file.Name.Substring(0, file.Name.LastIndexOf("."))));

                        child.Image = "/_layouts/images/" + file.IconUrl;
                        child.Link = file.ServerRelativeUrl;
                        child.TargetFrame = "_blank";

                        pFolder.Items.Add(child);
                    }
                }
            }
            catch (Exception ex)
            {
                displayError("FillThisFolderWithItems", ex.ToString());
            }

        }

        /// <summary>
        /// With HideFiles, only subfolders are listed: they are read straight from
        /// SPFolder.SubFolders, sorted by SortSPFolder and filtered by CorrectFolder. Otherwise the
        /// items come from the configured view, so the view's order and filters decide which
        /// folders and files appear. Errors are wrapped and rethrown to the caller instead of going
        /// to sMsgError.
        /// </summary>
        private void FillThisFolderWithItems(FunkeLab.MyTreeViewItem pFolder, SPFolder pSPfolder)
        {
            try
            {
                SPFolder[] collSortedFolder;

                if (hideFiles)
                {
                    collSortedFolder = Obsatra.WP.Utility.SortSPFolder.GetSortedArrayFromCollection(pSPfolder.SubFolders);
                    foreach (SPFolder subFolder in collSortedFolder)
                        if (CorrectFolder(subFolder))
                            CreateNewFolderTv(pFolder, subFolder);
                }
                else
                {
                    foreach (SPListItem item in this.docLib.GetItemsInFolder(this.view, pSPfolder))
                    {
                        // Folder items become nodes through CreateNewFolderTv; every other item is
                        // treated as a file leaf node.
                        if (item["FSObjType"].ToString() == ISFOLDER)
                        {
                            SPFolder subFolder = pSPfolder.SubFolders[item["FileRef"].ToString()];
                            CreateNewFolderTv(pFolder, subFolder);
                        }
                        else if (!hideFiles)
                        {
                            SPFile file = item.File;
                            FunkeLab.MyTreeViewItem child = new FunkeLab.MyTreeViewItem();
                            child.Value = eTypeItem.File.ToString() + "/" + file.Name;
                            // With HideExtension, "plan.v2.docx" is shown as "plan.v2"; a name
                            // without a dot is shown whole.
                            if (!hideExtension || file.Name.LastIndexOf(".") < 0)
                                child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", file.Name));
                            else
                                child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", file.Name.Substring(0, file.Name.LastIndexOf("."))));

                            // IconUrl is a file name that is joined to the shared layouts images
                            // folder to form the icon path.
                            child.Image = "/_layouts/images/" + file.IconUrl;
                            child.Link = file.ServerRelativeUrl;
                            child.TargetFrame = targetName;

                            pFolder.Items.Add(child);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new Exception("FillThisFolderWithItems", ex);
            }

        }

        /// <summary>
        /// Builds one folder node and appends it to pFolder. LoadOnExpand marks it expandable only
        /// when there is something to load: subfolders, or files too when files are shown. The link
        /// follows the same order as the root: attached view postback, view page, or "#".
        /// </summary>
        private void CreateNewFolderTv(FunkeLab.MyTreeViewItem pFolder,SPFolder subFolder)
        {
            FunkeLab.MyTreeViewItem child = new FunkeLab.MyTreeViewItem();
            if (hideCount)
                child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", subFolder.Name));
            else
            {
                // Recursive count: a folder with 2 files and one subfolder holding 3 files shows
                // "(5)".
                int iTotal = 0;
                GetTotalCount(subFolder, ref iTotal);

                child.Text = this.Context.Server.HtmlDecode(String.Format("{0} ({1})", subFolder.Name, iTotal));
            }
            child.Image = this.ClassResourcePath + "\\folder.gif";
            child.Value = eTypeItem.Folder.ToString() + ":" + subFolder.Name + ":" + subFolder.Url;
            if (hideFiles)
            {
                if (subFolder.SubFolders.Count != 0)
                    child.LoadOnExpand = true;
            }
            else
                if (subFolder.SubFolders.Count != 0 || subFolder.Files.Count != 0)
                child.LoadOnExpand = true;

            if (viewID != string.Empty)
            {
                child.Link = "javascript:return false;";
                child.OnClick = getQueryDocExplore(subFolder);
            }
            else
            {
                if (openfolderDocLib)
                {
                    child.Link = getQueryFolderDocExplore(subFolder);
                    child.TargetFrame = targetName;

                }
                else
                    child.Link = "#";
            }

            pFolder.Items.Add(child);
        }


        /// <summary>
        /// Resolves Web, docLib and view for this request and, in attached mode, viewID. It returns
        /// false with an HTML message in sMsgError when no library name is set, read permission is
        /// missing, the list is absent, or any other exception occurs. Callers must check the
        /// result before using docLib or view.
        /// </summary>
        private bool InitDataFromDocLib()
        {

            try
            {
                // Make sure a document library has been chosen
                if (docLibName == "")
                {
                    sMsgError += "<font color=\"#ff0000\">No document library have been chosen in the webpart configuration. Please, choose at least one.</font><br>";
                    return false;
                }

                // Get reference to the Document Library
                Web = SPControl.GetContextWeb(Context);
                Web.Lists.IncludeRootFolder = true;
                Web.AllowUnsafeUpdates = true;
                // With this set to false, the permission check below throws
                // UnauthorizedAccessException into the catch instead of leaving SharePoint to
                // handle the access denial.
                Web.Site.CatchAccessDeniedException = false;

                SPList docLibSp = null;
                try
                {
                    docLibSp = Web.Lists[docLibName];
                    if (docLibSp != null)
                        docLibSp.Permissions.CheckPermissions(SPRights.ViewListItems);
                }
                catch (System.UnauthorizedAccessException)
                {
                    // An access failure replaces earlier messages instead of appending and hides
                    // the whole web part.
                    sMsgError = "<font color=\"#ff0000\">You don't have access to this document library. You have to choose another one.</font><br>";
                    this.Visible = false;
                    return false;
                }

                if (docLibSp == null)
                {
                    sMsgError += "<font color=\"#ff0000\">Your document library doesn't exist anymore. You have to choose another one.</font><br>";
                    return false;
                }
                docLib = (SPDocumentLibrary)docLibSp;
                // docLibViewId must be a GUID string. An empty or malformed value makes the Guid
                // constructor throw, and the outer catch turns that into an error message and a
                // false result.
                view = docLib.Views[new System.Guid(docLibViewId)];

                // Searches the shared web parts of the current page for the one whose ID equals
                // IdWPDocLib and casts it to a list view web part to read its view GUID.
                if (attachwpdoclib && idwpdoclib != String.Empty)
                {
                    SPWebPartCollection spColWebParts = null;
                    spColWebParts = this.Web.GetWebPartCollection(this.Context.Request.Url.ToString(), Storage.Shared);


                    foreach (Microsoft.SharePoint.WebPartPages.WebPart wp in spColWebParts)
                    {
                        if (wp.ID == IdWPDocLib)
                        {
                            string sGuidView = String.Empty;
                            sGuidView = ((Microsoft.SharePoint.WebPartPages.ListViewWebPart)wp).ViewGuid;

                            // Braces are stripped independently, so "{guid}", "{guid" and "guid}"
                            // all become "guid".
                            if (sGuidView[0] == '{') sGuidView = sGuidView.Substring(1, sGuidView.Length - 1);
                            if (sGuidView[sGuidView.Length - 1] == '}') sGuidView = sGuidView.Substring(0, sGuidView.Length - 1);

                            viewID = sGuidView;
                            requestGet = this.Context.Server.HtmlDecode(Context.Request["RootFolder"]);
                            // The matching view is found case-insensitively and replaces the
                            // DocLibViewId view. If none matches, the earlier view stays.
                            foreach (SPView viewInvlist in docLibSp.Views)
                            {
                                if (viewInvlist.ID.ToString().ToLower().Equals(viewID.ToLower()))
                                {
                                    view = viewInvlist;
                                    break;

                                }
                            }
                            break;
                        }
                    }
                }


            }
            catch (Exception ex)
            {
                displayError("FillTreeView", ex.ToString());
                return false;
            }
            return true;
        }
        /// <summary>
        /// Starts the walk at the library root folder with position 1, because the first path
        /// segment is the root folder itself. It returns null after recording the error if any step
        /// fails.
        /// </summary>
        private SPFolder GetSPFolderByPath(string pPath)
        {
            try
            {
                return GetSPFolderByName(this.docLib.RootFolder, pPath, 1);
            }
            catch (Exception ex)
            {
                displayError("GetSPFolderByName", ex.ToString());
                return null;
            }
        }

        /// <summary>
        /// Walks one segment per call, using the joined prefix as the SubFolders key. For
        /// "Docs/A/B": position 1 looks up "Docs/A", position 2 looks up "Docs/A/B", and position 3
        /// equals the segment count, so B is returned. A single-segment path returns pfolder
        /// unchanged.
        /// </summary>
        private SPFolder GetSPFolderByName(SPFolder pfolder, string pPath, int pPosition)
        {
            try
            {
                char[] separatstr ={ '/' };
                string[] ArrFolder = pPath.Split(separatstr);
                if (pPosition != ArrFolder.Length)
                {
                    pPosition = pPosition + 1;
                    SPFolder subFolder = pfolder.SubFolders[string.Join("/", ArrFolder, 0, pPosition)];
                    return GetSPFolderByName(subFolder, pPath, pPosition);
                }
                else
                    return pfolder;
            }
            catch (Exception ex)
            {
                displayError("GetSPFolderByName", ex.ToString());
                return null;
            }
        }



        /// <summary>
        /// Fills a supplied root node with the list title, its item count unless HideCount is set,
        /// and the base icon, then opens it and adds it to the tree. Its Value is just "Root",
        /// without the name and path parts the open handler splits, and it gets a link only when
        /// viewID is set.
        /// </summary>
        private void StartTreeView(FunkeLab.MyTreeViewItem pRoot, SPList pListDoc, SPFolder pfolder)
        {
            try
            {
                if (hideCount)
                    pRoot.Text = String.Format("{0}", pListDoc.Title);
                else
                    pRoot.Text = String.Format("{0} ({1})", pListDoc.Title, pListDoc.Items.Count);
                pRoot.Image = this.ClassResourcePath + "\\base.gif";
                pRoot.Value = eTypeItem.Root.ToString();
                pRoot.Open = true;
                if (viewID != string.Empty)
                    pRoot.Link = getQueryDocExplore(pfolder);
                this.TreeView.Items.Add(pRoot);
            }
            catch (Exception exStartTreeview)
            {
                displayError("StartTreeView", exStartTreeview.ToString());
            }
        }

        /// <summary>
        /// Builds the whole subtree under pItemParent eagerly by recursing into every folder item
        /// of the view. Folder Values here are "Folder/&lt;name&gt;", not the colon-separated form
        /// the open handlers split.
        /// </summary>
        private void RenderTreeView(SPFolder pfolder, FunkeLab.MyTreeViewItem pItemParent)
        {
            try
            {
                foreach (SPListItem item in this.docLib.GetItemsInFolder(this.view, pfolder))
                {
                    if (item["FSObjType"].ToString() == ISFOLDER)
                    {
                        SPFolder subFolder = pfolder.SubFolders[item["FileRef"].ToString()];
                        FunkeLab.MyTreeViewItem child = new FunkeLab.MyTreeViewItem();
                        if (hideCount)
                            child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", subFolder.Name));
                        else
                            child.Text = this.Context.Server.HtmlDecode(String.Format("{0} ({1})", subFolder.Name, subFolder.Files.Count));
                        child.Image = this.ClassResourcePath + "\\folder.gif";
                        child.Value = eTypeItem.Folder.ToString() + "/" + subFolder.Name;
                        if (viewID != string.Empty)
                            child.Link = getQueryDocExplore(subFolder);
                        else
                            child.Link = "#";

                        pItemParent.Items.Add(child);
                        RenderTreeView(subFolder, child);
                    }
                    else if (!hideFiles)
                    {
                        SPFile file = item.File;

                        FunkeLab.MyTreeViewItem child = new FunkeLab.MyTreeViewItem();
                        child.Value = eTypeItem.File.ToString() + "/" + file.Name;
                        child.Text = this.Context.Server.HtmlDecode(String.Format("{0}", file.Name));
                        child.Image = "/_layouts/images/" + file.IconUrl;
                        child.Link = file.ServerRelativeUrl;

                        child.TargetFrame = "_blank";

                        pItemParent.Items.Add(child);
                    }
                }
            }
            catch (Exception ex)
            {
                displayError("RenderTreeView", ex.ToString());
            }
        }

        #region HttpModule

        // get action folder request by a other ws
        // trois element a check, le 'rootfolder' qui correspond au path du folder, si il correspondau path du docli, et enfin la guid de la 'view'


        /// <summary>
        /// use this function to activate the folder id docTarget(use by a other ws)
        /// </summary>
        private void initFolderManage()
        {
            // Does nothing unless both RootFolder and View are in the request and View names the
            // attached view. Only then are arrRootFolder and iPosRootFolder set; otherwise
            // ExecFolderOpen finds no segments to match.
            if (Context.Request["RootFolder"] != null && Context.Request["View"] != null)
            {
                string RootFolder = Context.Request["RootFolder"];
                string view = Context.Request["View"];
                // remove the char '{' and '}'
                view = view.Substring(1, view.Length - 2);
                if (view == this.viewID)
                {
                    Web = SPControl.GetContextWeb(Context);
                    Web.Lists.IncludeRootFolder = true;
                    Web.AllowUnsafeUpdates = true;
                    SPList docLibtarg = Web.Lists[docLibName];
                    SPDocumentLibrary docLibSp = (SPDocumentLibrary)docLibtarg;
                    try
                    {
                        if (RootFolder != "" && attachwpdoclib)
                        {
                            // Cuts the request path so it begins at the library root folder URL.
                            // For "/sites/x/Docs/A/B" with a root of "Docs", the segments are
                            // ["Docs","A","B"] and matching starts at "A".
                            RootFolder = RootFolder.Substring(RootFolder.IndexOf(docLibSp.RootFolder.Url));
                            this.arrRootFolder = RootFolder.Split('/');
                            this.iPosRootFolder =1;
                        }
                    }
                    catch (Exception ex)
                    {
                        displayError("initFolderManage", ex.ToString());
                    }

                }
            }
        }

        /// <summary>
        /// execute folder open from the request
        /// </summary>
        /// <param name="oTreeItem"></param>
        private void ExecFolderOpen(FunkeLab.MyTreeViewItem oTreeItem)
        {
            // Opens the path named in the request one segment at a time. When the request has no
            // RootFolder or View, or the View belongs to another view, it falls back to
            // ExecFolderdepth from this node.
            if (Context.Request["RootFolder"] != null && Context.Request["View"] != null)
            {
                string view = Context.Request["View"];
                // remove the char '{' and '}'
                view = view.Substring(1, view.Length - 2);
                if (view == this.viewID)
                {
                    foreach (FunkeLab.MyTreeViewItem oTreeItemSub in oTreeItem.Items)
                    {
                        if (attachwpdoclib && oTreeItemSub.Value.StartsWith(eTypeItem.Folder.ToString()))
                        {
                            oTreeItemSub.Image = this.ClassResourcePath + "\\folder.gif";

                            if (iPosRootFolder < arrRootFolder.Length)
                            {
                                string[] str = oTreeItemSub.Value.Split(':');
                                string sName = str[1];

                                // The second part of a folder Value is its name, which is compared
                                // case-sensitively with the expected path segment.
                                if (sName == arrRootFolder[iPosRootFolder])
                                {
                                    // Loads the matching folder's children on demand so the walk
                                    // can continue into them.
                                    if (oTreeItemSub.Items.Count == 0)
                                    {
                                        InitDataFromDocLib();
                                        string[] strChilds = oTreeItemSub.Value.Split(':');
                                        string sPathFolder = strChilds[2];

                                        SPFolder ofolder = GetSPFolderByPath(sPathFolder);
                                        FillThisFolderWithItems(oTreeItemSub, ofolder);
                                    }
                                    if (oTreeItemSub.Items.Count != 0)
                                        oTreeItemSub.Open = true;

                                    oTreeItemSub.Image = this.ClassResourcePath + "\\folderopen.gif";

                                    // iPosRootFolder is shared by the whole walk, so each match
                                    // advances the expected segment before recursing into the
                                    // matched folder.
                                    iPosRootFolder++;
                                    ExecFolderOpen(oTreeItemSub);
                                }
                            }



                        }
                    }
                }
                else
                    ExecFolderdepth(oTreeItem, 0);
            }
            else
                ExecFolderdepth(oTreeItem, 0);
        }

        /// <summary>
        /// execute depth open folder
        /// </summary>
        /// <param name="oTreeItem"></param>
        /// <param name="pDepthLevel"></param>
        private void ExecFolderdepth(FunkeLab.MyTreeViewItem oTreeItem, int pDepthLevel)
        {
            // Sets Open only on nodes already present and never loads data. At level 0 the node
            // itself opens, and a folder child opens when its level is below depthopenfolder - 1:
            // with depth 2, the root's folders open and their subfolders stay closed.
            if (depthopenfolder == 0)
                oTreeItem.Open = false;
            else
            {
                // Only the Open assignment depends on level 0; the loop below runs at every level.
                if (pDepthLevel == 0)
                    oTreeItem.Open = true;
                    foreach (FunkeLab.MyTreeViewItem oTreeItemSub in oTreeItem.Items)
                    {
                        if (oTreeItemSub.Value.StartsWith(eTypeItem.Folder.ToString()))
                        {
                            if (pDepthLevel < depthopenfolder - 1)
                            {
                                oTreeItemSub.Open = true;
                                oTreeItemSub.Image = this.ClassResourcePath + "\\folderopen.gif";
                                ExecFolderdepth(oTreeItemSub, pDepthLevel + 1);
                            }
                            else
                                oTreeItemSub.Image = this.ClassResourcePath + "\\folder.gif";

                        }
                    }
            }
        }

        #endregion HttpModule

        /// <summary>
        /// Builds the click script for attached mode. It calls the page's ClearSearchTerm and
        /// SubmitFormPost script functions with the current URL, minus its existing query string,
        /// followed by RootFolder and a braced View.
        /// </summary>
        private String getQueryDocExplore(SPFolder pFolder)
        {
            String sresult = String.Empty;

            sresult = "javascript:ClearSearchTerm('" + SPEncode.UrlEncode(this.viewID) + "');";
            string strHrefDrill = string.Format("RootFolder={0}&View=%7b{1}%7d", SPEncode.UrlEncode(pFolder.ServerRelativeUrl), SPEncode.UrlEncode(viewID));
            String sLocation = this.Context.Request.Url.ToString();
            if (sLocation.IndexOf("?") != -1)
                sLocation = sLocation.Substring(0, sLocation.IndexOf("?"));
            sresult += "javascript:SubmitFormPost('" + SPEncode.ScriptEncode(sLocation + "?" + strHrefDrill) + "');javascript:return false;";

            return sresult;

        }

        /// <summary>
        /// Builds an absolute link to the library view page for pFolder. It needs Web and view set
        /// by a successful InitDataFromDocLib, and the view GUID is uppercased and wrapped in
        /// encoded braces.
        /// </summary>
        private String getQueryFolderDocExplore(SPFolder pFolder)
        {
            String sresult = String.Empty;


            sresult += String.Format("{0}/{1}", this.Web.Url, view.Url);

            sresult += String.Format("?RootFolder={0}&View=%7b{1}%7d", SPEncode.UrlEncode(pFolder.ServerRelativeUrl),
                SPEncode.UrlEncode(view.ID.ToString()).ToUpper());
            
            return sresult;
        }


        /// <summary>
        /// Appends an HTML-encoded header and message to sMsgError. It doesn't stop the caller,
        /// which decides what to return.
        /// </summary>
        private void displayError(string ErrorEntete, string ErrorMessage)
        {
            sMsgError += "<HR><font color=\"#ff0000\">Error : " + SPEncode.HtmlEncode(ErrorEntete) + ".</font><HR>" + SPEncode.HtmlEncode(ErrorMessage) + "<HR>";
        }

        /// <summary>
        /// Writes already-built HTML, then a link that calls MSOTlPn_ShowToolPane with this web
        /// part's ID to open its tool pane.
        /// </summary>
        private void displayError(string errorMessage, HtmlTextWriter output)
        {
            output.Write(errorMessage);
            output.Write("<a href=\"javascript:MSOTlPn_ShowToolPane(1,'" + this.ID + "');\">Click this link to open the configuration part.</a>");
        }

        /// <summary>
        /// Rejects folders named "_t", "_w" or "Forms", compared case-insensitively, so "forms" is
        /// skipped too.
        /// </summary>
        private bool CorrectFolder(SPFolder subFolder)
        {
            if (String.Compare(subFolder.Name, "_t", true) == 0 ||
                    String.Compare(subFolder.Name, "_w", true) == 0 ||
                        String.Compare(subFolder.Name, "Forms", true) == 0 )
                return false;

            return true;
        }
        /// <summary>
        /// Get the total of file in a folder
        /// </summary>
        /// <param name="ofolder"></param>
        /// <param name="Total"></param>
        private void GetTotalCount(SPFolder ofolder, ref Int32 Total)
        {
            Total = Total + ofolder.Files.Count;
            foreach (SPFolder subFolder in ofolder.SubFolders)
                if (CorrectFolder(subFolder))
                    GetTotalCount(subFolder, ref Total);

        }

    }
}
