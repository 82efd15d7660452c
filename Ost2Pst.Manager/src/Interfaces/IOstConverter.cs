namespace Ost2Pst.Interfaces
{
    using System.Collections;
    using System.ComponentModel;

    /// <summary>
    /// Converts the storage loaded by its OST Manager into a new PST file
    /// </summary>
    public interface IOstConverter
    {
        /// <summary>
        /// Closes the connection.
        /// </summary>
        void Close();

        /// <summary>
        /// Converts the file.
        /// </summary>
        void DoConvert(BackgroundWorker worker, DoWorkEventArgs e, string destinationPath, ref ArrayList createdFilenames, int totalFilesCount, ref int lastProgress, bool syncPrivateItems);
    }
}
