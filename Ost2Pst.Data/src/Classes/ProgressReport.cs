/*
 * Pairs a ProgressStages value with a file name; the constructor sets both, and both stay writable
 * afterward.
 */
using Ost2Pst.Data.Enums;

namespace Ost2Pst.Data.Classes
{
    public class ProgressReport
    {
        public ProgressStages Stage { get; set; }

        public string FileName { get; set; }

        public ProgressReport(ProgressStages stage, string fileName)
        {
            Stage = stage;
            FileName = fileName;
        }
    }
}
