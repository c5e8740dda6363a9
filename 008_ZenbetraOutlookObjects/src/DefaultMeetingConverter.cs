/*
 * Converts a single meeting item between the Outlook object model and Redemption, in both
 * directions. Outlook to Redemption delegates to the shared Redemption session in MAPIManager.
 * Redemption to Outlook takes the MAPI namespace of the host Outlook application and resolves the
 * item from its entry ID together with the entry ID of the store holding it. Each direction traces
 * its start and end, and logs a failure before passing it on unchanged.
 */
using Microsoft.Office.Interop.Outlook;
using NLog;
using Redemption;

using Zenbetra.MAPI;
using Zenbetra.Common.Extensions;

namespace Zenbetra.Outlook.Objects
{
    /// <summary>
    /// Conver objects between Redemption and Outlook Object Model and Vice Versa for Meeting.
    /// </summary>
    public class DefaultMeetingConverter : IConvertOutlookAndRdoObjects<MeetingItem, RDOMeetingItem>
    {
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// "MAPI" is the only namespace type Outlook's GetNamespace accepts.
        /// </summary>
        private const string DEFAULT_OUTLOOK_NAMESPACE = "MAPI";

        /// <summary>
        ///     This method will Convert a <see cref="MeetingItem"/> into a <see cref="RDOMeetingItem"/>
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public RDOMeetingItem ToRedemptionObject(MeetingItem item)
        {
            Logger.Trace("Starting convertion from Outlook Object model to Redemption.");

            // Failures are logged and then rethrown with their stack trace intact, so this method
            // never swallows an error or returns null on failure. The finally trace is written
            // either way.
            try
            {
                return MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item);
            }
            catch (System.Exception ex)
            {
                Logger.Error($"Could not convert the MeetingItem object to an RDOMeeting object.  Exception: {ex.Message}");
                throw;
            }
            finally
            {
                Logger.Trace("Finished convertion from Outlook Object model to Redemption.");
            }
        }


        /// <summary>
        /// This method receives a <see cref="RDOMeetingItem"/> and returns a Outlook <see cref="MeetingItem"/>
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public MeetingItem ToOutlookObject(RDOMeetingItem item)
        {
            Logger.Trace("Starting convertion from Redemption to Outlook Object model.");

            // Both locals are initialised to null so the finally block releases only the COM
            // objects that were obtained before any exception. For example, a failure inside
            // GetNamespace leaves both null and nothing is released.
            NameSpace namespaceMAPI = null;
            RDOStore rdoStore = null;

            try
            {
                namespaceMAPI = ApplicationContext.Application.GetNamespace(DEFAULT_OUTLOOK_NAMESPACE);
                rdoStore = item.Store;


                // The store entry ID accompanies the item's entry ID in the lookup. The result is
                // produced before the finally block releases the store and namespace.
                return namespaceMAPI.GetItemFromID(item.EntryID, rdoStore.EntryID);
            }
            catch (System.Exception ex)
            {
                Logger.Error($"Could not convert the RDOMeeting object to a MeetingItem object.  Exception: {ex.Message}");
                throw;
            }
            finally
            {
                // Only the intermediate store and namespace are released. The caller keeps
                // ownership of the RDOMeetingItem passed in and of the MeetingItem returned.
                if (rdoStore != null)
                    rdoStore.ReleaseComObject();

                if (namespaceMAPI != null)
                    namespaceMAPI.ReleaseComObject();

                Logger.Trace("Finished convertion from Redemption to Outlook Object model.");
            }
        }
    }
}
