namespace RenreNo.WPF.Models
{
    /// <summary>Currently supported indicator for mode of operation in connection with service request, which asks for user inputs</summary>
    public enum InputType
    {
        /// <summary>
        /// Picks the input control for a user input request.
        /// </summary>
        TextInsert,
        ComboboxSelection,
        BooleanSelection,
    }
}
