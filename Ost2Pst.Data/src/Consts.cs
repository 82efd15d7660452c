/*
 * Groups compile-time constants: file extensions, root folder names, name separators, a
 * placeholder subject and composite format templates for load errors.
 */
namespace Ost2Pst.Data
{
    public class Consts
    {
        public const string MainCompanyName = "braveBex";
        public const string MainProductName = "Ost2";

        public const string MsgFolderName = "msg";
        public const string OstFileExtension = ".ost";
        public const string PstFileExtension = ".pst";
        public const string MsgFileExtension = ".msg";
        public const string ContainerClassNamespace = "IPF.";
        public const string OstRootFolderName = "IPM_SUBTREE";
        public const string PstRootFolderName = "Personal Folders";
        /// <summary>
        /// The C# literal holds a single backslash character.
        /// </summary>
        public const string DirectorySeparator = "\\";
        public const string MsgFileNameSeparator = "-";
        public const string NoSubjectName = "NoSubject";

        /// <summary>
        /// Composite format: {0} goes between the three parts as a separator, {1} is the file name,
        /// {2} the error and {3} the stack trace; ErrorLockedFile takes the same arguments.
        /// </summary>
        public const string ErrorCorruptFile = "OST file: {1} is corrupted, skipping.{0}" +
                                               "Error: {2}{0}" +
                                               "StackTrace: {3}";
        public const string ErrorLockedFile = "OST file: {1} is used by another process, skipping.{0}" +
                                               "Error: {2}{0}" +
                                               "StackTrace: {3}";
        /// <summary>
        /// Unlike the two templates above, {0} here is the file name.
        /// </summary>
        public const string ErrorLoadFile = "OST file: {0} failed to load.";

        public const int PrgLoadFile = 10;
        public const int PrgLoadItems = 15;
        public const int PrgCopyItems = 62;
    }
}
