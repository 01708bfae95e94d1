namespace Manager.Utilities
{
    /// <summary>
    /// Display formats for a date and time picker; the examples show the values for one locale.
    /// </summary>
    public enum DateTimePickerFormat
    {
        /// <summary>
        /// Day, month, and year for the user's locale. 27 June 2023
        /// </summary>
        Long,

        /// <summary>
        /// Day, month, and year in numeral form for the user's locale. 27/06/2023
        /// </summary>
        Short,

        /// <summary>
        /// Hour and minutes in numeral form for the user's locale. 13:26 
        /// </summary>
        Time,

        /// <summary>
        /// A custom format.
        /// </summary>
        Custom
    }
}
