// Stand-in for SharePoint's web part framework: the web part base class, the tool pane with its
// tool parts, the list view part, the cell connection types and the page script the parts call.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Reflection;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using Microsoft.SharePoint.WebPartPages.Communication;

namespace Microsoft.SharePoint.WebPartPages
{
    public enum Storage { None, Personal, Shared }
    public enum FrameType { Default, TitleBarOnly }
    public enum FrameState { Normal, Minimized }

    [AttributeUsage(AttributeTargets.Property)]
    public class WebPartStorageAttribute : Attribute
    {
        public Storage Storage { get; private set; }
        public WebPartStorageAttribute(Storage storage) { Storage = storage; }
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class FriendlyNameAttribute : Attribute
    {
        public string FriendlyName { get; private set; }
        public FriendlyNameAttribute(string name) { FriendlyName = name; }
    }

    public abstract class WebPart : Control, INamingContainer
    {
        private const string PageScript = @"<script type='text/javascript'>
function ClearSearchTerm(viewId) { }
function SubmitFormPost(url) { var f = document.forms[0]; f.action = url; f.submit(); }
function MSOTlPn_ShowToolPane(view, id) { document.getElementById('MSOTlPn_SelectedWpId').value = id; document.forms[0].submit(); }
</script>";

        internal string CellConsumerInterface;

        public string Title { get; set; }

        public string ClassResourcePath { get { return "/_wpresources/" + GetType().Assembly.GetName().Name; } }

        /// <summary>True while the page shows the tool pane for this part.</summary>
        public bool BrowserDesignMode
        {
            get { ToolPane pane = ToolPane.Current; return pane != null && pane.SelectedWebPart == this; }
        }

        public virtual ToolPart[] GetToolParts() { return new ToolPart[] { new WebPartToolPart(), new CustomPropertyToolPart() }; }

        protected virtual void RenderWebPart(HtmlTextWriter output) { }

        protected override void Render(HtmlTextWriter writer) { RenderWebPart(writer); }

        /// <summary>Values applied in the tool pane last for the session.</summary>
        protected override void OnInit(EventArgs e)
        {
            // Applied values come back from the session here and last only as long as the session
            // does, whereas SharePoint keeps stored properties with the page in its content
            // database.
            var applied = Page.Session[SessionKey] as Dictionary<string, object>;
            if (applied != null)
                foreach (KeyValuePair<string, object> value in applied)
                    GetType().GetProperty(value.Key).SetValue(this, value.Value, null);
            base.OnInit(e);
        }

        protected override void OnPreRender(EventArgs e)
        {
            Page.ClientScript.RegisterClientScriptBlock(typeof(WebPart), "PageScript", PageScript);
            base.OnPreRender(e);
        }

        internal void SaveProperties()
        {
            var applied = new Dictionary<string, object>();
            foreach (PropertyInfo property in StoredProperties(GetType()))
                applied[property.Name] = property.GetValue(this, null);
            Page.Session[SessionKey] = applied;
        }

        internal static IEnumerable<PropertyInfo> StoredProperties(Type type)
        {
            foreach (PropertyInfo property in type.GetProperties())
            {
                var storage = (WebPartStorageAttribute)Attribute.GetCustomAttribute(property, typeof(WebPartStorageAttribute));
                if (storage != null && storage.Storage != Storage.None) yield return property;
            }
        }

        private string SessionKey { get { return "WebPart:" + UniqueID; } }

        public virtual void EnsureInterfaces() { }

        protected void RegisterInterface(string interfaceName, string interfaceType, int maxConnections, ConnectionRunAt runAtOptions,
            object interfaceObject, string interfaceClientReference, string menuLabel, string description)
        {
            // Only an ICellConsumer interface's name is kept and every other argument is ignored,
            // unlike SharePoint, which registers each interface for part connections.
            if (interfaceType == "ICellConsumer") CellConsumerInterface = interfaceName;
        }

        public virtual ConnectionRunAt CanRunAt() { return ConnectionRunAt.Server; }
        public virtual void PartCommunicationConnect(string interfaceName, WebPart connectedPart, string connectedInterfaceName, ConnectionRunAt runAt) { }
        public virtual void PartCommunicationInit() { }
        public virtual InitEventArgs GetInitEventArgs(string interfaceName) { return null; }
    }

    public class SPWebPartCollection : List<WebPart> { }

    /// <summary>A view of a list; ListName is the list's Guid in braces.</summary>
    public class ListViewWebPart : WebPart
    {
        public string ListName { get; set; }
        public string ViewGuid { get; set; }

        protected override void RenderWebPart(HtmlTextWriter output)
        {
            // Only the encoded title is written, not the list's items as SharePoint's list view
            // part renders them.
            output.Write("<div>" + HttpUtility.HtmlEncode(Title) + "</div>");
        }
    }

    public abstract class ToolPart : Control, INamingContainer
    {
        public string Title { get; set; }
        public bool AllowMinimize { get; set; }
        public FrameType FrameType { get; set; }
        public FrameState FrameState { get; set; }
        public ToolPane ParentToolPane { get; internal set; }

        public virtual void ApplyChanges() { }
        public virtual void SyncChanges() { }
        public virtual void CancelChanges() { }
        protected virtual void RenderToolPart(HtmlTextWriter output) { }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<fieldset><legend>" + HttpUtility.HtmlEncode(Title) + "</legend>");
            RenderToolPart(writer);
            writer.Write("</fieldset>");
        }
    }

    public class WebPartToolPart : ToolPart
    {
        /// <summary>
        /// Adds no settings of its own, so it renders as an empty titled frame, unlike
        /// SharePoint's, which offers the part's appearance, layout and advanced settings.
        /// </summary>
        public WebPartToolPart() { Title = "Advanced"; }
    }

    /// <summary>
    /// Plain inputs for the selected part's stored, browsable properties; a typed value that
    /// doesn't convert to its property's type fails validation, so nothing is applied.
    /// </summary>
    public class CustomPropertyToolPart : ToolPart
    {
        private readonly Dictionary<PropertyInfo, Control> inputs = new Dictionary<PropertyInfo, Control>();

        /// <summary>
        /// Does nothing in this stub, whereas SharePoint's expands the named category.
        /// </summary>
        public void Expand(string category) { }

        protected override void CreateChildControls()
        {
            WebPart part = ParentToolPane.SelectedWebPart;
            foreach (PropertyInfo property in WebPart.StoredProperties(part.GetType()))
            {
                var browsable = (BrowsableAttribute)Attribute.GetCustomAttribute(property, typeof(BrowsableAttribute));
                if (browsable == null || !browsable.Browsable) continue;
                var name = (FriendlyNameAttribute)Attribute.GetCustomAttribute(property, typeof(FriendlyNameAttribute));
                string label = HttpUtility.HtmlEncode(name != null ? name.FriendlyName : property.Name);
                Controls.Add(new LiteralControl("<div>" + label + " "));
                object value = property.GetValue(part, null);
                Control input;
                if (property.PropertyType == typeof(bool))
                    input = new CheckBox { ID = property.Name, Checked = (bool)value };
                else if (property.PropertyType.IsEnum)
                {
                    var list = new DropDownList { ID = property.Name, DataSource = Enum.GetNames(property.PropertyType) };
                    list.DataBind();
                    list.SelectedValue = value.ToString();
                    input = list;
                }
                else
                    input = new TextBox { ID = property.Name, Text = Convert.ToString(value) };
                inputs[property] = input;
                Controls.Add(input);
                if (input is TextBox)
                {
                    var check = new CustomValidator { ErrorMessage = label + " : this value is not valid" };
                    TypeConverter converter = TypeDescriptor.GetConverter(property.PropertyType);
                    check.ServerValidate += delegate(object source, ServerValidateEventArgs args)
                    {
                        try { converter.ConvertFromInvariantString(((TextBox)input).Text); }
                        catch (Exception) { args.IsValid = false; }
                    };
                    Controls.Add(check);
                }
                Controls.Add(new LiteralControl("</div>"));
            }
        }

        public override void ApplyChanges()
        {
            EnsureChildControls();
            WebPart part = ParentToolPane.SelectedWebPart;
            foreach (KeyValuePair<PropertyInfo, Control> input in inputs)
            {
                object value;
                if (input.Value is CheckBox) value = ((CheckBox)input.Value).Checked;
                else if (input.Value is DropDownList) value = Enum.Parse(input.Key.PropertyType, ((DropDownList)input.Value).SelectedValue);
                else value = TypeDescriptor.GetConverter(input.Key.PropertyType).ConvertFromInvariantString(((TextBox)input.Value).Text);
                input.Key.SetValue(part, value, null);
            }
        }

        protected override void RenderToolPart(HtmlTextWriter output) { RenderChildren(output); }
    }

    /// <summary>
    /// The tool pane: shows the tool parts of the part that MSOTlPn_ShowToolPane names; Apply
    /// calls each ApplyChanges and keeps the part's values for the session, Cancel each
    /// CancelChanges. While the pane shows a part, what its tool parts write to it at once is
    /// kept too, once the postback's events have run.
    /// </summary>
    public class ToolPane : Control, INamingContainer
    {
        private ToolPart[] toolParts = new ToolPart[0];
        public WebPart SelectedWebPart { get; private set; }

        internal static ToolPane Current { get { return HttpContext.Current.Items[typeof(ToolPane)] as ToolPane; } }

        protected override void OnInit(EventArgs e)
        {
            Context.Items[typeof(ToolPane)] = this;
            Page.LoadComplete += delegate { if (SelectedWebPart != null) SelectedWebPart.SaveProperties(); };
            base.OnInit(e);
        }

        protected override void OnLoad(EventArgs e)
        {
            EnsureChildControls();
            base.OnLoad(e);
        }

        protected override void CreateChildControls()
        {
            string id = Page.Request.Form["MSOTlPn_SelectedWpId"];
            if (string.IsNullOrEmpty(id)) return;
            SelectedWebPart = (WebPart)Page.Form.FindControl(id);
            toolParts = SelectedWebPart.GetToolParts();
            foreach (ToolPart toolPart in toolParts)
            {
                toolPart.ParentToolPane = this;
                Controls.Add(toolPart);
            }
            AddButton("Apply", delegate { foreach (ToolPart p in toolParts) p.ApplyChanges(); SelectedWebPart.SaveProperties(); });
            AddButton("Cancel", delegate { foreach (ToolPart p in toolParts) p.CancelChanges(); });
        }

        private void AddButton(string text, Action action)
        {
            var button = new Button { ID = text, Text = text, CausesValidation = text == "Apply" };
            button.Click += delegate
            {
                if (button.CausesValidation && !Page.IsValid) return;
                action();
                Controls.Clear();
                SelectedWebPart = null;
            };
            Controls.Add(button);
        }

        protected override void Render(HtmlTextWriter writer)
        {
            writer.Write("<input type=\"hidden\" name=\"MSOTlPn_SelectedWpId\" id=\"MSOTlPn_SelectedWpId\" value=\""
                + (SelectedWebPart == null ? "" : HttpUtility.HtmlAttributeEncode(SelectedWebPart.ID)) + "\" />");
            if (SelectedWebPart != null) RenderChildren(writer);
        }
    }
}

namespace Microsoft.SharePoint.WebPartPages.Communication
{
    public enum ConnectionRunAt { Server, Client }

    public class InitEventArgs : EventArgs { }

    public class CellConsumerInitEventArgs : InitEventArgs
    {
        public string FieldName { get; set; }
    }

    public class CellProviderInitEventArgs : InitEventArgs { }

    public class CellReadyEventArgs : EventArgs
    {
        public object Cell { get; set; }
    }

    public delegate void CellConsumerInitEventHandler(object sender, CellConsumerInitEventArgs cellConsumerInitEventArgs);

    public interface ICellConsumer
    {
        event CellConsumerInitEventHandler CellConsumerInit;
        void CellProviderInit(object sender, CellProviderInitEventArgs cellProviderInitArgs);
        void CellReady(object sender, CellReadyEventArgs cellReadyArgs);
    }

    /// <summary>
    /// A cell connection from a page's text box to a consumer part, wired as SharePoint does once
    /// the page has loaded: EnsureInterfaces, PartCommunicationConnect, PartCommunicationInit,
    /// then CellReady with the box's text, or with no cell (null) while the box is empty.
    /// </summary>
    public class SPWebPartConnection : Control
    {
        public string ConsumerID { get; set; }
        public string ProviderID { get; set; }

        protected override void OnInit(EventArgs e)
        {
            Page.LoadComplete += delegate
            {
                var consumer = (WebPart)NamingContainer.FindControl(ConsumerID);
                string provided = ((ITextControl)NamingContainer.FindControl(ProviderID)).Text;
                consumer.EnsureInterfaces();
                // The connected part passed is null, where SharePoint passes the provider web
                // part.
                consumer.PartCommunicationConnect(consumer.CellConsumerInterface, null, "CellProvider_WPQ_", consumer.CanRunAt());
                consumer.PartCommunicationInit();
                consumer.GetInitEventArgs(consumer.CellConsumerInterface);
                ((ICellConsumer)consumer).CellReady(this, new CellReadyEventArgs { Cell = provided == "" ? null : provided });
            };
            base.OnInit(e);
        }
    }
}
