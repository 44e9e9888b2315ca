using Microsoft.SharePoint.WebPartPages;
using System.Web.UI.WebControls.WebParts;

namespace Obsatra.WP
{
    /// <summary>
    /// This interface is base for all metod and property's webpart.
    /// </summary>
    public interface IMultiParameter
    {
        /// <summary>
        /// Open depth of the folder tree; the settings panel only accepts a single digit.
        /// </summary>
        int DepthOpenFolder{ get; set; }
        bool HideFiles { get; set; }
        bool HideCount { get; set; }
        bool HideExtension { get; set; }
        string TargetName { get; set; }
        bool OpenFolderDocLib { get; set; }
    }
}
