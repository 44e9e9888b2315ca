using System;
using System.Collections;
using Microsoft.SharePoint;

namespace Obsatra.WP.Utility
{
	public class SortSPFolder : System.Collections.IComparer  
	{
		public SortSPFolder()
		{

		}

		//Call this method to get sorted Arary from SPFolderCollection
		public static SPFolder[] GetSortedArrayFromCollection(SPFolderCollection _SPFolderCollection)
		{
			SPFolder[] sortedarray = new SPFolder[_SPFolderCollection.Count];
			_SPFolderCollection.CopyTo(sortedarray, 0);
			Array.Sort(sortedarray, new SortSPFolder());
			return sortedarray;
		}


		//Use string compare function to sort object
		public int Compare( Object x, Object y ) 
		{
			SPFolder _SPFolder1 = (SPFolder)x ;
			SPFolder _SPFolder2 = (SPFolder)y ;
			return (string.Compare(_SPFolder1.Name, _SPFolder2.Name));
		}
        
	}
}
