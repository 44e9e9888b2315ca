/*
 * A SharePoint web part that joins client-side cell connections as a consumer and shows the value
 * it receives as HTML-encoded text. EnsureInterfaces registers the "CellConsumer_WPQ_" interface,
 * and PartCommunicationConnect counts each connection made on it. PartCommunicationInit then
 * raises CellConsumerInit with the field name, but only when that count is above zero.
 * GetInitEventArgs builds the same field-name arguments when asked for that interface name.
 * CellReady stores the cell's string form in Text, and RenderWebPart writes Text out.
 */
namespace Obsatra.WP
{
    using System.ComponentModel;
    using System.Security.Permissions;
    using System.Web;
    using System.Web.UI;
    using System.Xml.Serialization;
    using Microsoft.SharePoint;
    using Microsoft.SharePoint.Utilities;
    using Microsoft.SharePoint.WebControls;
    using Microsoft.SharePoint.WebPartPages;
    using Microsoft.SharePoint.WebPartPages.Communication;
    /// <summary>
    /// A Web Part that consumes the value of a cell in a data view
    /// </summary>
    [XmlRoot(Namespace = "Obsatra.WP")]
    [
    ToolboxData("<{0}:ConsumerWebPart1 runat=server></{0}:ConsumerWebPart1>"),
    DefaultProperty("Text")
    ]
    public class ConsumerWebPart1 : Microsoft.SharePoint.WebPartPages.WebPart, Microsoft.SharePoint.WebPartPages.Communication.ICellConsumer
    {
        /// <summary>
        /// Raised only from PartCommunicationInit, and only when at least one connection was
        /// counted and a handler is attached.
        /// </summary>
        public event CellConsumerInitEventHandler CellConsumerInit;

        // default text
        private const string defaulttext = "";

        // internal state
        private int cellConnectedCount = 0;
        /// <summary>
        /// Sent as the field name in the init arguments built by both PartCommunicationInit and
        /// GetInitEventArgs.
        /// </summary>
        private string cellName = "Cell Data";

        // web part personalized properties

        private string text = defaulttext;

        // Property exposed to customize text of WebPart
        [WebPartStorage(Storage.Personal), Category("Miscellaneous"), DefaultValue(defaulttext), Description(""), FriendlyName("Text"), Browsable(true)]
        public string Text { get { return text; } set { text = value; } }


        public ConsumerWebPart1()
        {
        }

        public override void EnsureInterfaces()
        {
            try
            {
                // The interface name is the key that PartCommunicationConnect and GetInitEventArgs
                // compare against, so the three strings must stay identical.
                RegisterInterface("CellConsumer_WPQ_", "ICellConsumer",
                    -1, ConnectionRunAt.Client, this, "CellConsumer_WPQ_",
                    "Consumes a cell from", "Consumes a cell of data");
            }
            catch (System.Security.SecurityException)
            {
                // to prevent this exception...caused by the client being something
                // other than IE = when exporting DataFormWebPart
            }
        }

        public override ConnectionRunAt CanRunAt()
        {
            // Matches the ConnectionRunAt.Client passed at registration, so the part offers only
            // client-side connections.
            return ConnectionRunAt.Client;
        }


        public override void PartCommunicationConnect(string interfaceName,
                WebPart connectedPart, string connectedInterfaceName,
                ConnectionRunAt runAt)
        {
            // initialize UI state
            EnsureChildControls();
            // Only connections on this part's own interface name are counted, so a connection on
            // any other name never makes PartCommunicationInit fire.
            if (interfaceName == "CellConsumer_WPQ_")
                cellConnectedCount++;
        }

        public override void PartCommunicationInit()
        {
            if (cellConnectedCount > 0 && CellConsumerInit != null)
            {
                CellConsumerInitEventArgs args = new CellConsumerInitEventArgs();
                args.FieldName = cellName;
                CellConsumerInit(this, args);
            }
        }

        public override InitEventArgs GetInitEventArgs(string interfaceName)
        {
            if (interfaceName == "CellConsumer_WPQ_")
            {
                EnsureChildControls();
                CellConsumerInitEventArgs args = new CellConsumerInitEventArgs();
                args.FieldName = cellName;
                return args;
            }
            // Any other interface name gets null.
            return null;
        }

        #region ICellConsumer Members

        public void CellProviderInit(object sender, CellProviderInitEventArgs cellProviderInitArgs)
        {
            // Nothing to do
        }

        public void CellReady(object sender, CellReadyEventArgs cellReadyArgs)
        {
            // A null cell leaves the previous Text unchanged rather than clearing it.
            if (cellReadyArgs.Cell != null)
                Text = cellReadyArgs.Cell.ToString();
        }
        #endregion

        #region webpart overrides

        protected override void RenderWebPart(HtmlTextWriter output)
        {
            // The value is encoded, so a cell value such as "<b>" shows as literal text and not as
            // markup.
            output.Write(SPEncode.HtmlEncode(Text));
        }

        #endregion
    }
}
