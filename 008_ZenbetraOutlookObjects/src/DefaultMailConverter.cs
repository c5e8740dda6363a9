/*
 * Converts a single mail item between the Outlook object model and Redemption, in both directions.
 * Outlook to Redemption goes through the shared Redemption session held by MAPIManager. Redemption
 * to Outlook asks the host Outlook application's MAPI namespace to look the item up by its own
 * entry ID and its store's entry ID. Both methods trace their start and finish, and log any
 * failure before rethrowing it.
 */
using Microsoft.Office.Interop.Outlook;
using NLog;
using Redemption;

using Zenbetra.MAPI;
using Zenbetra.Common.Extensions;

namespace Zenbetra.Outlook.Objects
{
    /// <summary>
    /// Conver objects between Redemption and Outlook Object Model and Vice Versa for MailItems.
    /// </summary>
    public class DefaultMailConverter : IConvertOutlookAndRdoObjects<MailItem, RDOMail>
    {
        private static readonly NLog.Logger Logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// Outlook's GetNamespace accepts only "MAPI" as the namespace type, so this value is
        /// fixed.
        /// </summary>
        private const string DEFAULT_OUTLOOK_NAMESPACE = "MAPI";

        /// <summary>
        ///     This method will Convert a <see cref="MailItem"/> into a <see cref="RDOMail"/>
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public RDOMail ToRedemptionObject(MailItem item)
        {
            Logger.Trace("Starting convertion from Outlook Object model to Redemption.");

            // The bare throw in the catch keeps the original stack trace, so callers see the
            // Redemption error itself. The finally trace runs on both success and failure.
            try
            {
                return MAPIManager.RdoSession.GetRDOObjectFromOutlookObject(item);
            }
            catch (System.Exception ex)
            {
                Logger.Error($"Could not convert the MailItem object to an RDOMail object.  Exception: {ex.Message}");
                throw;
            }
            finally
            {
                Logger.Trace("Finished convertion from Outlook Object model to Redemption.");
            }
        }

        /// <summary>
        ///     This method receives a <see cref="RDOMail"/> and returns a Outlook 
        ///     <see cref="MailItem"/>
        /// </summary>
        /// <param name="item"></param>
        /// <returns></returns>
        public MailItem ToOutlookObject(RDOMail item)
        {
            Logger.Trace("Starting convertion from Redemption to Outlook Object model.");

            // Both locals start null so the finally block can tell which COM objects were actually
            // obtained. If GetNamespace throws, neither is released; if reading Store throws, only
            // the namespace is.
            NameSpace namespaceMAPI = null;
            RDOStore rdoStore = null;

            try
            {
                namespaceMAPI = ApplicationContext.Application.GetNamespace(DEFAULT_OUTLOOK_NAMESPACE);
                rdoStore = item.Store;


                // An entry ID is looked up together with its store's entry ID. The return value is
                // computed before the finally block runs, so the store and namespace are released
                // only after the lookup has finished.
                return namespaceMAPI.GetItemFromID(item.EntryID, rdoStore.EntryID);
            }
            catch (System.Exception ex)
            {
                Logger.Error($"Could not convert the RDOMail object to a MailItem object.  Exception: {ex.Message}");
                throw;
            }
            finally
            {
                // Only the temporary store and namespace are released here. The incoming item and
                // the returned MailItem are left to the caller.
                if (rdoStore != null)
                    rdoStore.ReleaseComObject();

                if (namespaceMAPI != null)
                    namespaceMAPI.ReleaseComObject();

                Logger.Trace("Finished convertion from Redemption to Outlook Object model.");
            }
        }
    }
}
