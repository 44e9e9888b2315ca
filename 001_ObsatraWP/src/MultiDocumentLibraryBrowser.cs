/*
 * Lists the document libraries of a SharePoint web in a multi-column DataList, with each cell
 * drawn by DocBrowserTemplate. OnLoad picks the web from one of three sources, in order: a URL
 * received from a connected provider part and kept in view state, a querystring value, or the
 * WebSite property. CreateChildControls builds the DataList unless an error is already recorded.
 * Its PreRender handler binds it to the filtered, title-sorted libraries, and RenderWebPart writes
 * either the list or the stored error markup. The sMsgError field is the error state these steps
 * share; SPFolderComparer orders SPFolder objects by name.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Xml.Serialization;
using System.Collections;
using System.ComponentModel;
using Microsoft.SharePoint;
using Microsoft.SharePoint.Utilities;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using Microsoft.SharePoint.WebPartPages.Communication;


namespace Obsatra.WP
{

	[
	DefaultProperty(""),
	ToolboxData("<{0}:MultiDocumentLibraryBrowser runat=server></{0}:MultiDocumentLibraryBrowser>"),
	XmlRoot(Namespace="Obsatra.WP")
	]

	//------------------------------------------
	// Communication with other webparts :
	// consumes a cell holding the url of the web site whose document libraries are displayed

	public class MultiDocumentLibraryBrowser :WebPart, IMultiParameter, ICellConsumer
	//------------------------------------------------------
	{
		#region ----- Variables
		private const string TRACE_CLASS_ID = "MultiDocLibBrowser";

		private const string defaultText = "Obsatra Document Library Browser Dynamic";

		/// <summary>
		/// Holds ready-made error HTML built by displayError; any non-empty value stops
		/// CreateChildControls from adding the list and makes RenderWebPart show the error instead.
		/// </summary>
		private string sMsgError = string.Empty;

		/// <summary>
		/// Replaced by a new instance in CreateChildControls; the initializer only keeps the field
		/// non-null before that runs.
		/// </summary>
		private DataList DtRender = new DataList();
		
		/// <summary>
		/// Set by GetSPwebFromUrl and read through GetSPweb by the list query and the item
		/// template; it stays null if opening a remote site fails.
		/// </summary>
		private SPWeb web = null;
		/// <summary>
		/// "local" is matched case-insensitively in GetSPwebFromUrl and selects the web of the
		/// current request.
		/// </summary>
		private string _website = cwebsite;
		private string _queryParam = cqueryParam;
		private int repeatCol = cRepeatCol;  // number of colomn
		private RepeatDirection repeatDir  = RepeatDirection.Horizontal;
		private bool hideFiles = false;
		private bool hideCount = false;
		private bool hideExtension = false;
		private bool openfolderDocLib = false;
		private int depthopenfolder = cDepthopenfolder;
		private string targetName = "_blank";
		private string listToInclude = string.Empty;
		private string listToExclude  = string.Empty;
		private bool orderFolder  = true;
		private bool quickLaunchOnly = false;
		private bool formLibraryOnly = false;
		private bool pictureLibraryOnly = false;
		private bool documentLibraryOnly = false;
		/// <summary>
		/// Normalized, upper-cased forms of the include and exclude strings, built on first use and
		/// reused for every list title tested during the same request.
		/// </summary>
		private string ComparListInclude = string.Empty;		
		private string ComparListExclude = string.Empty;
		private const string cSepar = ";";
		private const string cwebsite = "local";
		private const string cqueryParam = "UrlWSSdoc";
		private const int cRepeatCol = 4;
		private const int cDepthopenfolder = 1;

		
		// Communication
		private bool webpartConnected = false;
	
		/// <summary>
		/// Counts connections made on this part's cell interface; any positive count makes
		/// PreRender wait for a cell value before binding.
		/// </summary>
		private int cellConnectedCount = 0;

		/// <summary>
		/// Must match the name registered in EnsureInterfaces, because PartCommunicationConnect and
		/// GetInitEventArgs compare against it.
		/// </summary>
		private string interfaceNameWP = "CellUrlSiteForMultiDocumentBrowser_WPQ_";
		private string cellName = "Url Site data";
		/// <summary>
		/// URL taken from the provider's cell during this request; it stays empty when no cell
		/// arrives.
		/// </summary>
		private string connValue = string.Empty;
		//------------------------------------------------------
		#endregion
		
		#region Properties

		private bool DoSync
        {
            // Kept in view state so the flag survives a postback: it is true after a new connected
            // URL or design-mode rendering, and it forces PreRender to rebind once.
            get
            {
                if (ViewState["WPSyncDocLib"] != null)
                    return Convert.ToBoolean(ViewState["WPSyncDocLib"]);
                else
                    return false;
            }
            set
            {
                ViewState["WPSyncDocLib"] = value;
            }
        }

		/// <summary>
		/// Last connected URL, kept in view state so later postbacks reopen the same web even
		/// without a new cell value; an empty value means none.
		/// </summary>
		private string ConnValueStore
        {
            get
            {
                if (ViewState["WPConnValueStore_WPQ_"] != null)
					return Convert.ToString(ViewState["WPConnValueStore_WPQ_"]);
                else
                    return string.Empty;
            }
            set
            {
                ViewState["WPConnValueStore_WPQ_"] = value;
            }
        }

		#region web parmater
		/// <summary>
		/// Either an absolute site URL or "local"; it is used only when neither a stored connection
		/// value nor the querystring parameter supplies a URL.
		/// </summary>
		[
		DefaultValue(cwebsite),
		WebPartStorage(Storage.Shared),
		System.ComponentModel.Category("Web options"),
		Browsable(true),
		FriendlyName("WebSite : use an http adress or 'local' for local web"),
		Description("This parameter allow to choose a distant Web site or this local one with 'local' word")
		]
		//------------------------------------------------------
		public string WebSite
		{
			get { return _website; }
			set { _website = value; }
		}

		/// <summary>
		/// Name of the querystring key read in OnLoad; its value takes precedence over WebSite but
		/// not over a connected provider's URL.
		/// </summary>
		[
		DefaultValue(cqueryParam),
		System.ComponentModel.Category("Querystring parameter"),
		Browsable(true),
		WebPartStorage(Storage.Shared),
		Description("This parameter allow to choose a querystring variable  which describe the url of the website to display"),
		FriendlyName("Query Parameter (only if you want to pass some url to the page)")
		]
		//------------------------------------------------------
		public string QueryParam
		{
			get { return _queryParam; }
			set { _queryParam = value; }
		}

		#endregion



		#region Display Parameter

		/// <summary>
		/// Also divides the item width in DtRender_Init, so 4 gives each cell 25%.
		/// </summary>
		[
		WebPartStorage(Storage.Shared),
		DefaultValue(cRepeatCol),
		Browsable(true),
		System.ComponentModel.Category("Render parameters"),
		FriendlyName("Column number"),
		Description("number of column")
		]
		//------------------------------------------------------
		public int RepeatCol
	    {
		    get { return repeatCol;	}
		    set { repeatCol = value; }
	    }


		[
		WebPartStorage(Storage.Shared),
		DefaultValue(System.Web.UI.WebControls.RepeatDirection.Horizontal),
		Browsable(true),
		System.ComponentModel.Category("Render parameters"),
		FriendlyName("Direction"),
		Description("Result Direction")
		]
		//------------------------------------------------------
		public System.Web.UI.WebControls.RepeatDirection RepeatDir
		{
			get { return repeatDir;	}
			set { repeatDir = value; }
		}


		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("Treeview parameters"),
		FriendlyName("Hide the files"),
		Description("Show or not the file in the Treeview")
		]
		//------------------------------------------------------
		public bool HideFiles
		{
			 get { return hideFiles;}
			 set { hideFiles = value; }
		}

	


		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("Treeview parameters"),
		FriendlyName("Hide the count info"),
		Description("Show or not the file count in the Treeview")
		]
		//------------------------------------------------------
		public bool HideCount
		{
			get { return hideCount; }
			set { hideCount = value;  }
		}

	

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("Treeview parameters"),
		FriendlyName("Hide file's extension"),
		Description("Show or not the file's extension in the Treeview")
		]
		//------------------------------------------------------
		public bool HideExtension
		{
			get { return hideExtension; }
			set { hideExtension = value; }
		}

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("Treeview parameters"),
		FriendlyName("Open the folder out"),
		Description("use a view on the target document library")
		]
		//------------------------------------------------------
		public bool OpenFolderDocLib
		{
			get { return openfolderDocLib; }
			set { openfolderDocLib = value; }
		}

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(cDepthopenfolder),
		Browsable(true),
		System.ComponentModel.Category("Treeview parameters"),
		FriendlyName("Init : Depth of opened folder "),
		Description("Depth of Folder to init the treeview")
		]
		//------------------------------------------------------
		public int DepthOpenFolder
		{
			get { return depthopenfolder; }
			set { depthopenfolder = value; }
		}

		/// <summary>
		/// Stored as a setting here; the list code shown does not read it, so any use lies with the
		/// item template that receives this part.
		/// </summary>
		[
		WebPartStorage(Storage.Shared),
		DefaultValue("_blank"),
		Browsable(true),
		System.ComponentModel.Category("Treeview parameters"),
		FriendlyName("Target for file/folder"),
		Description("Use for the target frame")
		]
		//------------------------------------------------------
		public string TargetName
		{
			get { return targetName; }
			set { targetName = value;}

		}

		#endregion



		#region list option

		/// <summary>
		/// Semicolon-separated list titles compared case-insensitively and as whole entries; when
		/// it is blank after trimming, every library passes this test.
		/// </summary>
		[
		WebPartStorage(Storage.Shared),
		DefaultValue(""),
		Browsable(true),
		System.ComponentModel.Category("List options"),
		FriendlyName("list to include separate by ;"),
		Description("Exclude all list which name is in this string separated by ;")
		]
		//------------------------------------------------------
		public string ListToInclude
		{
			get { return listToInclude;	}
			set { listToInclude = value; }
		}

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(""),
		Browsable(true),
		System.ComponentModel.Category("List options"),
		FriendlyName("list to exclude separate by ;"),
		Description("Exclude all list which name is in this string separated by ;")
		]
		//------------------------------------------------------
		public string  ListToExclude
		{
			get { return listToExclude;	}
			set { listToExclude = value;}
		}


		/// <summary>
		/// Hidden from the tool pane, so it can only be changed through stored web part properties.
		/// </summary>
		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(false),
		System.ComponentModel.Category("List options"),
		FriendlyName("Folder in alphabetic order"),
		Description("Show or not the list using in the Quick Launch")
		]
		//------------------------------------------------------
		public bool OrderFolder
		{
			get {	return orderFolder;}
			set { orderFolder = value;}
		}

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("List options"),
		FriendlyName("Quick launch list only"),
		Description("Show or not the list using in the Quick Launch")
		]
		//------------------------------------------------------
		public bool QuickLaunchOnly
		{
			get { return quickLaunchOnly; }
			set { quickLaunchOnly = value; }
		}

		/// <summary>
		/// When any of the three "only" flags is set, ManageAddToCol keeps the union of the
		/// selected library types; with none set, every document-library-based list is kept.
		/// </summary>
		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("List options"),
		FriendlyName("Form Library only"),
		Description("Show or not Form Library")
		]
		//------------------------------------------------------
		public bool FormLibraryOnly
		{
			get { return formLibraryOnly; }
			set { formLibraryOnly = value; }
		}

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("List options"),
		FriendlyName("Picture Library only"),
		Description("Show or not Picture Library")
		]
		//------------------------------------------------------
		public bool PictureLibraryOnly
		{
			get { return pictureLibraryOnly; }
			set { pictureLibraryOnly = value; }
		}

		[
		WebPartStorage(Storage.Shared),
		DefaultValue(false),
		Browsable(true),
		System.ComponentModel.Category("List options"),
		FriendlyName("Document Library only"),
		Description("Show or not Document Library")
		]
		//------------------------------------------------------
		public bool DocumentLibraryOnly
		{
			get { return documentLibraryOnly; }
			set { documentLibraryOnly = value; }
		}
		#endregion

		#endregion
		//------------------------------------------------------

		#region CreateChild control, OnLoad, other "subcalling" Methods
		protected override void OnLoad(EventArgs e)
		{
			// Choosing the web here means it is open before the DataList's Init and PreRender
			// handlers ask for it.
			try
            {
				HttpContext.Current.Trace.Warn("OnLoad", WebSite + "-" + cellConnectedCount);

				string tempparam = string.Empty;
				// Check if the querystring holds the parameter
				if (Context.Request.QueryString[_queryParam] != null)
					tempparam = Context.Request.QueryString[_queryParam];              
               
				// Priority example: with a stored connection URL and a querystring value both
				// present, the stored URL wins; with neither, WebSite (by default "local") is
				// used.
				if (ConnValueStore.Length > 0)
					GetSPwebFromUrl(ConnValueStore);
				else if (tempparam.Length > 0)
					GetSPwebFromUrl(tempparam);
				else
					GetSPwebFromUrl(_website);
			

            }
            catch (Exception ex)
            {
				displayError("OnLoad", ex.ToString());
            }            
			// Runs even when choosing the web failed, so the base lifecycle still completes and
			// the error is shown at render time.
			base.OnLoad(e);
		}

        /// <summary>
        /// Opens the web for the given URL, or uses the request's context web for "local" or an
        /// empty string; a failure records an error in sMsgError instead of throwing.
        /// </summary>
        protected void GetSPwebFromUrl(string urlWeb)
        {
            try
            {
                if (urlWeb.ToUpper() != "LOCAL" && urlWeb.Length > 0)
                {
                    try
                    {
                        // Both objects are created per call, so each call registers its own Unload
                        // handler to dispose the pair it opened.
                        SPSite site = new SPSite(urlWeb);
                        web = site.OpenWeb();
                        // The site and its web serve the whole request: both are released when the part unloads.
                        SPWeb siteWeb = web;
                        Unload += delegate { siteWeb.Dispose(); site.Dispose(); };
                    }
                    catch (Exception ex)
                    {
                        // Clearing the stored URL keeps the next postback from retrying the bad
                        // address; it falls back to the querystring or WebSite instead.
                        ConnValueStore = string.Empty;
						urlWeb = string.Empty;
                        displayError("This site url is incorrect for the Multi Treeview WebPart", "Please, choose a correct adress of a SharePoint web Site" + "\n\n" + ex.ToString());
                        return;
                    }

                }
                else
                    web = SPControl.GetContextWeb(Context);

				HttpContext.Current.Trace.Warn("GetSPwebFromUrl", web.Url + " - " + urlWeb);
				// Both catch blocks record the error through displayError and return normally, so
				// callers carry on and the error appears at render time.
				base.CreateChildControls();
            }
            catch (Exception ex)
            {
                displayError("GetSPwebFromUrl", ex.ToString());
            }

        }

		/// <summary>
		/// Builds the DataList only when no error has been recorded so far; otherwise just the base
		/// controls are created.
		/// </summary>
		protected override void CreateChildControls()
		{
			try
			{
				if (sMsgError == string.Empty)
				{
					DtRender = new DataList();

					DtRender.RepeatColumns = repeatCol;  // number of colomn
					DtRender.RepeatDirection = repeatDir;
					DtRender.RepeatLayout = RepeatLayout.Table;


					// Init sets the layout and item template, and PreRender does the data binding,
					// so binding happens late enough to see a URL delivered by connected parts.
					DtRender.Init += new System.EventHandler(DtRender_Init);
					DtRender.PreRender += new System.EventHandler(DtRender_PreRender);

					DtRender.EnableViewState = true;

					// Adding the list to Controls gives it the page lifecycle and view state, so
					// the Init and PreRender handlers above fire.
					Controls.Add(DtRender);
	
				}
				base.CreateChildControls();
			}
			catch(Exception ex)
			{
				displayError("CreateChildControls", ex.ToString());
			}
		}
		#endregion

		#region -- RenderWebparts, GetToolParts

		/// <summary>
		/// Writes either the error markup or the bound DataList; in design mode a banner line comes
		/// first.
		/// </summary>
		protected override void RenderWebPart(HtmlTextWriter output)
		{
			string mcm = "MultiDocLibBrowser_RenderWebPart";

			// Ensures CreateChildControls has run, so DtRender exists and sMsgError reflects any
			// error recorded while the controls were built.
			EnsureChildControls();
			// The error overload adds a link that opens this part's tool pane, so the user can
			// correct the settings.
			if (sMsgError != string.Empty)
			{
				displayError(sMsgError, output);
				return;
			}			

			try
			{
				if (BrowserDesignMode)
					output.Write("<HR>" + defaultText +"<HR>");

				DtRender.RenderControl(output);
			}
			catch(Exception ex)
			{
				// displayError only stores the markup, so it is written directly here; this path
				// does not add the configuration link.
				displayError("RenderWebPart", ex.ToString());
				output.Write(sMsgError);
			}

		}



		/// <summary>
		/// Returns the custom property pane with its "Web options" and "List options" groups
		/// expanded, then the about pane built from the class resource path, then the standard web
		/// part settings.
		/// </summary>
		public override ToolPart[] GetToolParts()
		{
			CustomPropertyToolPart stdPart = new CustomPropertyToolPart();
			stdPart.Title = "Parameters";
			stdPart.FrameType = FrameType.TitleBarOnly;
			stdPart.FrameState = FrameState.Minimized;
            stdPart.Expand("Web options");
            stdPart.Expand("List options");
            ToolPart[] toolparts = new ToolPart[3];

			toolparts[0] = stdPart;
            toolparts[1] = new ToolPartAbout(this.ClassResourcePath + "\\");
			toolparts[2] = new WebPartToolPart(); // Standard miscellaneous properties ("Advanced section")
			return toolparts;
		}


		#endregion

		#region FUNCTIONS & DisplayError
		/// <summary>
		/// Returns the chosen web's document libraries, filtered by the include, exclude,
		/// quick-launch and type settings, as values sorted by title; on any error it returns null
		/// and records the error.
		/// </summary>
		private ICollection GetListForCurrentUser()
		{
			string mcm = "MultiDocLibBrowser_GetListForCurrentUser";

			try
			{
				SortedList SCol = new SortedList();

				//récupération du Web Sharepoint
				SPWeb _web = GetSPweb();

				// Initialize a SPSite by using the URL.
				SPSite site = _web.Site;
				site.CatchAccessDeniedException = true;


				// Restricts enumeration to lists the current user can reach, so each user may see
				// a different set of libraries.
				_web.Lists.ListsForCurrentUser = true;
				_web.Lists.IncludeRootFolder = true;
				foreach (SPList _list in _web.Lists) 
				{
					// Keeps lists based on document libraries but drops the site template, web
					// part, list template and data source catalogs, which share that base type.
					if (_list.BaseType == SPBaseType.DocumentLibrary
						&& _list.BaseTemplate != SPListTemplateType.WebTemplateCatalog
						&& _list.BaseTemplate != SPListTemplateType.WebPartCatalog
						&& _list.BaseTemplate != SPListTemplateType.ListTemplateCatalog
						&& _list.BaseTemplate != SPListTemplateType.DataSources)
					{
						// The filters apply in order: include, then exclude, then quick launch. A
						// title in both strings is therefore excluded.
						if (listToInclude.Trim() == string.Empty || IsAnIncludeList(_list.Title))
							if (listToExclude.Trim() == string.Empty || ! IsAnExcludeList(_list.Title))
								if (quickLaunchOnly)
								{
									if (_list.OnQuickLaunch)
										ManageAddToCol(ref SCol, _list);
								}
								else
									ManageAddToCol(ref SCol, _list);
					}
				}

               // SortedList keeps its keys ordered, so the DataList shows libraries alphabetically
               // by title.
               return SCol.Values ;
			}
			catch(Exception ex)
			{
				displayError("GetListForCurrentUser",ex.ToString());
				return null;
			}
		}


		/// <summary>
		/// Tests whether a title appears as a whole entry in ListToInclude. Example: "Docs;Reports"
		/// becomes ";DOCS;REPORTS;", so "reports" matches but "Rep" does not.
		/// </summary>
		private bool IsAnIncludeList(string TitleList)
		{
			string mcm = "MultiDocLibBrowser_IsAnIncludeList";

			try
			{
				if (ComparListInclude == string.Empty)
				{
					ComparListInclude = listToInclude.ToUpper();
					// The callers only reach here when the trimmed setting is non-empty, so
					// indexing the first and last characters does not go out of range.
					if (ComparListInclude[ComparListInclude.Length-1] != Convert.ToChar(cSepar))
						ComparListInclude += cSepar;

					if (ComparListInclude[0] != Convert.ToChar(cSepar))
						ComparListInclude = cSepar + ComparListInclude;
				
				}
				if (ComparListInclude.IndexOf(cSepar+ TitleList.ToUpper() + cSepar) != -1)
					return true;
				else
					return false;
			}
			catch(Exception ex)
			{
				displayError("IsAnIncludeList",ex.ToString());
				return false;
			}
		}


		/// <summary>
		/// Works like IsAnIncludeList but on ListToExclude, with its own cached normalized string.
		/// </summary>
		private bool IsAnExcludeList(string TitleList)
		{
			string mcm = "MultiDocLibBrowser_IsAnExcludeList";
			
			try
			{

				if (ComparListExclude == string.Empty)
				{
					ComparListExclude = listToExclude.ToUpper();
					if (ComparListExclude[ComparListExclude.Length-1] != Convert.ToChar(cSepar))
						ComparListExclude += cSepar;

					if (ComparListExclude[0] != Convert.ToChar(cSepar))
						ComparListExclude = cSepar + ComparListExclude;

				}
				if (ComparListExclude.IndexOf(cSepar+ TitleList.ToUpper() + cSepar) != -1)
					return true;
				else
					return false;
			}
			catch(Exception ex)
			{
				displayError("IsAnExcludeList",ex.ToString());
				return false;
			}
		}



		/// <summary>
		/// Adds a list keyed by title, and only if it passes the type flags. A second list with a
		/// title already present makes Add throw, which is caught and recorded as an error message.
		/// </summary>
		private void ManageAddToCol(ref SortedList Col, SPList List)
		{
			string mcm = "MultiDocLibBrowser_ManageAddToCol";

			try
			{
				// Example: with PictureLibraryOnly and FormLibraryOnly set, picture and form
				// libraries are added while ordinary document libraries are skipped.
				if (pictureLibraryOnly || documentLibraryOnly || formLibraryOnly)
				{
					if (List.BaseTemplate == SPListTemplateType.PictureLibrary && pictureLibraryOnly)
						Col.Add(List.Title,List);
					if (List.BaseTemplate == SPListTemplateType.XMLForm && formLibraryOnly)
						Col.Add(List.Title,List);
					if (List.BaseTemplate == SPListTemplateType.DocumentLibrary && documentLibraryOnly)
						Col.Add(List.Title,List);
				}
				else
					Col.Add(List.Title,List);
			}
			catch(Exception ex)
			{
				displayError("IsAnExcludeList",ex.ToString());
			}
		}



		/// <summary>
		/// Binds the DataList on the first render, when it has no items, or when DoSync asks for a
		/// refresh; a connected part binds only once a cell value has arrived in this request.
		/// </summary>
		private void DtRender_PreRender(object sender, System.EventArgs e)
        {
 			try
			{
				if (DtRender.Items.Count == 0 || DoSync)
                {
               		// Re-runs the web selection so the web matches a connection value stored by
               		// CellReady earlier in this request.
               		OnLoad(e);
                    // Without connections the list binds at once. With connections it waits for
                    // connValue, so a provider that sends no cell leaves the list unbound and
                    // DoSync unchanged.
                    if (cellConnectedCount <= 0)
                    {
                        DtRender.DataSource = GetListForCurrentUser();
                        DtRender.DataBind();
                        DoSync = false;
                    }
                    else
                    {
						if (connValue.Length > 0)
                        {
							DtRender.DataSource = GetListForCurrentUser();
                            DtRender.DataBind();
                            DoSync = false;
                        }
                    }
                }

                #region Design Mode (Web, VS.NET) - refresh if we switch the web part from design to normal mode
                // refresh query options if we switch the web part from design to normal mode
                if (BrowserDesignMode)
                {
                    // Setting the flag after binding means only the next request rebinds, which
                    // refreshes the list when the part leaves design mode.
                    DoSync = true; // the next time it will refresh
                }
                #endregion
            }
			catch (Exception ex)
            {
                displayError("DtRender_PreRender", ex.ToString());
            }
        }
	  
		/// <summary>
		/// Set the layout and the item template of the data list
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void DtRender_Init(object sender, System.EventArgs e)
		{
			try
			{
				DtRender.Width = new Unit("100%");

				DtRender.ItemStyle.VerticalAlign = VerticalAlign.Top;
				DtRender.ItemStyle.HorizontalAlign = HorizontalAlign.NotSet;

				// Integer division spreads the columns evenly: 3 columns give 33% each. A
				// RepeatCol of 0 throws DivideByZeroException, which the catch records as an
				// error.
				DtRender.ItemStyle.Width = new Unit(Convert.ToString(100/repeatCol) + "%");

				//Passage du chemin de la ressource 
				DocBrowserTemplate oTemplate = new DocBrowserTemplate(this);
				// The template gets this part, the resource folder path and the web chosen so far;
				// CellReady calls this method again when the connected URL changes.
				oTemplate.ClassRessource = this.ClassResourcePath + "\\";
				oTemplate.CurrentWeb = GetSPweb();

				//Linking to template
				DtRender.ItemTemplate = oTemplate;
			}
			catch (Exception ex)
            {
               displayError("DtRender_Init",ex.ToString());
			}
		}

		/// <summary>
		/// May return null if no web could be opened; GetListForCurrentUser's catch then records
		/// the failure.
		/// </summary>
		private SPWeb GetSPweb()
		{
			return web;   
		}

		/// <summary>
		/// Stores, but does not write, an error block: a red heading plus a hidden, HTML-encoded
		/// detail log that a link toggles open. The control ID in {2} keeps function and element
		/// IDs unique when several parts share a page, and doubled braces survive string.Format.
		/// </summary>
		private void displayError(string ErrorEntete, string ErrorMessage)
		{
			// DISPLAY the error message
			// Display +/- boxing javascript code
			string strscript =	 @"
<script language='javascript'>
function HideLog{2}()
{{
	var oDiv = document.getElementById(""LogErr{2}"");
	var oLnk = document.getElementById(""LinkErr{2}"");
	oLnk.fontWeight='bold';


	if(oDiv.style.display == 'none' )
		{{
		oLnk.innerHTML  = '- Hide Log -';
		oDiv.style.display = '';
		}}
	else
		{{
		oLnk.innerHTML  = '- Show Log -';
		oDiv.style.display = 'none'; 
		}}
}}
</script>
<HR><font color='#ff0000'>Error : <B>{0}</B>.</font><HR>
<A   id='LinkErr{2}'style='color:green' href='javascript:HideLog{2}(this);'>- Show Log -</A>
<span id='LogErr{2}' style='display:none'><BR>{1}<Br></span>



";
			// A later error replaces the stored one, so only the most recent message is shown.
			sMsgError = string.Format(strscript, ErrorEntete, SPEncode.HtmlEncodePreserveSpaces(ErrorMessage),ID);
		}

		/// <summary>
		/// Writes already-built error markup and then a link that opens the tool pane for this
		/// part's ID.
		/// </summary>
		private void displayError(string errorMessage, System.Web.UI.HtmlTextWriter output)
		{
			// DISPLAY the error message
			output.Write(errorMessage);
			output.Write("<a href=\"javascript:MSOTlPn_ShowToolPane(1,'" + this.ID + "');\">- Click this link to open the configuration part. -</a>");
	
		}


		#endregion

        #region --- Communication part between webparts
		/// <summary>
		/// Raised by PartCommunicationInit to tell connected providers which field name this
		/// consumer expects.
		/// </summary>
		public event CellConsumerInitEventHandler CellConsumerInit;
		//------------------------------------------------------
		/// <summary>
		/// Overload for connection
		/// </summary>
		//------------------------------------------------------
		public override void EnsureInterfaces()
		{
			//------------------------------------------------------
			try
            {
				// Registers one server-side ICellConsumer interface with -1 as the connection
				// limit. Any registration exception is swallowed, so the part still renders
				// without connections.
				RegisterInterface(
					interfaceNameWP, 
					"ICellConsumer",
					-1,
					ConnectionRunAt.Server,
					this,
					"CellUrlSiteTVMConsumer_WPQ_",
					"Consumes an url for the multi doc lib browser from",
					"Consumes a url to init the multi doc lib browser");
			}
            catch (Exception)
            {
            }
		}

		//------------------------------------------------------
		/// <summary>
		/// Overload
		/// </summary>
		/// <returns></returns>
		//------------------------------------------------------
		public override ConnectionRunAt CanRunAt()
		{
			// Connections run only on the server, matching the interface registered above.
			return ConnectionRunAt.Server;
		}

		//------------------------------------------------------
		/// <summary>
		/// Overload
		/// </summary>
		/// <param name="interfaceName"></param>
		/// <param name="connectedPart"></param>
		/// <param name="connectedInterfaceName"></param>
		/// <param name="runAt"></param>
		//------------------------------------------------------
		public override void PartCommunicationConnect(string interfaceName, WebPart connectedPart, string connectedInterfaceName, ConnectionRunAt runAt)
		{
			// Controls are built before connection state changes, so the list exists when the
			// later connection events arrive.
			EnsureChildControls();

			// Only connections on this part's own interface are counted; the count is what makes
			// PreRender wait for a cell.
			if (interfaceName == interfaceNameWP)
			{
				webpartConnected = true;
				cellConnectedCount++;
			}
		}
		//------------------------------------------------------
		/// <summary>
		/// Overload
		/// </summary>
		//------------------------------------------------------
		public override void PartCommunicationInit()
		{
			// Fires only when at least one connection exists and some handler is attached, sending
			// the field name "Url Site data".
			if (cellConnectedCount > 0 && CellConsumerInit != null)
			{
				CellConsumerInitEventArgs args = new CellConsumerInitEventArgs();
				args.FieldName = cellName;

				CellConsumerInit(this, args);
			}
		}
		//------------------------------------------------------
		/// <summary>
		/// Overload
		/// </summary>
		/// <param name="interfaceName"></param>
		/// <returns></returns>
		//------------------------------------------------------
		public override InitEventArgs GetInitEventArgs(string interfaceName)
		{
			// Returns init arguments only for this part's interface name and null for any other.
			if (interfaceName == interfaceNameWP)
			{
				EnsureChildControls();

				CellConsumerInitEventArgs args =  new CellConsumerInitEventArgs();
				args.FieldName = cellName;
			
				return args;
			}
			else
				return null;
		}

		//------------------------------------------------------
		/// <summary>
		/// Public consumer method
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="cellReadyArgs"></param>
		//------------------------------------------------------
		public void CellReady(object sender, CellReadyEventArgs cellReadyArgs)
		{
			// A null cell leaves connValue empty, so a connected part stays unbound for this
			// request.
			if (cellReadyArgs.Cell != null)
			{
				connValue = cellReadyArgs.Cell.ToString();
				// A comma at any position other than the first trims the value to the text before
				// the first comma and lower-cases it: "Alpha,Beta" becomes "alpha". A value with
				// no comma is only lower-cased, and one that starts with a comma is kept as sent.
				if (connValue.IndexOf(',') != 0)
					connValue = connValue.Split(',')[0].ToLower();


				HttpContext.Current.Trace.Warn("COMPARAISON: " + connValue + " - " + ConnValueStore);

				// A changed URL is stored for later postbacks, flagged for rebinding and passed to
				// a freshly built item template.
				if (connValue != ConnValueStore)
				{
					ConnValueStore = connValue;
					DoSync = true;
					DtRender_Init(this, null);
			 		HttpContext.Current.Trace.Warn("WebSite: " +  WebSite);
				}
                // Runs whether or not the value changed, so the web for the connected URL is open
                // before PreRender binds.
                GetSPwebFromUrl(connValue);
			}
		}
		//------------------------------------------------------
		/// <summary>
		/// Overload Public Consumer method
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="cellProviderInitArgs"></param>
		//------------------------------------------------------
		public void CellProviderInit(object sender, CellProviderInitEventArgs cellProviderInitArgs)
		{
		}
		#endregion


    }




	#region SORT ARRAY LIST
    /// <summary>
    /// Orders SPFolder objects by name, ignoring case; it is written for sorting through the
    /// non-generic IComparer interface.
    /// </summary>
    public class SPFolderComparer : IComparer
    {


        public SPFolderComparer()
        {
        }



        #region IComparer Members

        /// <summary>
        /// Throws ArgumentException when either argument is not an SPFolder, so a mixed collection
        /// cannot be sorted with it.
        /// </summary>
        public int Compare(object x, object y)
        {
            SPFolder _xfolder;
            if (x is SPFolder)
                _xfolder = x as SPFolder;
            else
                throw (new ArgumentException("Object is not of type SPList."));

            SPFolder _yfolder;
            if (y is SPFolder)
                _yfolder = y as SPFolder;
            else
                throw (new ArgumentException("Object is not of type SPList."));

            // Example: "archive" sorts before "Budget" because the comparison ignores case.
            return String.Compare(_xfolder.Name, _yfolder.Name, true);
        }

        #endregion
    }
	#endregion
}
