using Ost2Pst.Data.Enums;

namespace Ost2Pst.Data.Classes
{
    /// <summary>
    /// One folder of an OST/PST file as the manager lists it. Path is the parent's Path, "\" and
    /// Name, e.g. "mail\Inbox\Sub".
    /// </summary>
    public class RecoveredFolder
    {
        public long Id { get; set; }

        /// <summary>
        /// Same type as Id, so that boxed keys of both compare equal in a Hashtable lookup.
        /// </summary>
        public long ParentId { get; set; }

        public string Name { get; set; }

        public string Path { get; set; }

        public RecoveredFolder Parent { get; set; }

        public bool Hidden { get; set; }

        /// <summary>
        /// Also the image index of the folder in the selection tree.
        /// </summary>
        public FolderIcon DisplayIcon { get; set; }

        public Independentsoft.Pst.Folder IndependentSoftFolder { get; set; }
    }
}
