using System.Text;
using System.Resources;
using System.Reflection;

namespace Obsatra.WP.Utility
{
    public class ResXReader
    {
        private ResourceManager _ResXMng = null;

        /// <summary>
        /// The resource base name is "Obsatra.WP.Utility.Libelle" followed by the language code,
        /// such as "FR", and it is read from this assembly.
        /// </summary>
        public ResXReader(string pLangue)
        {
            // Création d'un objet ResourceManager qui lira notre fichier .resx
            // pour cela, le constructeur a besoin du nom de notre fichier FileResx (Libellé), du nom de l'assembly dans lequel est situé notre fichier .resx 
            // et de la culture désirée.
            string ressourcefile = string.Format("Obsatra.WP.Utility.Libelle{0}",pLangue);
            _ResXMng = new ResourceManager(ressourcefile, this.GetType().Assembly);
        }

        /// <summary>
        /// Lit une chaine de la ressource
        /// </summary>
        /// <param name="sId">A partir de son id</param>
        /// <returns>La chaine lue</returns>
        public string ReadString(string sId)
        {
            // Lecture du message
            return _ResXMng.GetString(sId);
        }

        /// <summary>
        /// Language codes that can be appended to the resource name.
        /// </summary>
        public static string[] arrayLangue = { "FR", "US", "GE", "DK", "RU", "ES", "PT" };
    }
}
