/*
 * Declares the settings of the document library browser web part. The Parameters tool part casts
 * the selected web part to this interface to read each setting into its controls and to write them
 * back on apply.
 */
using Microsoft.SharePoint.WebPartPages;
using System.Web.UI.WebControls.WebParts;

namespace Obsatra.WP
{
    /// <summary>
    /// This interface is base for all metod and property's webpart.
    /// </summary>
    public interface IDocumentLibraryBrowser
    {
        bool DoSync { get; set; }
        string DocLibName { get; set; }
        string DocLibViewId { get; set; }
        int DepthOpenFolder { get; set; }
        bool HideFiles { get; set; }
        bool HideCount { get; set; }
        bool HideExtension { get; set; }
        bool AttachWPDocLib { get; set; }
        string IdWPDocLib { get; set; }
        string TargetName { get; set; }
        bool OpenFolderDocLib { get; set; }
        string Langue { get; set; }
    }
}
