/*
 * Shows one SharePoint document library as a tree of folders and, if enabled, files, using the
 * current web, a chosen view and the RootFolder and View query values. CreateChildControls creates
 * the tree and hooks its open, close and pre-render events. The pre-render handler fills the tree
 * through FillTreeView, which finds the library and view and can take the view from a linked list
 * view web part. It then builds the tree with StartTreeView and the mutual recursion of
 * RenderTreeView and CreateNewAndSubFolderTv, and expands nodes with ExecFolderOpen. Errors build
 * up as HTML in sMsgError, and RenderWebPart shows them in place of the tree.
 */
using System;
using System.Web.UI.WebControls;
using System.Web.Security;
using System.Xml.Serialization;
using System.Runtime.InteropServices;
using System.Web;
using System.Web.UI;
using System.ComponentModel;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.Utilities;
using FunkeLab;

namespace Obsatra.WP
{

	/// <summary>
	/// Web part class: the XmlRoot namespace applies to the serialized web part properties, and
	/// ToolboxData gives the tag markup used when the control is dropped onto a page.
	/// </summary>
	[
	    DefaultProperty("Text"), 
	    ToolboxData("<{0}:DocumentLibraryBrowser runat=server></{0}:DocumentLibraryBrowser>"), 
	    XmlRoot(Namespace="DocumentLibraryBrowser")
	]
	public class DocumentLibraryBrowser : Microsoft.SharePoint.WebPartPages.WebPart, IDocumentLibraryBrowser 
	{
		#region private variables

        /// <summary>
        /// Default value of the Text property.
        /// </summary>
        private const string defaultText = "Obsatra Document Library Browser";
        /// <summary>
        /// Matched as a string against the FSObjType field of each list item in RenderTreeView; "1"
        /// marks a folder item.
        /// </summary>
        private const string ISFOLDER = "1";
        /// <summary>
        /// String value of FSObjType for a file item.
        /// </summary>
        private const string ISFILE = "0";

        /// <summary>
        /// Indique le type de l'item du MyTreeViewItem :
        /// Folder, Root ou File
        /// </summary>
        private enum eTypeItem
        {
            /// <summary>
            /// Only the member names are used, through ToString, as prefixes of
            /// MyTreeViewItem.Value ("Folder/name", "File/name", "Root"), so the numbers never
            /// appear in a node value.
            /// </summary>
            Folder = 0,
            File = 1,
            Root = 3
        }

        private string text = defaultText;
        private string txt = "";
        /// <summary>
        /// Accumulated HTML error text; any non-empty value makes RenderWebPart print it instead of
        /// the tree.
        /// </summary>
        private string sMsgError = string.Empty;

        /// <summary>
        /// Replaced by a new instance in CreateChildControls, so the tree that is rendered is the
        /// one created there.
        /// </summary>
        private FunkeLab.MyTreeView TreeView = new FunkeLab.MyTreeView();

        /// <summary>
        /// Set by FillTreeView from the configured list; RenderTreeView reads it to get the items
        /// of each folder.
        /// </summary>
        private SPDocumentLibrary docLib = null;
        /// <summary>
        /// View used to list folder contents and to build direct folder URLs; FillTreeView must set
        /// it before getQueryFolderDocExplore runs.
        /// </summary>
        private SPView view=null;
        /// <summary>
        /// Context web, set by FillTreeView or initFolderManage; getQueryFolderDocExplore reads its
        /// Url.
        /// </summary>
        private SPWeb Web = null;

        // those are the properties of the DocLib
        private string docLibName =string.Empty;
        private string docLibViewId =string.Empty;
        private bool hideFiles=false;
        private bool hideCount= true;
        private bool hideExtension =false;
        /// <summary>
        /// Number of tree levels expanded by ExecFolderdepth; 0 leaves the root closed.
        /// </summary>
        private int depthopenfolder=1;
        private bool attachwpdoclib=false;
        private string idwpdoclib = string.Empty;

        private string requestGet = string.Empty;

        private bool dosync = false;
        private string targetName = string.Empty;
        private bool openfolderDocLib = false;
        private bool bOpenEvent = false;
        /// <summary>
        /// Segments of the requested RootFolder path, filled by initFolderManage and consumed by
        /// ExecFolderOpen.
        /// </summary>
        private string[] arrRootFolder = new string[] {};
        /// <summary>
        /// Index of the next path segment that ExecFolderOpen must match; starts at 1 so the
        /// library's own root segment is skipped.
        /// </summary>
        private int iPosRootFolder = 0;
        private string slangue = string.Empty;

        #endregion 

        #region Properties

        [
            Category("Miscellaneous"),
            DefaultValue("Obsatra Document Library Browser"),
            WebPartStorage(Storage.Personal),
            FriendlyName("Text"),
            Description("Text Property"),
            Browsable(true)
        ]
        public string Text 
        {
            get { return text; }
            set { text = value; }
        }

        /// <summary>
        /// Returns the library settings tool part, the about tool part (given the resource folder
        /// path with a trailing backslash) and the standard web part tool part, in that order.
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
        /// Kept in ViewState so the view GUID (without braces) found for a linked web part stays
        /// available across postbacks; reads as an empty string when never set, which turns off the
        /// postback-style links.
        /// </summary>
        private string viewID
        {
            set 
            {
                this.ViewState["viewID"] = value;
            }

            get
            {
                if (this.ViewState["viewID"] != null) 
                    return this.ViewState["viewID"].ToString();
                else
                    return string.Empty;
            }

        }

        /// <summary>
        /// Storage.None means this flag is not persisted; a true value makes the pre-render handler
        /// rebuild the tree once.
        /// </summary>
        [
            Category("Miscellaneous"),
            DefaultValue(false),
            WebPartStorage(Storage.None),
            FriendlyName("DoSync"),
            Description("DoSync"),
            Browsable(false)
        ]
        public bool DoSync
        {
            get{return dosync;}
            set{dosync = value;}
        }

        /// <summary>
        /// Title or name used to index Web.Lists; an empty value makes FillTreeView stop with a
        /// configuration message.
        /// </summary>
        [ 
            Category("Miscellaneous"),
            DefaultValue(""),
            WebPartStorage(Storage.Shared),
            FriendlyName("DocLibName"),
            Description("Document Library"),
            Browsable(true)
        ]
        public string DocLibName
        {
            get{return docLibName;}
            set{docLibName = value;}
        }

        /// <summary>
        /// Must hold a GUID string: FillTreeView passes it to new Guid, which throws on an empty or
        /// badly formed value, and the outer catch records the error.
        /// </summary>
        [
            Category("Miscellaneous"),
            DefaultValue(""),
            WebPartStorage(Storage.Shared),
            FriendlyName("DocLibViewId"),
            Description("Document Library View"),
            Browsable(true)
        ]
        public string DocLibViewId
        {
            get{return docLibViewId;}
            set{docLibViewId = value;}
        }

        [
        Category("Miscellaneous"),
            DefaultValue(1),
            WebPartStorage(Storage.Shared),
            FriendlyName("DepthOpenFolder"),
            Description("Depth of Folder to init the treeview"),
            Browsable(true)
        ]
        public int DepthOpenFolder 
        {
            get{return depthopenfolder;}
            set{ depthopenfolder = value;}
        }

        [
        Category("Miscellaneous"),
            DefaultValue(false),
            WebPartStorage(Storage.Shared),
            FriendlyName("Hide the files"),
            Description("Show or not the file in the Treeview"),
            Browsable(true)
        ]
        public bool HideFiles
        {
            get{return hideFiles;}
            set{ hideFiles = value;}
        }

        [ 
        Category("Miscellaneous"),
            DefaultValue(true),
            WebPartStorage(Storage.Shared),
            FriendlyName("Hide the count info"),
            Description("Show or not the file count in the Treeview"),
            Browsable(true)
        ]
        public bool HideCount 
        {
            get{return hideCount;}
            set{ hideCount = value;}
        }

        [ 
        Category("Miscellaneous"),
            DefaultValue(false),
            WebPartStorage(Storage.Shared),
            FriendlyName("Hide file's extension"),
            Description("Show or not the file's extension"),
            Browsable(true)
        ]
        public bool HideExtension
        {
            get{return hideExtension;}
            set{hideExtension = value;}
        }

        [ 
        Category("Miscellaneous"),
            DefaultValue(false),
            WebPartStorage(Storage.Shared),
            FriendlyName("Attacher to a WebPart"),
            Description("Attach to sync event"),
            Browsable(true)
        ]
        public bool AttachWPDocLib
        {
            get{return attachwpdoclib;}
            set{attachwpdoclib = value;}
        } 

        [ 
        Category("Miscellaneous"),
            DefaultValue (""),
            WebPartStorage(Storage.Shared),
            FriendlyName("Id of the Attach WP"),
            Description("use to identificate the WP"),
            Browsable(true)
        ]
        public string IdWPDocLib
        {
            get{return idwpdoclib;}
            set{idwpdoclib = value;}
        } 

        [ 
        Category("Miscellaneous"),
            DefaultValue (""),
            WebPartStorage(Storage.Shared),
            FriendlyName("target for file/folder"),
            Description("use for the target frame"),
            Browsable(true)
        ]
        public string TargetName
        {
            get{return targetName;}
            set{targetName = value;}
        } 

        [ 
        Category("Miscellaneous"),
            DefaultValue (false),
            WebPartStorage(Storage.Shared),
            FriendlyName("Open the folder out"),
            Description("use a view on the target document library"),
            Browsable(true)
        ]
        public bool OpenFolderDocLib
        {
            get{return openfolderDocLib;}
            set{openfolderDocLib = value;}
        } 

        [
        Category("Miscellaneous"),
        DefaultValue("US"),
        WebPartStorage(Storage.Shared),
        FriendlyName("Language"),
        Description("Admin language"),
        Browsable(true)
        ]
        public string Langue
        {
            get { return slangue;} 
            set { slangue = value; }
        }

#endregion

        /// <summary>
        /// Creates the tree and wires its events; any exception is appended to sMsgError instead of
        /// being thrown.
        /// </summary>
        protected override void CreateChildControls()
        {
            try
            {
                // ImagesFolder is set on the type, so this resource path applies to every
                // MyTreeView.
                FunkeLab.MyTreeView.ImagesFolder=this.ClassResourcePath+"\\";

                this.TreeView = new FunkeLab.MyTreeView();

                TreeView.OnNodeOpen+=new FunkeLab.MyTreeView.OnNodeOpenEventHandler(TreeView_OnNodeOpen);
                TreeView.OnNodeClose+=new FunkeLab.MyTreeView.OnNodeCloseEventHandler(TreeView_OnNodeClose);

                // Filling is done in the tree's PreRender, after the open and close handlers have
                // had a chance to set bOpenEvent during this request.
                TreeView.PreRender+=new EventHandler(TreeView_PreRender);

                this.Controls.Add(this.TreeView);
                base.CreateChildControls();
            }
            catch(Exception e)
            {
                this.displayError("CreateChildControls", e.ToString());
            }
        }


        /// <summary>
        /// Decides whether to rebuild the tree: a sync request or an empty tree rebuilds it, and
        /// otherwise a linked part re-expands along the RootFolder path unless a node was opened or
        /// closed in this request.
        /// </summary>
        private void TreeView_PreRender(object sender, System.EventArgs e) 
        {
            try
            {
                if(this.DoSync)
                {
                    this.TreeView.Items.Clear();
                    this.FillTreeView();
                    // Clears both the property and its field so the rebuild happens only once.
                    this.DoSync = false;
                    this.dosync = false;
                }
                else
                {
                    // Clear before filling keeps the tree from getting a second root if items were
                    // added elsewhere.
                    if (this.TreeView.Items.Count == 0)
                    {
                        this.TreeView.Items.Clear();
                        this.FillTreeView();
                    }else
                    {
                        // appelé lorsque l'on se connecte via le lien depuis une webapart persp
                        if(this.bOpenEvent == false && this.attachwpdoclib && !this.BrowserDesignMode)
                        {
                            // Re-reads the RootFolder path so ExecFolderOpen starts again from
                            // segment 1 after all nodes are closed.
                            this.initFolderManage();
                            this.TreeView.CloseAll();
                            TreeView.Items[0].Open=true;
                            ExecFolderOpen(TreeView.Items[0]);
                        }
                    }
                }
            }
            catch(Exception ex)
            {
                this.displayError("TreeView_PreRender", ex.ToString());
            }
        }

        /// <summary>
        /// Folder nodes switch to the open-folder icon; opening a folder or the root also sets
        /// bOpenEvent so PreRender keeps what the user did.
        /// </summary>
        private void TreeView_OnNodeOpen(ref FunkeLab.MyTreeViewItem Item)
        {
            // Value starts with "Folder" for folder nodes and "Root" for the root, as set when the
            // tree is built.
            if (Item.Value.StartsWith(eTypeItem.Folder.ToString()))
            {
                Item.Image=this.ClassResourcePath+"\\folderopen.gif";
                this.bOpenEvent = true;
            }
            else if(Item.Value.StartsWith(eTypeItem.Root.ToString()))
                this.bOpenEvent = true;
        }

        /// <summary>
        /// Mirror of the open handler: restores the closed-folder icon and sets bOpenEvent so
        /// PreRender does not re-expand the tree.
        /// </summary>
        private void TreeView_OnNodeClose(ref FunkeLab.MyTreeViewItem Item)
        {
            if (Item.Value.StartsWith(eTypeItem.Folder.ToString()))
            {
                Item.Image=this.ClassResourcePath+"\\folder.gif";
                this.bOpenEvent = true;
            }
            else if(Item.Value.StartsWith(eTypeItem.Root.ToString()))
                this.bOpenEvent = true;
        }

        /// <summary>
        /// Render WebPart
        /// </summary>
        /// <param name="output"></param>
		protected override void RenderWebPart(HtmlTextWriter output) 
        {
            // Ensures the tree exists, and its pre-render fill has run its course, before
            // sMsgError is checked.
            this.EnsureChildControls();

            // Errors recorded during filling win over the tree; the error overload also writes a
            // link that opens the tool pane.
            if (sMsgError != string.Empty)
                this.displayError(sMsgError, output);
            else
            {
                try
                {
                    if (this.BrowserDesignMode)
                        output.Write("<HR>Obsatra Document Library Browser<HR>");
                    TreeView.RenderControl(output);
                }
                catch(Exception ex)
                {
                    displayError("RenderWebPart", ex.ToString());
                    // Writes the whole accumulated error text, including any earlier messages.
                    output.Write(sMsgError);
                }
            }
		}

        /// <summary>
        /// Resolves the configured library and view, checks read access, and builds the whole tree;
        /// each failure leaves a message in sMsgError instead of throwing.
        /// </summary>
        private void FillTreeView()
        {
            string de = ""; 
            try
            {
                if (docLibName == "")
                {
                    this.sMsgError = "<font color=\"#ff0000\">No document library have been chosen in the webpart configuration. Please, choose at least one.</font><br>";
                    return;
                }
                else
                {
                    // The web from the current HTTP context is also used later by
                    // getQueryFolderDocExplore.
                    this.Web = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(this.Context);

                    this.Web.Lists.IncludeRootFolder = true;
                    this.Web.AllowUnsafeUpdates = true;

                    // With CatchAccessDeniedException off, missing rights surface as
                    // UnauthorizedAccessException, which the inner catch turns into a message and
                    // a hidden part.
                    this.Web.Site.CatchAccessDeniedException=false;
                    SPList list = null;

                    try
                    {
                        // A missing list name may throw here rather than return null; that case
                        // reaches the outer catch and is reported through displayError.
                        list = this.Web.Lists[this.docLibName];
                        if (list != null)
                            list.Permissions.CheckPermissions(SPRights.Read);
                    }
                    catch (UnauthorizedAccessException)
                    {
                        this.sMsgError = "<font color=\"#ff0000\">You don't have access to this document library. You have to choose another one..</font><br>";
                        this.Visible = false;
                        return;
                    }

                    #region cas particulier lorsque non initialiser
                    if (list == null)
                    {
                        this.sMsgError = "<font color=\"#ff0000\">Your document library doesn't exist anymore. You have to choose another one.</font><br>";
                        return;
                    }
                    #endregion
                    // The cast throws if the configured list is not a document library; the outer
                    // catch records it.
                    this.docLib =(SPDocumentLibrary)list;
                    // Starts from the configured view; a linked web part may replace it below.
                    this.view = this.docLib.Views[ new Guid(this.docLibViewId)];

                    #region manage a connection point with a webpart
                    if (this.attachwpdoclib && this.idwpdoclib != string.Empty)
                    {
                        SPWebPartCollection mycol= null;
                        // Reads the shared web parts of the page at the current URL to find the
                        // linked list view part.
                        mycol = this.Web.GetWebPartCollection(this.Context.Request.Url.ToString(),Storage.Shared);
                        
                        foreach(WebPart wp in mycol)
                        {
                            if(wp.ID == this.IdWPDocLib)
                            {
                                string sviewguid = string.Empty;
                                sviewguid = ((ListViewWebPart)wp).ViewGuid;
                                // ViewGuid may come wrapped in braces, so each brace is stripped
                                // on its own; for example "{ABC}" becomes "ABC".
                                if(sviewguid[0] == '{')
                                    sviewguid = sviewguid.Substring(1,sviewguid.Length -1);
                                if(sviewguid[sviewguid.Length -1 ] == '}')
                                    sviewguid = sviewguid.Substring(0,sviewguid.Length -1);

                                // Stored in ViewState and compared later with the View query value
                                // whose braces are stripped the same way.
                                this.viewID = sviewguid;

                                this.requestGet = this.Context.Server.HtmlDecode(this.Context.Request["RootFolder"]);
                                
                                // on recupere la view
                                foreach(SPView myv in list.Views)
                                {
                                    // The GUID text is compared in lower case, so a difference in
                                    // letter case still matches.
                                    if(myv.ID.ToString().ToLower().Equals(sviewguid.ToLower()))
                                    {
                                        this.view = myv;
                                        break;
                                    }
                                }
                                break;
                            }
                        }
                    }
                    #endregion

                    SPFolder folder = this.docLib.RootFolder;
                    #region appel de la mise en forme de l'arbre
                    try
                    {
                        // Loads the RootFolder path segments before the tree is built so
                        // ExecFolderOpen can follow them.
                        initFolderManage();
                        MyTreeViewItem myroot = new MyTreeViewItem();
                        this.StartTreeView(myroot, list,folder);
                        this.RenderTreeView(folder, myroot);
                        // Expands either along the requested RootFolder path or to the configured
                        // depth.
                        ExecFolderOpen(myroot);
                    }
                    catch (Exception e)
                    {
                        sMsgError = "<font color=\"#ff0000\">Error during Treeview Load."+de+" @@ "+SPEncode.HtmlEncode(e.ToString())+"</font><br>";
                    }

                    #endregion

                }
            }
            catch (Exception e)
            {
                displayError("FillTreeView", e.ToString());
            }
        }


        /// <summary>
        /// Fills the root node from the list's title, icon and item count and adds it as the single
        /// top item of the tree.
        /// </summary>
        private void StartTreeView(MyTreeViewItem pRoot, SPList pListDoc, SPFolder pfolder)
        {
            try
            {
                if (this.hideCount)
                    pRoot.Text=string.Format("{0}",pListDoc.Title);
                else
                    pRoot.Text=string.Format("{0} ({1})",pListDoc.Title,pListDoc.Items.Count);
                pRoot.Image  = pListDoc.ImageUrl;
                pRoot.Value=DocumentLibraryBrowser.eTypeItem.Root.ToString();
                pRoot.Open=true;
                // init du lien de connection au explorer view
                if (this.viewID != string.Empty)
                {
                    pRoot.Link ="javascript:return false;";
                    pRoot.OnClick = getQueryDocExplore(pfolder);
                }else if(this.openfolderDocLib)
                {
                    pRoot.Link = getQueryFolderDocExplore(pfolder);
                    pRoot.TargetFrame = this.targetName;
                }else
                    pRoot.Link="#";
                TreeView.Items.Add(pRoot);
            }
            catch (Exception e)
            {
                displayError("StartTreeView", e.ToString());
            }
        }


        #region methode récursive de construction du treeview
        /// <summary>
        /// Adds the children of one folder under pItemParent; with CreateNewAndSubFolderTv it
        /// recurses once per folder level, so every folder of the library is loaded up front.
        /// </summary>
        private void RenderTreeView(SPFolder pfolder, MyTreeViewItem pItemParent)
        {
            try
            {

                if (this.hideFiles)
                {
                    // In this mode the view is not used: subfolders come from SPFolder.SubFolders,
                    // passed through the sorting helper, and CorrectFolder drops system folders
                    // such as Forms.
                    SPFolder[] sortedarray = Utility.SortSPFolder.GetSortedArrayFromCollection(pfolder.SubFolders);
                    foreach (SPFolder subFolder in sortedarray)
                    {
                        #region sous dossier de folder
                        if (this.CorrectFolder(subFolder))
                        {
                            CreateNewAndSubFolderTv(pItemParent, subFolder);
                        }
                        #endregion
                    }
                }
                else
                {

                    // Items come through the configured or linked view, so that view's filter and
                    // order decide which folders and files appear.
                    foreach (SPListItem item in docLib.GetItemsInFolder(view, pfolder))
                    {
                        #region dossier
                        if (item["FSObjType"].ToString() == DocumentLibraryBrowser.ISFOLDER)
                        {

                            // The subfolder is looked up in the parent's SubFolders by the item's
                            // FileRef.
                            SPFolder subFolder = pfolder.SubFolders[item["FileRef"].ToString()];
                            #region sous dossier de folder
                            CreateNewAndSubFolderTv(pItemParent, subFolder);
                            #endregion 
                        }
                        #endregion                     
                        #region fichier
                        else if (!this.hideFiles)
                        {
                            SPFile file = item.File;
                            MyTreeViewItem myItem = new MyTreeViewItem();
                            // The "File/" prefix keeps file nodes out of the folder checks in
                            // ExecFolderOpen and ExecFolderdepth.
                            myItem.Value = DocumentLibraryBrowser.eTypeItem.File.ToString() + "/" + file.Name;
                            
                            int extensionIndex = file.Name.LastIndexOf(".");
                            // A name without a dot gives index -1, so the full name is shown even
                            // when extensions are hidden.
                            if(!this.hideExtension || extensionIndex < 0)
                                    myItem.Text = SPEncode.HtmlEncode(string.Format("{0}", file.Name));
                            else
                                myItem.Text = SPEncode.HtmlEncode(string.Format("{0}", file.Name.Substring(0,extensionIndex)));

                            // IconUrl is a file name under the shared SharePoint layouts images
                            // folder.
                            myItem.Image = "/_layouts/images/" + file.IconUrl;
                            myItem.Link = file.ServerRelativeUrl;
                            myItem.TargetFrame = this.targetName;
                            pItemParent.Items.Add(myItem);

                        }
                        #endregion
                    }
                }
            }
            catch (Exception e)
            {
                displayError("RenderTreeView", e.ToString());
            }
        }

        /// <summary>
        /// Creates the node for one subfolder, sets its caption, icon, value and link, adds it to
        /// the parent, then recurses into it through RenderTreeView.
        /// </summary>
        private void CreateNewAndSubFolderTv(MyTreeViewItem pItemParent, SPFolder subFolder)
        {
            MyTreeViewItem myItem = new MyTreeViewItem();
            
            if(this.hideCount)
                    myItem.Text = SPEncode.HtmlEncode(string.Format("{0}", subFolder.Name));
            else
                myItem.Text = SPEncode.HtmlEncode(string.Format("{0} ({1})", subFolder.Name, subFolder.Files.Count));
            
            myItem.Image = this.ClassResourcePath+"\\folder.gif";
            // ExecFolderOpen splits this value at '/' and compares the second part with the
            // RootFolder path segments.
            myItem.Value = DocumentLibraryBrowser.eTypeItem.Folder.ToString() + "/" + subFolder.Name;
            // init du lien de connection au explorer view
            if (this.viewID != string.Empty)
            {
                myItem.Link ="javascript:return false;";
                myItem.OnClick = this.getQueryDocExplore(subFolder);
            }
            else if(this.openfolderDocLib)
            {
                myItem.Link =this.getQueryFolderDocExplore(subFolder);
                myItem.TargetFrame = this.targetName;
            }
            else
                myItem.Link="#";

            pItemParent.Items.Add(myItem);
            RenderTreeView(subFolder, myItem);
        }
        #endregion

        /// <summary>
        /// Splits the RootFolder query value into path segments when the View query value matches
        /// the stored linked view ID; both query values must be present.
        /// </summary>
        private void initFolderManage()
        {
            if (this.Context.Request["RootFolder"] != null && this.Context.Request["View"] != null)
            {
                string sRootFolder = this.Context.Request["RootFolder"];
                string sviewguid = this.Context.Request["View"];
                // Removes the first and last character, for example "{ABC}" becomes "ABC", so the
                // value can be compared with viewID.
                sviewguid = sviewguid.Substring(1,sviewguid.Length-2);
                if (sviewguid == this.viewID)
                {
                    this.Web = Microsoft.SharePoint.WebControls.SPControl.GetContextWeb(this.Context);
                    this.Web.Lists.IncludeRootFolder = true;
                    this.Web.AllowUnsafeUpdates = true;
                    SPList list = this.Web.Lists[this.docLibName];
                    SPDocumentLibrary dl = (SPDocumentLibrary)list;
                            
                    try
                    {
                        if (sRootFolder != "" && this.attachwpdoclib)
                        {
                            // Keeps the path from the library root onward; if the root URL is not
                            // found, IndexOf gives -1, Substring throws, and the catch records the
                            // error. Example: "/sites/a/Shared Documents/Reports/Q1" with root
                            // "Shared Documents" gives the segments "Shared Documents", "Reports"
                            // and "Q1".
                            sRootFolder = sRootFolder.Substring(sRootFolder.IndexOf(dl.RootFolder.Url));
                            this.arrRootFolder = sRootFolder.Split('/');
                            this.iPosRootFolder = 1;
                        }
                    }catch( Exception e)
                    {
                        this.displayError("initFolderManage", e.ToString());
                    }
                }
                
            }
        }

        /// <summary>
        /// Expands the tree to match the RootFolder path when the request's View matches the linked
        /// view; otherwise falls back to the configured depth.
        /// </summary>
        private void ExecFolderOpen(MyTreeViewItem oTreeItem)
        {
            // si on vient de l'url on ouvre les dossier en fonction du rootfolder
            if (this.Context.Request["RootFolder"] != null && this.Context.Request["View"] != null)
            {
                string sviewguid = this.Context.Request["View"];
                // Same brace stripping as initFolderManage, so both compare the same form of the
                // GUID.
                sviewguid = sviewguid.Substring(1,sviewguid.Length-2);
                if (sviewguid == this.viewID)
                {
                    // on boucle sur les enfants
                    foreach(MyTreeViewItem child in oTreeItem.Items)
                    {
                        // Every folder child first gets the closed icon; only the one whose name
                        // equals the next path segment is opened, and the search then continues
                        // inside it.
                        if(this.attachwpdoclib && child.Value.StartsWith(DocumentLibraryBrowser.eTypeItem.Folder.ToString()))
                        {
                            child.Image=this.ClassResourcePath+"\\folder.gif";
                            if(this.iPosRootFolder < this.arrRootFolder.Length)
                            {
                                string sfil = child.Value.Split('/')[1];
                                if(sfil == arrRootFolder[this.iPosRootFolder])
                                {
                                    // A folder is marked open only if it has children, but it
                                    // still gets the open icon.
                                    if(child.Items.Count != 0)
                                        child.Open=true;
                                    child.Image=this.ClassResourcePath+"\\folderopen.gif";
                                    // The position is shared across the recursion, so each matched
                                    // folder uses up one segment; with "Reports/Q1", Reports
                                    // matches segment 1 and Q1 is then looked for at segment 2.
                                    this.iPosRootFolder++;
                                    this.ExecFolderOpen(child);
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
        /// Opens folders level by level down to depthopenfolder; level 0 is the node passed in,
        /// normally the root.
        /// </summary>
        private void ExecFolderdepth(MyTreeViewItem oTreeItem, int pDepthLevel)
        {
            // A depth of 0 leaves the node passed in closed and skips its children.
            if(this.depthopenfolder == 0)
                oTreeItem.Open = false;
            else
            {
                if (pDepthLevel == 0)
                    oTreeItem.Open=true;
                foreach(MyTreeViewItem child in oTreeItem.Items)
                {
                    if (child.Value.StartsWith(DocumentLibraryBrowser.eTypeItem.Folder.ToString()))
                    {
                        // Example with depth 2: root children at level 0 pass 0 < 1 and are
                        // opened; their folder children at level 1 fail 1 < 1 and keep the closed
                        // icon.
                        if (pDepthLevel < depthopenfolder -1)
                        {
                            // Empty folders are not marked open, but the recursion still visits
                            // them.
                            if (child.Items.Count != 0)
                            {
                                child.Open = true;
                                child.Image = this.ClassResourcePath + "\\folderopen.gif";
                            }
                            ExecFolderdepth(child, pDepthLevel + 1);
                        }
                        else
                            child.Image=this.ClassResourcePath+"\\folder.gif";
                    }
                }
            }
        }


        //  True, if the subfolder isn't named _w or _t or Forms
        private bool CorrectFolder(SPFolder subFolder)
        {
            // Comparison ignores case, so "FORMS" or "_T" are excluded too.
            if (string.Compare(subFolder.Name, "_t", true) == 0 
                | string.Compare(subFolder.Name, "_w", true) == 0
                | string.Compare(subFolder.Name, "Forms", true) == 0)
                return false;

            return true;
        }

        /// <summary>
        /// Builds client script that clears the search term for the linked view and posts to the
        /// current page with RootFolder and the braced View in the query string.
        /// </summary>
        private string getQueryDocExplore(SPFolder pFolder)
        {
            string squery =string.Empty;
            squery = "javascript:ClearSearchTerm('"+SPEncode.UrlEncode(this.viewID)+"');";
            // %7b and %7d are the URL-encoded braces; the request decodes them, and
            // initFolderManage and ExecFolderOpen strip them off again.
            string squrlp = string.Format("RootFolder={0}&View=%7b{1}%7d",
                SPEncode.UrlEncode(pFolder.ServerRelativeUrl), SPEncode.UrlEncode(this.viewID));

            string sUrlDocLib = this.Context.Request.Url.ToString();
            if (sUrlDocLib.IndexOf("?") != -1)
                sUrlDocLib = sUrlDocLib.Substring(0, sUrlDocLib.IndexOf("?"));

            squery += "javascript:SubmitFormPost('"+sUrlDocLib+"?"+squrlp+"');javascript:return false;";
                
            return squery;
        }

        /// <summary>
        /// Builds an absolute URL to the library view for the given folder; it relies on Web and
        /// view having been set by FillTreeView.
        /// </summary>
        private string getQueryFolderDocExplore(SPFolder pFolder)
        {
            string squery =string.Empty;
            
            squery += string.Format("{0}/{1}",this.Web.Url,this.view.Url);
            squery += string.Format("?RootFolder={0}&View=%7b{1}%7d",
                SPEncode.UrlEncode(pFolder.ServerRelativeUrl), SPEncode.UrlEncode(this.view.ID.ToString()).ToUpper());
            return squery;
        }

        /// <summary>
        /// Appends a heading and the HTML-encoded message, so several failures in one request are
        /// all shown.
        /// </summary>
        private void displayError(string ErrorEntete, string ErrorMessage)
        {
            this.sMsgError += "<HR><font color=\"#ff0000\">Error : "+ErrorEntete+".</font><HR>"+SPEncode.HtmlEncode(ErrorMessage)+"<HR>";
        }

        /// <summary>
        /// Writes the already-formatted HTML message and then a link that calls
        /// MSOTlPn_ShowToolPane with this part's ID to open its settings pane.
        /// </summary>
        private void displayError(string errorMessage, HtmlTextWriter output)
        {
            output.Write(errorMessage);
            output.Write("<a href=\"javascript:MSOTlPn_ShowToolPane(1,'" + this.ID + "');\">Click this link to open the configuration part.</a>");
        }

        private void TreeView2_Load(object sender, System.EventArgs e)
        {
            if (TreeView.Items.Count == 0)
            {
                MyTreeViewItem oItemR=new MyTreeViewItem();
                oItemR.Text="ROOT";
                TreeView.Items.Add(oItemR);

                MyTreeViewItem oItem1=new MyTreeViewItem();
                oItem1.Text="Doc2";
                oItemR.Items.Add(oItem1);

                MyTreeViewItem oItem3=new MyTreeViewItem();
                oItem3.Text="alphaFolder1";
                oItem3.Image=this.ClassResourcePath+"\\base.gif";
                oItem3.Value="Root oItF1";
                oItem3.LoadOnExpand=true;
                oItem3.Open=true;
                oItemR.Items.Add(oItem3);

                MyTreeViewItem oItem31=new MyTreeViewItem();
                oItem31.Text="Doc31";
                oItem3.Items.Add(oItem31);

                MyTreeViewItem oItem32=new MyTreeViewItem();
                oItem32.Text="Doc32";
                oItem3.Items.Add(oItem32);

                MyTreeViewItem oItem4=new MyTreeViewItem();
                oItem4.Text="alphaFolder1";
                oItemR.Items.Add(oItem4);

                MyTreeViewItem oItem5=new MyTreeViewItem();
                oItem5.Text="DocF21";
                oItem4.Items.Add(oItem5);

                MyTreeViewItem oItem6=new MyTreeViewItem();
                oItem6.Text="DocF21";
                oItem4.Items.Add(oItem6);
            }
        }

	}
}
