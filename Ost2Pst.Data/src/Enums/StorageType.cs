/*
 * Tells the two storage formats apart: PST is 0 and OST is 1.
 */
namespace Ost2Pst.Data.Enums
{
    public enum StorageType
    {
        Pst = 0,
        Ost = 1
    }
}
