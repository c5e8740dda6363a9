using NLog;
using Redemption;
using System;
using System.Linq;
using System.Threading;
using Zenbetra.Common.Extensions;
using Zenbetra.Outlook.Objects.Attributes;
using Zenbetra.Outlook.Objects.Helpers;
using OL = Microsoft.Office.Interop.Outlook;

namespace Zenbetra.Outlook.Objects
{
    /// <summary>
    /// Wraps one meeting message and reads its properties through either the Outlook object model
    /// or Redemption. The model it was built from is primary and the other is created only when a
    /// read needs it.
    /// </summary>
    public class Meeting : OutgoingItem
    {
        #region Fields

        private static readonly Logger _logger = LogManager.GetCurrentClassLogger();

        private readonly IConvertOutlookAndRdoObjects<OL.MeetingItem, RDOMeetingItem> _meetingConverter;
        private bool _isDisposed = false;
        private readonly bool _respectRunningOnMainThreadOnly;
        private readonly bool _ownsOomBackingSource;
        private readonly bool _ownsRdoBackingSource;
        private readonly Lazy<RDOMeetingItem> _rdoBackingSourceLoader;
        private readonly Lazy<OL.MeetingItem> _oomBackingSourceLoader;

        #endregion Fields

        #region Pubilc Properties

        public RDOMeetingItem RdoBackingSource => _rdoBackingSourceLoader.Value;
        public OL.MeetingItem OomBackingSource => _oomBackingSourceLoader.Value;

        #endregion Pubilc Properties

        #region Constructors

        /// <summary>
        /// This destructor will run only if the Dispose method does not get called by external code.
        /// Subsequently, Dispose(bool disposing) is called with 'disposing' argument set to false.
        /// </summary>
        ~Meeting()
        {
            // Finalizer calls Dispose(false)
            Dispose(false);
        }

        /// <summary>
        /// Create a MeetingItem using a backing source.
        /// </summary>
        /// <param name="backingSource">Outlook Object Model object.</param>
        public Meeting(OL.MeetingItem backingSource)
            : this(backingSource, true)
        {
        }

        /// <summary>
        /// Create a MeetingItem using a backing source.
        /// </summary>
        /// <param name="backingSource">Redemption object.</param>
        public Meeting(RDOMeetingItem backingSource)
            : this(backingSource, true)
        {
        }

        /// <summary>
        /// Create a MeetingItem using a backing source.
        /// </summary>
        /// <param name="backingSource">Outlook Object Model object.</param>
        /// <param name="respectRunningOnMainThreadOnly">Whether or not to respect only execution on Main Thread.</param>
        public Meeting(OL.MeetingItem backingSource, bool respectRunningOnMainThreadOnly)
            : this(backingSource, respectRunningOnMainThreadOnly, new DefaultMeetingConverter())
        {
        }

        /// <summary>
        /// Create a MeetingItem using a backing source.
        /// </summary>
        /// <param name="backingSource">Redemption object.</param>
        /// <param name="respectRunningOnMainThreadOnly">Whether or not to respect only execution on Main Thread.</param>
        public Meeting(RDOMeetingItem backingSource, bool respectRunningOnMainThreadOnly)
            : this(backingSource, respectRunningOnMainThreadOnly, new DefaultMeetingConverter())
        {
        }

        /// <summary>
        /// Create a MeetingItem using a backing source.
        /// </summary>
        /// <param name="backingSource">Outlook Object Model object.</param>
        /// <param name="respectRunningOnMainThreadOnly">Whether or not to respect only execution on Main Thread.</param>
        /// <param name="converter">The custom converter to use between the primary access model and the alternate interface.</param>
        public Meeting(OL.MeetingItem backingSource, bool respectRunningOnMainThreadOnly, IConvertOutlookAndRdoObjects<OL.MeetingItem, RDOMeetingItem> converter) : base(_logger)
        {
            // The caller's Outlook item is never released here. Only the Redemption object derived
            // from it is owned and freed on dispose.
            _oomBackingSourceLoader = new Lazy<OL.MeetingItem>(() => backingSource);
            _ownsOomBackingSource = false;

            PrimaryAccessModel = PrimaryAccessModel.OutlookObjectModel;
            _respectRunningOnMainThreadOnly = respectRunningOnMainThreadOnly;

            // Built on first use by converting the Outlook item. If it is never needed, no
            // Redemption object is created.
            _rdoBackingSourceLoader = new Lazy<RDOMeetingItem>(GetRedemptionBackingObject, LazyThreadSafetyMode.PublicationOnly);
            _ownsRdoBackingSource = true;

            _meetingConverter = converter;
        }

        /// <summary>
        /// Create a MeetingItem using a backing source.
        /// </summary>
        /// <param name="backingSource">Redemption object.</param>
        /// <param name="respectRunningOnMainThreadOnly">Whether or not to respect only execution on Main Thread.</param>
        /// <param name="converter">The custom converter to use between the primary access model and the alternate interface.</param>
        public Meeting(RDOMeetingItem backingSource, bool respectRunningOnMainThreadOnly, IConvertOutlookAndRdoObjects<OL.MeetingItem, RDOMeetingItem> converter) : base(_logger)
        {
            _rdoBackingSourceLoader = new Lazy<RDOMeetingItem>(() => backingSource);
            _ownsRdoBackingSource = false;

            PrimaryAccessModel = PrimaryAccessModel.Redemption;
            _respectRunningOnMainThreadOnly = respectRunningOnMainThreadOnly;

            // Each derived loader reads the other loader's value. This does not recurse, because
            // the non-derived loader always just returns the instance passed in.
            _oomBackingSourceLoader = new Lazy<OL.MeetingItem>(GetOutlookBackingObject, LazyThreadSafetyMode.PublicationOnly);
            _ownsOomBackingSource = true;

            _meetingConverter = converter;
        }

        #endregion Constructors

        #region Outlook MeetingItem properties

        [RedemptionItemPropertyName("Body"), OutlookPropertyName("Body")]
        public string Body
        {
            get
            {
                if (_isDisposed)
                {
                    throw new ObjectDisposedException(this.GetType().FullName);
                }
                var outlookObjectPropertyName = GetAttribute<OutlookPropertyNameAttribute>(nameof(Body)).PropertyName;
                var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>(nameof(Body)).PropertyName;

                // The accept-all filter takes the primary model's body as it is, even when null or
                // empty.
                return GetBackingProperty<string>(outlookObjectPropertyName, redemptionPropertyName, s => true);
            }
        }

        /// <summary>
        /// Determine whether the email is a new email, a reply or a forward based on the titling convention of the subject line.
        /// e.g.: RE: is a reply, FW: is a forward. If neither of these conditions are met, default to a new email.
        /// Case is ignored.
        /// </summary>
        public string EmailType
        {
            get
            {
                var replyPrefixies = new[] { "re: " };
                var forwardPrefixies = new[] { "fw: ", "fwd: " };

                var emailType = "new_email";
                string subject = null;

                try
                {
                    subject = Subject;

                    // The shortest prefix, "re: ", is four characters, so shorter subjects cannot
                    // match and stay "new_email". For example, "RE: Budget" gives "reply", "Fwd:
                    // Notes" gives "forward" and "RE:Budget" with no space gives "new_email".
                    if (!string.IsNullOrWhiteSpace(subject) && subject.Length > 3)
                    {
                        // The subject is lowered first, so the ordinal comparison below ignores
                        // case.
                        var subjectPrefix = subject.ToLower();

                        if (replyPrefixies.Any(s => subjectPrefix.StartsWith(s, StringComparison.Ordinal)))
                        {
                            emailType = "reply";
                        }
                        else if (forwardPrefixies.Any(s => subjectPrefix.StartsWith(s, StringComparison.Ordinal)))
                        {
                            emailType = "forward";
                        }
                    }
                }
                catch (Exception e)
                {
                    // Any failure, including a disposed object or a blank subject from both
                    // models, leaves the result as "new_email".
                    Logger.Warn($"Error when attempting to extract email type from subject: {subject}.  Exception: {e.Message}");
                }

                return emailType;
            }
        }

        /// <summary>
        /// The same property tag string is read as a MAPI property in both models.
        /// </summary>
        [RedemptionItemPropertyName("http://schemas.microsoft.com/mapi/proptag/0x1042001F"),
            OutlookPropertyName("http://schemas.microsoft.com/mapi/proptag/0x1042001F")]
        public string ReplyTo
        {
            get
            {
                if (_isDisposed)
                {
                    throw new ObjectDisposedException(this.GetType().FullName);
                }

                var outlookObjectPropertyName = GetAttribute<OutlookPropertyNameAttribute>(nameof(ReplyTo)).PropertyName;
                var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>(nameof(ReplyTo)).PropertyName;

                Func<string> oom = () => GetOutlookSchemaProperty(outlookObjectPropertyName);
                Func<string> rdo = () => GetRedemptionSchemaProperty(redemptionPropertyName);

                // A missing property comes back as an empty string, not null. The accept-all
                // filter then returns that empty string.
                var sources = PrimaryAccessModel == PrimaryAccessModel.Redemption
                    ? FallbackStrategyHelper.ReturnFallbackStrategy(rdo, oom)
                    : FallbackStrategyHelper.ReturnFallbackStrategy(oom, rdo);
                return sources.First(s => true);
            }
        }

        [RedemptionItemPropertyName("Subject"), OutlookPropertyName("Subject")]
        public string Subject
        {
            get
            {
                if (_isDisposed)
                {
                    throw new ObjectDisposedException(this.GetType().FullName);
                }

                var outlookObjectPropertyName = GetAttribute<OutlookPropertyNameAttribute>(nameof(Subject)).PropertyName;
                var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>(nameof(Subject)).PropertyName;

                // A blank or whitespace-only subject from the primary model is rejected, so the
                // alternate model's subject is tried. If both are blank, the subject is null.
                return GetBackingProperty<string>(outlookObjectPropertyName, redemptionPropertyName, s => !string.IsNullOrWhiteSpace(s));
            }
        }

        /// <summary>
        /// Mailapp has access to to the private property "TSReplyEmailId" so that if external code tries to get a hold
        /// of the property through InspectorApi (has access to Email original Outlook property / named property), 
        /// it will not find the property as it will only be found in the Mailapp context.
        /// </summary>
        [RedemptionItemPropertyName("TSReplyEmailId"), OutlookPropertyName("TSReplyEmailId")]
        public string ZenbetraReplyEmailId
        {
            get
            {
                if (_isDisposed)
                {
                    throw new ObjectDisposedException(this.GetType().FullName);
                }

                var outlookObjectPropertyName = GetAttribute<OutlookPropertyNameAttribute>(nameof(ZenbetraReplyEmailId)).PropertyName;
                var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>(nameof(ZenbetraReplyEmailId)).PropertyName;

                return GetUserProperty<string>(outlookObjectPropertyName, redemptionPropertyName, s => true);
            }
        }

        #endregion Outlook MeetingItem properties

        #region Other access model properties and methods

        // The outlook object model (oom) is preferred since a user can avoid the Outlook security prompt
        // by suppressing the prompt as per the KB article below:
        // https://support.microsoft.com/en-us/kb/926666
        public PrimaryAccessModel PrimaryAccessModel { get; }

        #endregion Other access model properties and methods

        #region Protected methods

        protected override void Dispose(bool disposing)
        {
            // Runs on both the dispose path and the finalizer path. The base class is disposed
            // only when called from Dispose, never from the finalizer.
            ReleaseUnmanagedResources();
            if (disposing)
            {
                base.Dispose(disposing);
            }
            _isDisposed = true;
        }

        #endregion Protected methods

        #region Private methods

        private void ReleaseUnmanagedResources()
        {
            // IsValueCreated keeps a derived object from being created just to release it.
            // Creating it here could also run the main-thread check on the finalizer thread and
            // throw.
            if (_ownsOomBackingSource && _oomBackingSourceLoader.IsValueCreated)
            {
                OomBackingSource?.ReleaseComObject();
            }
            if (_ownsRdoBackingSource && _rdoBackingSourceLoader.IsValueCreated)
            {
                RdoBackingSource?.ReleaseComObject();
            }
        }

        private OL.MeetingItem GetOutlookBackingObject()
        {
            _logger.Warn("Populating backing source: Outlook Object Model.");

            // The check runs only while the derived object is not yet created, not on later reads.
            // The Lazy caches no exception thrown here, so an access off the main thread does not
            // stop a later access on the main thread from creating it.
            if(_respectRunningOnMainThreadOnly && Thread.CurrentThread.ManagedThreadId != MAIN_THREAD_ID)
            {
                var e = new InvalidOperationException(
                    $"Cannot access Outlook Object Model instance off the main thread.  MainThreadId: {MAIN_THREAD_ID.ToString()}, ThreadId: {Thread.CurrentThread.ManagedThreadId.ToString()}");
                _logger.Error(e.Message);
                throw e;
            }

            return _meetingConverter.ToOutlookObject(RdoBackingSource);
        }

        private RDOMeetingItem GetRedemptionBackingObject()
        {
            _logger.Warn("Populating backing source: Redemption.");

            if (_respectRunningOnMainThreadOnly && Thread.CurrentThread.ManagedThreadId != MAIN_THREAD_ID)
            {
                var e = new InvalidOperationException(
                    $"Cannot access Outlook Object Model instance off the main thread.  MainThreadId: {MAIN_THREAD_ID.ToString()}, ThreadId: {Thread.CurrentThread.ManagedThreadId.ToString()}");
                _logger.Error(e.Message);
                throw e;
            }

            return _meetingConverter.ToRedemptionObject(OomBackingSource);
        }

        private string GetOutlookObjectPropertyName(string propertyName)
        {
            OL.UserProperties userProperties = null;
            OL.UserProperty userProperty = null;
            // Stays empty when the property is missing or cannot be read, so callers never get
            // null from here.
            string propertyValue = string.Empty;

            try
            {
                userProperties = OomBackingSource.UserProperties;
                userProperty = userProperties.Find(propertyName);

                if (userProperty != null)
                {
                    // A value that is not a string makes the cast throw. That is caught and the
                    // empty string is returned.
                    propertyValue = (string)userProperty.Value;
                }
            }
            catch (Exception e)
            {
                Logger.Error($"The user property {propertyName} could not be retrieved.  Exception: {e.Message}");
            }
            finally
            {
                // Both COM references are released even when the lookup throws. The null checks
                // cover a failure before either was assigned.
                userProperty?.ReleaseComObject();
                userProperties?.ReleaseComObject();
            }

            return propertyValue;
        }

        private string GetRedemptionPropertyName(string propertyName)
        {
            RDOUserProperties userProperties = null;
            RDOUserProperty userProperty = null;
            string propertyValue = string.Empty;

            try
            {
                userProperties = RdoBackingSource.UserProperties;
                userProperty = userProperties.Find(propertyName);

                if (userProperty != null)
                {
                    // Unlike the Outlook path, non-string values are turned into text here. A null
                    // value throws and is caught, giving an empty string.
                    propertyValue = userProperty.Value.ToString(); // Value property is being returned as an object
                }
            }
            catch (Exception e)
            {
                Logger.Error($"The user property {propertyName} could not be retrieved.  Exception: {e.Message}");
            }
            finally
            {
                userProperty?.ReleaseComObject();
                userProperties?.ReleaseComObject();
            }

            return propertyValue;
        }

        private string GetOutlookSchemaProperty(string schemaName)
        {
            OL.PropertyAccessor propertyAccessor = null;
            string propertyValue = string.Empty;

            try
            {
                propertyAccessor = OomBackingSource.PropertyAccessor;
                propertyValue = propertyAccessor.GetProperty(schemaName) as string ?? string.Empty;
            }
            catch (Exception e)
            {
                Logger.Error($"The property {schemaName} could not be retrieved.  Exception: {e.Message}");
            }
            finally
            {
                propertyAccessor?.ReleaseComObject();
            }

            return propertyValue;
        }

        private string GetRedemptionSchemaProperty(string schemaName)
        {
            string propertyValue = string.Empty;

            try
            {
                propertyValue = RdoBackingSource.Fields[schemaName]?.ToString() ?? string.Empty;
            }
            catch (Exception e)
            {
                Logger.Error($"The property {schemaName} could not be retrieved.  Exception: {e.Message}");
            }

            return propertyValue;
        }

        private T GetBackingProperty<T>(string outlookObjectPropertyName, string redemptionPropertyName, Func<T, bool> filter)
        {
            // The lambdas put off touching a backing source until the helper calls them. The
            // alternate source is therefore created only if its value is asked for.
            Func<T> oom = () => GetPropertyValue<T>(OomBackingSource, outlookObjectPropertyName);
            Func<T> rdo = () => GetPropertyValue<T>(RdoBackingSource, redemptionPropertyName);

            T result = default(T);

            switch (PrimaryAccessModel)
            {
                case PrimaryAccessModel.OutlookObjectModel:
                    // FirstOrDefault(filter) returns the first value the fallback sequence yields
                    // that passes the filter, or default if none does.
                    result = FallbackStrategyHelper.ReturnFallbackStrategy(oom, rdo).FirstOrDefault(filter);
                    break;
                case PrimaryAccessModel.Redemption:
                    result = FallbackStrategyHelper.ReturnFallbackStrategy(rdo, oom).FirstOrDefault(filter);
                    break;
                // Only reachable if PrimaryAccessModel holds a value outside the two handled
                // members.
                default:
                    var e = new InvalidOperationException($"Unknown primary access model value of {PrimaryAccessModel}.");
                    _logger.Error(e.Message);
                    throw e;
            }

            return result;
        }

        private string GetUserProperty<T>(string outlookObjectPropertyName, string redemptionPropertyName, Func<string, bool> filter)
        {
            if (_isDisposed)
            {
                throw new ObjectDisposedException(this.GetType().FullName);
            }

            return FindBackingProperty(outlookObjectPropertyName, redemptionPropertyName, filter);
        }

        private string FindBackingProperty(string outlookObjectPropertyName, string redemptionPropertyName, Func<string, bool> filter)
        {
            Func<string> oom = () => GetOutlookObjectPropertyName(outlookObjectPropertyName);
            Func<string> rdo = () => GetRedemptionPropertyName(redemptionPropertyName);

            string result = null;

            switch (PrimaryAccessModel)
            {
                case PrimaryAccessModel.OutlookObjectModel:
                    result = FallbackStrategyHelper.ReturnFallbackStrategy(oom, rdo).First(filter);
                    break;
                case PrimaryAccessModel.Redemption:
                    result = FallbackStrategyHelper.ReturnFallbackStrategy(rdo, oom).First(filter);
                    break;
                default:
                    var e = new InvalidOperationException($"Unknown primary access model value of {PrimaryAccessModel}.");
                    _logger.Error(e.Message);
                    throw e;
            }

            return result;
        }

        #endregion Private methods
    }
}
