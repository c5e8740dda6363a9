/*
 * Selects which of two access routes is treated as the primary one.
 */
namespace Zenbetra.Outlook.Objects
{
    public enum PrimaryAccessModel
    {
        OutlookObjectModel,
        Redemption
    }
}
