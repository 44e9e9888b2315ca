/*
 * A data-list item template that places a TreeViewDocLib in each item and, when the tree view
 * binds, hands it the SPList bound to that item. ClassRessource and CurrentWeb must be set before
 * InstantiateIn runs, because the tree view receives their values in its constructor.
 */
namespace Obsatra.WP {

    using Microsoft.SharePoint;
    using System;
    using System.Web;
    using System.Web.UI;
    using System.Web.UI.WebControls;

    // DocBrowserTemplate class implements the
    // Control Template (named DocBrowserTemplate)
    public class DocBrowserTemplate : INamingContainer, ITemplate 
    {
        private const string TRACE_CLASS_ID = "DocBrowserTemplate";
		IMultiParameter _Param;
		string _classressource;
		private SPWeb _currentWeb;

		//--------------------------------
		// Constructor
		public DocBrowserTemplate (IMultiParameter Param) 
		{
			_Param=Param;
		}
		public string ClassRessource
		{
			get { return _classressource; }
			set { _classressource = value; }
		}       
		public SPWeb CurrentWeb
		{
			get { return _currentWeb; }
			set { _currentWeb = value; }
		}



        // instantiate the template
        public void InstantiateIn(Control container)
        {
			// Set the TreeView events
			TreeViewDocLib TVD = new TreeViewDocLib(_classressource,_currentWeb, _Param);
			TVD.DataBinding += new System.EventHandler(TVD_DataBinding);
			container.Controls.Add(TVD);
		}

		private void TVD_DataBinding(object sender, System.EventArgs e)
		{
			TreeViewDocLib TVD;
			SPList DocLibrary;

			TVD = (TreeViewDocLib)sender;
			// The cast throws if the tree view's naming container is not a DataListItem; "as"
			// yields null when the item's data is not an SPList.
			DocLibrary = ((DataListItem)TVD.NamingContainer).DataItem as SPList;
			TVD.DocLibrary = DocLibrary;
		}

    }      
}
