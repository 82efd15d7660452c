namespace JaldaRel.CustomUI
{
    /// <summary>
    /// One folder entry of a <see cref="JaldaRel.Helpers.StoreFilters"/>. It is kept out of
    /// JaldaRel.Helpers because the OST manager imports that namespace beside Independentsoft.Pst,
    /// whose Folder it means by the bare name.
    /// </summary>
    public class Folder
    {
        public Folder(string value, bool isRoot)
        {
            Value = value;
            IsRoot = isRoot;
        }

        /// <summary>
        /// Folder path without the top (store) name; empty for the root entry.
        /// </summary>
        public string Value { get; set; }

        /// <summary>
        /// True for the entry that leaves out the root folder.
        /// </summary>
        public bool IsRoot { get; set; }
    }
}
