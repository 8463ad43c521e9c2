/*
 * Async request message naming a macro and an optional fixed value, answered by a result that
 * holds either a status or a failure message.
 */
using CommunityToolkit.Mvvm.Messaging;
using CommunityToolkit.Mvvm.Messaging.Messages;
using SiMon_Common.Interfaces;

namespace PelroVan.WPF.MacroEditorV2.Messages
{
    public class ToggleMacroIsActiveMessage : AsyncRequestMessage<ToggleMacroIsActiveResult>, IMessage
    {
        public string MacroSName { get; }

        public bool HasFixValue { get; }
        public bool FixValue {  get; }

        public ToggleMacroIsActiveMessage(string macroSName, bool? fixValue = null)
        {
            MacroSName = macroSName;

            // With no fixValue both flags stay false, so FixValue alone cannot tell false from not
            // given.
            if (fixValue is bool value)
            {
                FixValue = value;
                HasFixValue = true;
            }
                
        }
    }

    public class ToggleMacroIsActiveResult
    {
        public bool HasIssues { get; }

        public bool Status { get; }

        public string? Message { get; }


        private ToggleMacroIsActiveResult(string message)
        {
            HasIssues = true;
            Message = message;
        }


        private ToggleMacroIsActiveResult(bool status)
        {
            HasIssues = false;
            Status = status;
            Message = "No issues";
        }


        /// <summary>
        /// Results come only from these factories; Failure leaves Status false, and Success still
        /// sets a non-null Message.
        /// </summary>
        public static ToggleMacroIsActiveResult Success(bool status) => new ToggleMacroIsActiveResult(status);
        public static ToggleMacroIsActiveResult Failure(string message) => new ToggleMacroIsActiveResult(message);
    }
}
