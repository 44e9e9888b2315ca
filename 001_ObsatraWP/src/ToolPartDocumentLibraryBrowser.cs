/*
 * Builds the Parameters pane for the document library browser web part: labelled dropdowns,
 * checkboxes and a depth box, filled from the current site and page, whose values are copied back
 * to the web part on apply. Every step reads or writes that web part through
 * ParentToolPane.SelectedWebPart cast to IDocumentLibraryBrowser. CreateChildControls builds the
 * controls and localizes their text. Each dropdown fills itself in its Load handler only while it
 * is empty, and a library change posts back to refill the view and attach lists. Errors from all
 * steps gather in sMsgError and are rendered at the end.
 */
using System;
using Obsatra.WP.Utility;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Serialization;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using WebPart = Microsoft.SharePoint.WebPartPages.WebPart;
using System.Collections;
using System.Resources;

namespace Obsatra.WP
{
    public class ToolPartDocumentLibraryBrowser : ToolPart
    {
        /// <summary>
        /// Lists the names in ResXReader.arrayLangue; its value picks the resource set used for
        /// every label in the pane.
        /// </summary>
        private DropDownList ddlDocLanguage = null;
        private Label lblDocLib = null;
        private DropDownList ddlDocLib = null;
        private Label lblDocLibView = null;
        private DropDownList ddlDocLibView = null;
        private Label lblAttachDocLib = null;
        private CheckBox chkAttachDocLib = null;
        /// <summary>
        /// Lists the list view web parts on this page that show the chosen library; each value is a
        /// web part ID, and the placeholder entries use "-1".
        /// </summary>
        private DropDownList ddlAttachDocLib = null;
        private Label lblTarget = null;
        private DropDownList ddlTarget = null;
        private CheckBox chkHideFiles = null;
        private CheckBox chkHideCount = null;
        private CheckBox chkHideExtension = null;
        private CheckBox chkOpenFolderDocLib = null;
        private Label lblDepth = null;
        private TextBox txtbDepth = null;
        /// <summary>
        /// Checks txtbDepth against a one-digit pattern; RenderToolPart compares its type to skip
        /// the line break before it.
        /// </summary>
        private RegularExpressionValidator reqDepth = null;

        /// <summary>
        /// HTML collected by displayError across all handlers in one request and written after the
        /// pane's content; it only grows.
        /// </summary>
        string sMsgError = string.Empty;

        string Message = "";
        public ToolPartDocumentLibraryBrowser()
        {
            // Replaced by the localized Tp_ParameterTitle once fillLibControl runs from
            // CreateChildControls.
            Title = "Parameters";
        }

        #region Overrides of ToolPart
        public override void ApplyChanges()
        {
            try
            {
                // The controls must exist before their values are read; EnsureChildControls
                // creates them if no earlier step has.
                EnsureChildControls();
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                part.DocLibName = this.ddlDocLib.SelectedValue;
                part.HideFiles = this.chkHideFiles.Checked;
                part.HideCount = this.chkHideCount.Checked;
                part.HideExtension = this.chkHideExtension.Checked;
                part.TargetName = this.ddlTarget.SelectedValue;
                part.OpenFolderDocLib = this.chkOpenFolderDocLib.Checked;
                part.Langue = this.ddlDocLanguage.SelectedValue;
                part.DocLibViewId = this.ddlDocLibView.SelectedValue;
                // An empty box leaves DepthOpenFolder unchanged, and " 3 " is trimmed and stored
                // as 3. Non-numeric text makes Convert.ToInt32 throw, which skips the remaining
                // assignments and is reported through displayError.
                String strDepthOpenFolder = txtbDepth.Text.Trim();
                if (strDepthOpenFolder != string.Empty) part.DepthOpenFolder = Convert.ToInt32(strDepthOpenFolder);
                part.AttachWPDocLib = this.chkAttachDocLib.Checked;

                // "-1" is the value of the "Please select" and "No Doc Lib webpart" entries, so
                // choosing one clears the link.
                if (chkAttachDocLib.Checked && this.ddlAttachDocLib.SelectedItem.Value != "-1") part.IdWPDocLib = this.ddlAttachDocLib.SelectedValue;
                else part.IdWPDocLib = "";

                // Set last, so it is reached only when every assignment above succeeded; any
                // exception jumps straight to the catch.
                part.DoSync = true;
            }
            catch (Exception ex)
            {
                displayError("ApplyChanges", ex.ToString());
            }
        }

        /// <summary>
        /// Nothing to copy here, because each control takes the web part's value when it is created
        /// or loaded.
        /// </summary>
        public override void SyncChanges()
        {

        }

        public override void CancelChanges()
        {

        }

        /// <summary>
        /// Writes the controls in the order they were added to Controls, inside a padded div.
        /// </summary>
        protected override void RenderToolPart(HtmlTextWriter output)
        {

            try
            {
                EnsureChildControls();
                output.Write("<div style='padding:5px;width:100%'>");

                for (int i = 0; i <= Controls.Count - 1; i++)
                {
                    // A double line break goes before every control except the first and the
                    // validator, so the validator's message sits right after the depth textbox.
                    if (Controls[i].GetType() != reqDepth.GetType() && i != 0) output.Write("<br><br>");
                    Controls[i].RenderControl(output);
                }

                output.Write("</div>");

                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
            }
            catch (Exception ex)
            {
                displayError("RenderToolPart", ex.ToString());
            }

            // Written outside the try, so errors from CreateChildControls, the handlers and this
            // method appear even when rendering the controls failed.
            if (sMsgError != string.Empty) output.Write(sMsgError);
        }
        #endregion

        #region Implementation du WebPart
        /// <summary>
        /// Controls are added in display order because RenderToolPart walks Controls in sequence.
        /// An exception partway through leaves the later controls uncreated and is reported through
        /// displayError.
        /// </summary>
        protected override void CreateChildControls()
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;

                ddlDocLanguage = new DropDownList();
                // AutoPostBack sends a language change back at once, so
                // ddlDocLanguage_SelectedIndexChanged can relabel the pane.
                ddlDocLanguage.AutoPostBack = true;
                ddlDocLanguage.Load += new EventHandler(ddlDocLanguage_Load);
                ddlDocLanguage.SelectedIndexChanged += new EventHandler(ddlDocLanguage_SelectedIndexChanged);
                this.Controls.Add(ddlDocLanguage);

                lblDocLib = new Label();
                this.Controls.Add(lblDocLib);

                // Added before ddlDocLibView and ddlAttachDocLib, so its Load handler fills it
                // first and their Load handlers can read its SelectedValue.
                ddlDocLib = new DropDownList();
                // Posting back on a library change lets ddlDocLib_SelectedIndexChanged refill the
                // view and attach lists for that library.
                ddlDocLib.AutoPostBack = true;
                ddlDocLib.Load += new EventHandler(ddlDocLib_Load);
                ddlDocLib.SelectedIndexChanged += new EventHandler(ddlDocLib_SelectedIndexChanged);
                this.Controls.Add(ddlDocLib);

                lblDocLibView = new Label();
                this.Controls.Add(lblDocLibView);


                ddlDocLibView = new DropDownList();
                // This dropdown and chkOpenFolderDocLib start disabled when the web part is
                // attached to a list view web part. chkAttachDocLib_CheckedChanged keeps them in
                // step with the checkbox.
                ddlDocLibView.Enabled = !part.AttachWPDocLib;
                ddlDocLibView.Load += new EventHandler(ddlDocLibView_Load);
                this.Controls.Add(ddlDocLibView);



                lblTarget = new Label();
                this.Controls.Add(lblTarget);

                ddlTarget = new DropDownList();
                ddlTarget.Load += new EventHandler(ddlTarget_Load);
                this.Controls.Add(ddlTarget);



                chkHideFiles = new CheckBox();
                chkHideFiles.Checked = part.HideFiles;
                this.Controls.Add(chkHideFiles);

                chkHideCount = new CheckBox();
                chkHideCount.Checked = part.HideCount;
                this.Controls.Add(chkHideCount);

                chkHideExtension = new CheckBox();
                chkHideExtension.Checked = part.HideExtension;
                this.Controls.Add(chkHideExtension);



                chkOpenFolderDocLib = new CheckBox();
                chkOpenFolderDocLib.Enabled = !part.AttachWPDocLib;
                chkOpenFolderDocLib.Checked = part.OpenFolderDocLib;
                this.Controls.Add(chkOpenFolderDocLib);



                lblDepth = new Label();
                this.Controls.Add(lblDepth);


                txtbDepth = new TextBox();
                txtbDepth.MaxLength = 5;
                txtbDepth.Width = 45;
                // The ID is set so that reqDepth can name this box in ControlToValidate.
                txtbDepth.ID = "txtbDepth";
                txtbDepth.Text = part.DepthOpenFolder.ToString();

                reqDepth = new RegularExpressionValidator();
                reqDepth.ControlToValidate = txtbDepth.ID;
                // Accepts exactly one digit, so 0 to 9 pass and 12 is flagged.
                reqDepth.ValidationExpression = @"^\d$";

                this.Controls.Add(txtbDepth);
                this.Controls.Add(reqDepth);




                lblAttachDocLib = new Label();
                this.Controls.Add(lblAttachDocLib);

                chkAttachDocLib = new CheckBox();
                chkAttachDocLib.Checked = part.AttachWPDocLib;
                // Posts back at once so chkAttachDocLib_CheckedChanged can enable or disable the
                // dependent controls.
                chkAttachDocLib.AutoPostBack = true;
                chkAttachDocLib.CheckedChanged += new EventHandler(chkAttachDocLib_CheckedChanged);
                this.Controls.Add(chkAttachDocLib);


                ddlAttachDocLib = new DropDownList();
                ddlAttachDocLib.Enabled = part.AttachWPDocLib;
                ddlAttachDocLib.Load += new EventHandler(ddlAttachDocLib_Load);
                this.Controls.Add(ddlAttachDocLib);

                // With no stored language, the entry whose text is US is marked, which matches the
                // US fallback in fillLibControl.
                if (part.Langue == string.Empty)
                {
                    foreach (ListItem l in ddlDocLanguage.Items)
                    {
                        if (l.Text == "US") l.Selected = true;    
                    }
                }

                // Must run after every label and checkbox above exists, since it assigns their
                // Text.
                fillLibControl(part.Langue);
            }
            catch (Exception ex)
            {
                displayError("CreateChildControls",ex.ToString());
            }

        }

        private void FillControls()
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                SPWeb site = SPControl.GetContextWeb(this.Context);
            }
            catch (Exception ex)
            {
                displayError("FillControls", ex.ToString());
            }
        }

        private void ddlTarget_Load(object sender, EventArgs e)
        {
            // Items survive postbacks, so filling only while the list is empty avoids duplicates
            // and keeps the user's choice; the other Load handlers follow the same rule.
            if (ddlTarget.Items.Count == 0)
            {
                // The values are HTML target names, and ApplyChanges stores them as TargetName.
                ddlTarget.Items.Add(new ListItem("New page", "_blank"));
                ddlTarget.Items.Add(new ListItem("This page", "_self"));


                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;

                foreach (ListItem l in ddlTarget.Items)
                {
                    if (part.TargetName == l.Value)
                    {
                        // A DropDownList cannot hold two selected items, so the earlier selection
                        // is cleared before the match is marked.
                        if (ddlTarget.SelectedItem != null) ddlTarget.SelectedItem.Selected = false;
                        l.Selected = true;
                    }
                }
            }
        }

        private void chkAttachDocLib_CheckedChanged(object sender, EventArgs e)
        {
            try
            {

                this.EnsureChildControls();

                // Mirrors the enabled states that CreateChildControls set from AttachWPDocLib, now
                // following the checkbox.
                ddlAttachDocLib.Enabled = chkAttachDocLib.Checked;
                ddlDocLibView.Enabled = !chkAttachDocLib.Checked;
                chkOpenFolderDocLib.Enabled = !chkAttachDocLib.Checked;

            }
            catch (Exception ex)
            {
                displayError("chkAttachDocLib_CheckedChanged", ex.ToString());
            }
        }

        private void ddlDocLib_Load(object sender, EventArgs e)
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                SPWeb site = SPControl.GetContextWeb(this.Context);

                if (ddlDocLib.Items.Count == 0)
                {
                    foreach (SPList l in site.Lists)
                    {
                        // Keeps document libraries other than the site template, web part and list
                        // template galleries, which also have the document library base type.
                        if (l.BaseType == SPBaseType.DocumentLibrary && l.BaseTemplate != SPListTemplateType.WebTemplateCatalog && l.BaseTemplate != SPListTemplateType.WebPartCatalog && l.BaseTemplate != SPListTemplateType.ListTemplateCatalog)
                        {
                            // Text and value are both the title, which FillddlDocLibView and
                            // FillAttachDocLib later match against.
                            ListItem li = new ListItem(l.Title, l.Title);
                            if (part.DocLibName == l.Title)
                            {
                                if (ddlDocLib.SelectedItem != null) ddlDocLib.SelectedItem.Selected = false;
                                li.Selected = true;
                            }
                            ddlDocLib.Items.Add(li);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                displayError("ddlDocLib_Load", ex.ToString());
            }
        }

        private void ddlAttachDocLib_Load(object sender, EventArgs e)
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                SPWeb mySPWeb = SPControl.GetContextWeb(this.Context);

                    // Relies on ddlDocLib already being filled, so the list shows web parts for
                    // the library selected there.
                    if (ddlAttachDocLib.Items.Count < 1) FillAttachDocLib(ddlDocLib.SelectedValue);

            }
            catch (Exception ex)
            {
                displayError("ddlAttachDocLib_Load", ex.ToString());
            }
        }

        /// <summary>
        /// Fills the views only while the list is empty; later library changes refill it through
        /// ddlDocLib_SelectedIndexChanged.
        /// </summary>
        private void ddlDocLibView_Load(object sender, EventArgs e)
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                SPWeb mySPWeb = SPControl.GetContextWeb(this.Context);

                if (ddlDocLibView.Items.Count == 0) FillddlDocLibView(ddlDocLib.SelectedValue);
            }
            catch (Exception ex)
            {
                displayError("ddlDocLibView_Load", ex.ToString());
            }
        }

        private void ddlDocLanguage_Load(object sender, EventArgs e)
        {
            if (ddlDocLanguage.Items.Count == 0)
            {
                ListItem li = null;
                foreach (string s in ResXReader.arrayLangue)
                {
                    li = new ListItem(s, s);
                    ddlDocLanguage.Items.Add(li);
                }

                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                // Clearing first means that when part.Langue matches no entry, nothing is marked
                // and the first entry is shown.
                if (ddlDocLanguage.SelectedItem != null) ddlDocLanguage.SelectedItem.Selected = false;

                foreach (ListItem l in ddlDocLanguage.Items)
                {
                    if (l.Text == part.Langue) l.Selected = true;
                }
            }
        }
        private void ddlDocLib_SelectedIndexChanged(object sender, EventArgs e)
        {
            try
            {

                this.EnsureChildControls();

                // Both lists depend on the library, so a new library clears and refills them;
                // stored selections are applied again where they still match.
                FillddlDocLibView(ddlDocLib.SelectedValue);
                FillAttachDocLib(ddlDocLib.SelectedValue);

            }
            catch (Exception ex)
            {
                displayError("ddlDocLib_SelectedIndexChanged", ex.ToString());
            }
        }

        private void ddlDocLanguage_SelectedIndexChanged(object sender, EventArgs e)
        {

            // Relabels the pane in the chosen language and stores the language on the web part
            // right away, without waiting for ApplyChanges.
            fillLibControl(ddlDocLanguage.SelectedValue);
            IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                part.Langue = ddlDocLanguage.SelectedValue;
        }

        /// <summary>
        /// pSelectDocLib is a library title as held in ddlDocLib; the view list is cleared and
        /// rebuilt on each call.
        /// </summary>
        private void FillddlDocLibView(string pSelectDocLib)
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                SPWeb mySPWeb = SPControl.GetContextWeb(this.Context);
                // The list is looked up by title before the view list is cleared, so a failed
                // lookup reaches the catch and leaves the old items in place.
                SPList l = mySPWeb.Lists[pSelectDocLib];

                // Items are gathered here first and added to the dropdown only after the selection
                // is decided.
                ArrayList li = new ArrayList();
                string DefaultView = string.Empty;
                ddlDocLibView.Items.Clear();
                foreach (SPView view in l.Views)
                {
                    if (!view.Hidden)
                    {
                        string strTitle = view.Title;
                        string strID = view.ID.ToString();
                        // Surrounding braces are removed where present, so a value written as {x}
                        // is kept as x, the form compared with DocLibViewId below.
                        if (strID[0] == '{') strID = strID.Substring(1, strID.Length - 1);
                        if (strID[strID.Length - 1] == '}') strID = strID.Substring(0, strID.Length - 1);

                        if (view.DefaultView)
                        {
                            strTitle = strTitle + " (" + "default view" + ")";
                            DefaultView = strID;
                        }

                        ListItem itemTodrop = new ListItem(strTitle, strID);
                        li.Add(itemTodrop);
                    }
                }

                // The comparison ignores case. With views All Documents (default) and Recent, a
                // stored id equal to Recent's selects Recent. A stored id that matches no visible
                // view, or an empty one, selects All Documents.
                if (part.DocLibViewId != string.Empty)
                {
                    bool TryToChange = false;
                    foreach (ListItem l2 in li.ToArray(typeof(ListItem)))
                    {
                        if (l2.Value.ToLower().Equals(part.DocLibViewId.ToLower()))
                        {
                            l2.Selected = true;
                            TryToChange = true;
                        }
                    }
                    if (!TryToChange)
                    {
                        foreach (ListItem l2 in li.ToArray(typeof(ListItem)))
                        {

                            if (l2.Value.ToLower().Equals(DefaultView.ToLower()))
                            {
                                l2.Selected = true;
                            }
                        }
                    }
                }
                else
                {
                    foreach (ListItem l2 in li.ToArray(typeof(ListItem)))
                    {
                        if (l2.Value.ToLower().Equals(DefaultView.ToLower()))
                        {
                            l2.Selected = true;
                        }
                    }
                }

                // Any earlier selection is cleared before the prepared items, which already carry
                // their selection, are added. With no visible views a placeholder with an empty
                // value is added instead, so ApplyChanges would store an empty DocLibViewId.
                if (li.Count != 0)
                {
                    if (ddlDocLibView.SelectedItem != null) ddlDocLibView.SelectedItem.Selected = false;
                    foreach (ListItem l4 in li.ToArray(typeof(ListItem)))
                        ddlDocLibView.Items.Add(l4);
                }
                else ddlDocLibView.Items.Add(new ListItem("No Doc Lib view ...", string.Empty));
            }
            catch (Exception ex)
            {
                displayError("FillddlDocLibView", ex.ToString());
            }
        }

        /// <summary>
        /// pSelectValue is a library title as held in ddlDocLib.
        /// </summary>
        private void FillAttachDocLib(string pSelectValue)
        {
            try
            {
                IDocumentLibraryBrowser part = (IDocumentLibraryBrowser)base.ParentToolPane.SelectedWebPart;
                SPWeb mySPWeb = SPControl.GetContextWeb(this.Context);
                ddlAttachDocLib.Items.Clear();


                SPWebPartCollection myWebPartCollection = null;
                // Reads the shared web parts of the page being edited, which is identified by the
                // current request URL.
                myWebPartCollection = mySPWeb.GetWebPartCollection(this.Context.Request.Url.ToString(), Storage.Shared);

                ArrayList li = new ArrayList();
                foreach (WebPart w in myWebPartCollection)
                {
                    // This is an exact type match, so subclasses of ListViewWebPart are not
                    // offered.
                    if (w.GetType() == typeof(ListViewWebPart))
                    {
                        ListViewWebPart lvwp = (ListViewWebPart)w;

                        string strListName = lvwp.ListName;
                        // Braces are removed where present so the text can be parsed as a Guid
                        // below.
                        if (strListName[0] == '{') strListName = strListName.Substring(1, strListName.Length-1);
                        if (strListName[strListName.Length - 1] == '}') strListName = strListName.Substring(0, strListName.Length - 1);

                        // A ListName that is not a GUID, or that names no list on this site,
                        // throws here, and that web part is skipped without any report.
                        try
                        {
                            SPList curDocLib = mySPWeb.Lists[new Guid(strListName)];

                            // Only web parts that show the library chosen in ddlDocLib are
                            // offered, with the web part title as text and its ID as value.
                            if (curDocLib != null && curDocLib.Title == pSelectValue)
                                li.Add(new ListItem(lvwp.Title, lvwp.ID));
                        }
                        catch (Exception){}
                    }
                }

                if (li.Count != 0)
                {
                    foreach (ListItem l in li.ToArray(typeof(ListItem)))
                    {
                        if (part.IdWPDocLib == l.Value)
                        {
                            if (ddlAttachDocLib.SelectedItem != null) ddlAttachDocLib.SelectedItem.Selected = false;
                            l.Selected = true;
                        }
                        ddlAttachDocLib.Items.Add(l);
                    }

                    // Inserted after the others are added, so it comes first in the list. It stays
                    // unselected when a stored IdWPDocLib matched, and is the one shown otherwise.
                    this.ddlAttachDocLib.Items.Insert(0, new ListItem("Please select a WP if you want to attach", "-1"));
                }
                else ddlAttachDocLib.Items.Add(new ListItem("No Doc Lib webpart to attach ...", "-1"));
            }
            catch (Exception ex)
            {
                displayError("FillAttachDocLib", ex.ToString());
            }
        }

        private void fillLibControl(string Alias)
        {
            // An empty alias falls back to the US resources.
            if (Alias == string.Empty) Alias = "US";

            ResXReader res = new ResXReader(Alias);

            this.Title = res.ReadString("Tp_ParameterTitle");
            this.lblDocLib.Text = res.ReadString("tool_SelectDoclib");
            this.lblDocLibView.Text = res.ReadString("tool_SelectView");
            this.lblTarget.Text = res.ReadString("tool_SelectTarget");

            this.chkHideFiles.Text = res.ReadString("tool_HideFiles");
            this.chkHideCount.Text = res.ReadString("tool_HideCount");
            this.chkHideExtension.Text = res.ReadString("tool_HideExt");
            this.chkOpenFolderDocLib.Text = res.ReadString("tool_OpenFolder");

            this.lblDepth.Text = res.ReadString("tool_InitDepth");
            this.reqDepth.Text = res.ReadString("tool_NumericAlert");

            this.lblAttachDocLib.Text = res.ReadString("tool_DocAttached");
            this.chkAttachDocLib.Text = res.ReadString("tool_AttachWant");
        }

        void displayError(string ErrorEntete, string ErrorMessage)
        {
            // Messages are appended, so several failures in one request all appear, each with the
            // full exception text including its stack trace.
            sMsgError += "<HR><font color=\"#ff0000\">Error : " + ErrorEntete + ".</font><HR>" + ErrorMessage + "<HR>";
        }
        #endregion
    }
}
