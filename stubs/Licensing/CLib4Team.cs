// Stand-in for the licence library: it has no licence to grant, so it always answers "no valid licence".
namespace JaldaRel.Licensing.Wrapper
{
    /// <summary>
    /// The licence wrapper. The stand-in holds no licence key and checks nothing: there is never a valid licence.
    /// </summary>
    public partial class CLib4Team
    {
        /// <summary>
        /// The licence rest: 0 licensed, above 0 trial days left, -2 no licence, other negatives invalid.
        /// The stand-in always answers -2: no licence.
        /// </summary>
        public int GetRest()
        {
            return -2;
        }
    }
}
