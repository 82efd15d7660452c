using Ost2Pst.Data.Classes;

namespace Ost2Pst.Manager
{
    public partial class OstConverter
    {
        /// <summary>
        /// Gets the folder path.
        /// </summary>
        /// <param name="folder">The folder.</param>
        /// <returns>The folder's path from the storage root, e.g. "mail\Inbox\Sub"; ImportMsg trims it
        /// and strips the root name.</returns>
        private string GetFolderPath(RecoveredFolder folder)
        {
            return folder.Path;
        }
    }
}
