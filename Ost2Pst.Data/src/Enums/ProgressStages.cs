/*
 * Lists the stages a ProgressReport can carry, with explicit values 0 through 7.
 */
namespace Ost2Pst.Data.Enums
{
    public enum ProgressStages
    {
        ReadingInitialData = 0,
        LoadingItems = 1,
        ConvertingItems = 2,
        CopyingItems = 3,
        LoadingNotConFile = 4,
        LoadingNotConFileItems = 5,
        CopyingNotConItems = 6,
        Other = 7
    }
}
