/*
 * Three flag states; Nothing has the value 0 and so is the enum's default.
 */
namespace Zenbetra.API.Model.Core.V1.SyncedUserCheckin
{
    public enum ForceAddinEnableFlag
    {
        Nothing,
        Enabled,
        Disabled
    }
}
