/*
 * Returns the subfolders of an SPFolderCollection as an array sorted by folder name, and serves as
 * its own IComparer for that sort.
 */
using System;
using System.Collections.Generic;
using Microsoft.SharePoint;

namespace Obsatra.WP.Utility
{
    public class SortSPFolder : System.Collections.IComparer
    {
        public SortSPFolder()
        {

        }
        public static SPFolder[] GetSortedArrayFromCollection(SPFolderCollection colFolders)
        {

            int total = colFolders.Count;
            //copy the items from the SPFolderCollection into a regular SPFolder array
            SPFolder[] arrFolders = new SPFolder[total];
            // An empty collection yields a zero-length array without sorting.
            if (total != 0)
            {
                for (int x = 0; total > x; x++)
                {
                    arrFolders[x] = colFolders[x];
                }
                //sort the newly filled array
                Array.Sort(arrFolders, new SortSPFolder());
            }
            return arrFolders;
        }
        #region IComparer Members

        /// <summary>
        /// Both arguments must be SPFolder or the cast throws. String.Compare on the names is
        /// culture-sensitive and case-sensitive.
        /// </summary>
        public int Compare(object x, object y)
        {
            SPFolder xFolder = (SPFolder)x;
            SPFolder yFolder = (SPFolder)y;
            return String.Compare(xFolder.Name, yFolder.Name);
        }
        #endregion
    }
}
