/*
 * Lists two date formatting choices: the system default or simple text.
 */
namespace Core.Settings
{
    public enum DateFormatType
    {
        UseSystemDefault = 0,
        UseSimpleText = 1,
    }
}
