/*
 * Bundles a name, an EditorItemStatus and a sender into a read-only message whose values are fixed
 * at construction.
 */
using SiMon_Classes;

namespace SiMon_Simulation.Editor.Messages
{
    public class ChangeDatakonfigStatusMessage
    {
        public ChangeDatakonfigStatusMessage(string dkName, EditorItemStatus status, object sender)
        {
            DkName = dkName;
            Status = status;
            Sender = sender;
        }

        public string DkName { get; }
        public EditorItemStatus Status { get; }

        /// <summary>
        /// Typed as object, so receivers can only compare it or cast it.
        /// </summary>
        public object Sender { get; }

    }
}
