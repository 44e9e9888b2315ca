/*
 * Shows a read-only About panel in the web part's tool pane. RenderToolPart writes fixed HTML that
 * describes the document library browser, adds the running assembly's major.minor version, and
 * shows an image whose URL starts with the resource path given to the constructor. The panel has
 * nothing to edit, so the apply, sync and cancel overrides do nothing.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Serialization;
using Microsoft.SharePoint;
using Microsoft.SharePoint.WebControls;
using Microsoft.SharePoint.WebPartPages;
using System.Reflection;

namespace Obsatra.WP
{
	/// <summary>
	/// About Base toolpart
	/// </summary>
    public class ToolPartAbout : ToolPart
    {
        /// <summary>
        /// Prefix for the image URL; it stays empty until the constructor sets it.
        /// </summary>
        string UrlToRessource = string.Empty;
        /// <summary>
        /// pPathRessource is joined to MVP.gif with no separator added, so it should end with '/':
        /// for example /res/ gives /res/MVP.gif.
        /// </summary>
        public ToolPartAbout(string pPathRessource)
        {
            AllowMinimize = true;
            Title = "About";
            UrlToRessource = pPathRessource;
        }

        /// <summary>
        /// Empty because the panel has no inputs to copy to the web part.
        /// </summary>
        public override void ApplyChanges()
        {
         }
        public override void SyncChanges()
        {
        }

        public override void CancelChanges()
        {
        }

        /// <summary>
        /// The whole panel is written as one HTML string; only the version and the image path
        /// change between calls.
        /// </summary>
        protected override void RenderToolPart(HtmlTextWriter output)
        {
            output.Write("<table border=\"0\" align=\"left\" ID=\"Table1\"><tr><td align=\"justify\"><div align=\"center\"><strong>" +
                         "The Document Library Browser" +
                         "<BR><BR>" +
                         "<TABLE id=\"Table2\" cellSpacing=\"0\" cellPadding=\"0\" border=\"0\">" +
                         "<TR>" +
                         "<TD><font size=\"-2\">" +
                         "<P>" +
                         "<STRONG>Current version</STRONG> : " + GetVersionAssembly() +
                         "<BR><STRONG>Author</STRONG> : Jane EXAMPLE&nbsp;" +
                         "<BR><STRONG>Blog</STRONG> : <A href=\"http://blog.author.example\">http://blog.author.example</A>" +
                         "<BR><STRONG>eMail</STRONG> : <A href=\"mailto:author@mail.example\">author@mail.example</A>" +
                         "<BR><STRONG>French UserClub</STRONG> : <A href=\"http://www.userclub.example\">www.userclub.example</A>" +
                         "</P></font>" +
                         "</TD><TD>" +
                         "<IMG src=\"" + UrlToRessource + "MVP.gif\">" +
                         "</TD></TR></TABLE></strong></div><font size=\"-2\">" +
                         "<P>I always thought that a document treeview browser was missing in SharePoint" +
                         "<BR>Now it's wrong :)" +
                         "<BR><BR>This WebPart is free for all SharePoint Sites , personnal or commercial.&nbsp;" +
                         "<BR>[ &nbsp;if you use it commercial site, please send me some informations ]" +
                         "<BR><BR>Feedback ? Bugs? Options or update ?" +
                         "<BR>&gt;&gt;&gt; Just send me&nbsp;a <A href=\"mailto:author@mail.example\">mail</A> or post on my <A href=\"http://blog.author.example \">blog</A><BR><BR>" +
                         "<HR>" +
                         "Thanks <STRONG>Funkelab </STRONG>for the <A href=\"http://www.funkelab.com/website.aspx?objectid=1&amp;displayid=1216\">\"MyTreeView\"</A> ASP.net Control<BR>" +
                         "<HR>" +
                         "<STRONG>Coding Technique:" +
                         "<BR></STRONG>*VB.net for the Treeview" +
                         "<BR>*C# for the WebPart" +
                         "<BR>*Composite controls for toolpart and webpart" +
                         "<HR></font></td></tr></table>");
        }

        string GetVersionAssembly()
        {
            // GetExecutingAssembly returns the assembly that holds this class, which is the
            // assembly that ships the web part.
            Assembly a = Assembly.GetExecutingAssembly();
            AssemblyName ainfo = a.GetName();
            return string.Format("{0}.{1}", ainfo.Version.Major.ToString(),ainfo.Version.Minor.ToString());
        }
    }
}
