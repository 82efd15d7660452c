using System.Windows.Forms;

namespace JaldaRel.CustomUI
{
    /// <summary>
    /// A TreeView that can keep its check events from its handlers while the code sets many nodes.
    /// </summary>
    public class FTTreeView : TreeView
    {
        /// <summary>
        /// While True, BeforeCheck and AfterCheck are not raised.
        /// </summary>
        public bool IgnoreEvents { get; set; }

        protected override void OnBeforeCheck(TreeViewCancelEventArgs e)
        {
            if (!IgnoreEvents)
            {
                base.OnBeforeCheck(e);
            }
        }

        protected override void OnAfterCheck(TreeViewEventArgs e)
        {
            if (!IgnoreEvents)
            {
                base.OnAfterCheck(e);
            }
        }
    }
}
