namespace SiMon_Common.Services.Notifications
{
    /// <summary>
    /// Specifies the result of the given question.
    /// </summary>
    public enum QuestionNotificationResult
    {
        /// <summary>
        /// The positive result of the given question.
        /// </summary>
        Positive = 0,

        /// <summary>
        /// The negative result of the given question.
        /// </summary>
        Negative = 1,

        /// <summary>
        /// The cancelled result of the given question.
        /// </summary>
        Cancel = 2
    }
}
