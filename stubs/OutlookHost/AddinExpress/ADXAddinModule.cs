// Stand-in for Add-in Express's ADXAddinModule (AddinExpress.MSO): the add-in module the host loads; the
// latest one made is CurrentInstance, and the host (the runner) hands it its application object.
namespace AddinExpress.MSO
{
    public partial class ADXAddinModule
    {
        public ADXAddinModule()
        {
            CurrentInstance = this;
        }

        public static ADXAddinModule CurrentInstance { get; private set; }

        /// <summary>The host's application object (Outlook's Application), set by the host when it loads the add-in.</summary>
        public object HostApplication { get; set; }
    }
}
