using AddinExpress.MSO;

using Microsoft.Office.Interop.Outlook;

namespace Zenbetra.Outlook.Objects
{
    /// <summary>
    /// Ensure access to the context of Addin
    /// </summary>
    public static class ApplicationContext
    {
        /// <summary>
        /// Provides the Outlook Application 
        /// </summary>
        public static _Application Application =>
            ADXAddinModule.CurrentInstance.HostApplication as _Application;
    }
}
