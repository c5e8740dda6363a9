using System;
using System.Linq;
using System.Threading;
using Microsoft.Office.Interop.Outlook;
using NLog;
using Redemption;
using Zenbetra.Common.Extensions;
using Zenbetra.Outlook.Objects.Attributes;
using Zenbetra.Outlook.Objects.Helpers;

namespace Zenbetra.Outlook.Objects
{
  /// <summary>
  ///   Expose commonly accessed properties from the current Outlook item (a MailItem object.)
  /// </summary>
  /// <seealso cref="Zenbetra.Outlook.Objects.BaseItem" />
  /// <seealso cref="Zenbetra.Outlook.Objects.OutgoingItem" />
  public class Mail : OutgoingItem
  {
    /// <summary>
    /// The same static logger is handed to the base class, so Logger and _logger write to one
    /// target.
    /// </summary>
    private static readonly Logger _logger = LogManager.GetCurrentClassLogger();
    private readonly IConvertOutlookAndRdoObjects<MailItem, RDOMail> _mailConverter;
    /// <summary>
    /// Kept apart from the private flag in BaseItem; Dispose sets both.
    /// </summary>
    private bool _isDisposed;
    private readonly bool _respectRunningOnMainThreadOnly;

    /// <summary>
    /// Only the model built here by conversion is owned and released on dispose; the instance
    /// passed to the constructor is never released by this class.
    /// </summary>
    private readonly bool _ownsOomBackingSource;
    private readonly bool _ownsRdoBackingSource;

    /// <summary>
    /// Lazy, so the second object model is converted only when something first reads it. The
    /// converting loaders publish only a built value and cache no thrown exception, so a load that
    /// failed off the main thread is tried again on the next access.
    /// </summary>
    private readonly Lazy<RDOMail> _rdoBackingSourceLoader;
    private readonly Lazy<MailItem> _oomBackingSourceLoader;

    /// <summary>
    ///   A Redemption MailItem object which has been loaded from an equivalent Outlook MailItem.
    /// </summary>
    /// <value>The Redemption MailItem.</value>
    public RDOMail RdoBackingSource => _rdoBackingSourceLoader.Value;

    /// <summary>
    ///   An Outlook MailItem object.
    /// </summary>
    /// <value>The Outlook MailItem.</value>
    public MailItem OomBackingSource => _oomBackingSourceLoader.Value;

    /// <summary>
    /// Dispose(false) still releases any owned converted COM object; only the base Dispose is
    /// skipped.
    /// </summary>
    ~Mail()
    {
      Dispose(false);
    }

    /// <summary>
    ///   Initializes a new instance of the <see cref="Mail" /> class.  The Outlook object model will be the
    ///   default model used when querying properties.
    /// </summary>
    /// <param name="backingSource">The Outlook MailItem instance that this instance is a proxy for.</param>
    public Mail(MailItem backingSource) : this(backingSource, true) { }

    /// <summary>
    ///   Initializes a new instance of the <see cref="Mail" /> class.  The Redemption object model will be the
    ///   default model used when querying properties.
    /// </summary>
    /// <param name="backingSource">The Redemption MailItem instance that will be used to build an Outlook model MailItem instance.</param>
    public Mail(RDOMail backingSource) : this(backingSource, true) { }

    /// <summary>
    ///   Initializes a new instance of the <see cref="Mail" /> class.
    /// </summary>
    /// <param name="backingSource">The Outlook MailItem instance that this instance is a proxy for.</param>
    /// <param name="respectRunningOnMainThreadOnly">
    ///   if set to <c>true</c>, no attempt to use the Outlook object model will be
    ///   made unless that code is executing on the main thread.
    /// </param>
    public Mail(MailItem backingSource, bool respectRunningOnMainThreadOnly)
      : this(backingSource, respectRunningOnMainThreadOnly, new DefaultMailConverter()) { }

    /// <summary>
    ///   Initializes a new instance of the <see cref="Mail" /> class.
    /// </summary>
    /// <param name="backingSource">
    ///   The Redemption MailItem instance that will be used to build an
    ///   Outlook model MailItem instance.
    /// </param>
    /// <param name="respectRunningOnMainThreadOnly">
    ///   if set to <c>true</c>, loading a value from the Outlook object model
    ///   will not be allowed unless the call is occurring on the main thread.
    /// </param>
    public Mail(RDOMail backingSource, bool respectRunningOnMainThreadOnly)
      : this(backingSource, respectRunningOnMainThreadOnly, new DefaultMailConverter()) { }

    /// <summary>
    ///   Initializes a new instance of the <see cref="Mail" /> class.
    /// </summary>
    /// <param name="backingSource">The Outlook MailItem instance that this instance is a proxy for.</param>
    /// <param name="respectRunningOnMainThreadOnly">
    ///   if set to <c>true</c>, loading a value from the Outlook object model
    ///   will not be allowed unless the call is occurring on the main thread.
    /// </param>
    /// <param name="converter">The converter that can convert between Outlook and Redemption object models.</param>
    public Mail(
      MailItem backingSource,
      bool respectRunningOnMainThreadOnly,
      IConvertOutlookAndRdoObjects<MailItem, RDOMail> converter) : base(_logger)
    {
      _oomBackingSourceLoader = new Lazy<MailItem>(() => backingSource);
      _ownsOomBackingSource = false;
      PrimaryAccessModel = Zenbetra.Outlook.Objects.PrimaryAccessModel.OutlookObjectModel;

      _respectRunningOnMainThreadOnly = respectRunningOnMainThreadOnly;

      // Built on first use from OomBackingSource, which is the instance passed in, so there is no
      // recursion between the two loaders.
      _rdoBackingSourceLoader = new Lazy<RDOMail>(GetRedemptionBackingObject, LazyThreadSafetyMode.PublicationOnly);
      _ownsRdoBackingSource = true;

      _mailConverter = converter;
    }

    /// <summary>
    ///   Initializes a new instance of the <see cref="Mail" /> class.
    /// </summary>
    /// <param name="backingSource">
    ///   The Redemption MailItem instance that will be used to build an
    ///   Outlook model MailItem instance.
    /// </param>
    /// <param name="respectRunningOnMainThreadOnly">
    ///   if set to <c>true</c>, loading a value from the Outlook object model
    ///   will not be allowed unless the call is occurring on the main thread.
    /// </param>
    /// <param name="converter">The converter that can convert between Outlook and Redemption object models.</param>
    public Mail(
      RDOMail backingSource,
      bool respectRunningOnMainThreadOnly,
      IConvertOutlookAndRdoObjects<MailItem, RDOMail> converter) : base(_logger)
    {
      _rdoBackingSourceLoader = new Lazy<RDOMail>(() => backingSource);
      _ownsRdoBackingSource = false;
      PrimaryAccessModel = Zenbetra.Outlook.Objects.PrimaryAccessModel.Redemption;

      _respectRunningOnMainThreadOnly = respectRunningOnMainThreadOnly;

      // Built on first use from RdoBackingSource, which is the instance passed in.
      _oomBackingSourceLoader = new Lazy<MailItem>(GetOutlookBackingObject, LazyThreadSafetyMode.PublicationOnly);
      _ownsOomBackingSource = true;

      _mailConverter = converter;
    }

    /// <summary>
    ///   Gets the body property of this email.
    /// </summary>
    /// <value>The body.</value>
    [OutlookPropertyName("Body")]
    [RedemptionItemPropertyName("Body")]
    public string Body
    {
      get
      {
        if (_isDisposed)
        {
          throw new ObjectDisposedException(GetType().FullName);
        }

        // The strings passed here must match the C# property name; after a rename GetAttribute
        // throws InvalidOperationException. A missing attribute gives null and fails on
        // .PropertyName.
        var outlookPropertyName = GetAttribute<OutlookPropertyNameAttribute>("Body").PropertyName;
        var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>("Body").PropertyName;

        // The filter accepts every value, null included, so the first value the fallback sequence
        // yields is returned.
        return GetBackingProperty<string>(outlookPropertyName, redemptionPropertyName, s => true);
      }
    }

    /// <summary>
    ///   Gets the type of the email.
    /// </summary>
    /// <value>The type of the email.</value>
    public string EmailType
    {
      get
      {
        // Compared after lowering case: the reply prefix on the first four characters, the forward
        // prefixes on the start of the subject. "RE: Budget" is a reply, "FW: Notes" and "Fwd: Notes"
        // are forwards, "Re:x" stays new_email.
        var availableReplyStrings = new[] { "re: " };
        var availableForwardStrings = new[] { "fw: ", "fwd: " };
        var emailType = "new_email";
        var subject = default(string);

        try
        {
          subject = Subject;

          // Length above 3 guarantees that Substring(0, 4) is in range.
          if (!string.IsNullOrWhiteSpace(subject) && subject.Length > 3)
          {
            var subjectFirstFourLetters = subject.Substring(0, 4).ToLower();
            if (availableReplyStrings.Any(s => s.Equals(subjectFirstFourLetters)))
            {
              emailType = "reply";
            }
            else if (availableForwardStrings.Any(s => subject.ToLower().StartsWith(s, StringComparison.Ordinal)))
            {
              emailType = "forward";
            }
          }
        }
        catch (System.Exception ex)
        {
          Logger.Warn($"Error when attempting to extract email type from subject: {subject}.  Exception: {ex.Message}");
        }

        return emailType;
      }
    }

    /// <summary>
    ///   Gets the primary access model; an enum value describing the preferred object model to use when
    ///   querying properties.
    /// </summary>
    /// <value>The primary access model.</value>
    public PrimaryAccessModel PrimaryAccessModel { get; }

    /// <summary>
    ///   Gets the reply to property of this email.
    /// </summary>
    /// <value>The reply to.</value>
    [OutlookPropertyName("http://schemas.microsoft.com/mapi/proptag/0x1042001F")]
    [RedemptionItemPropertyName("http://schemas.microsoft.com/mapi/proptag/0x1042001F")]
    public string ReplyTo
    {
      get
      {
        if (_isDisposed)
        {
          throw new ObjectDisposedException(GetType().FullName);
        }

        // The schema string is read as a MAPI property in both models. When the property is absent
        // or the lookup fails, the result is an empty string, not null.
        var outlookPropertyName = GetAttribute<OutlookPropertyNameAttribute>("ReplyTo").PropertyName;
        var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>("ReplyTo").PropertyName;

        Func<string> outlookStrategy = () => GetOutlookSchemaProperty(outlookPropertyName);
        Func<string> redemptionStrategy = () => GetRedemptionSchemaProperty(redemptionPropertyName);

        return (PrimaryAccessModel == Zenbetra.Outlook.Objects.PrimaryAccessModel.Redemption
          ? FallbackStrategyHelper.ReturnFallbackStrategy(redemptionStrategy, outlookStrategy)
          : FallbackStrategyHelper.ReturnFallbackStrategy(outlookStrategy, redemptionStrategy)).First();
      }
    }

    /// <summary>
    ///   Gets the subject property of this email.
    /// </summary>
    /// <value>The subject.</value>
    [OutlookPropertyName("Subject")]
    [RedemptionItemPropertyName("Subject")]
    public string Subject
    {
      get
      {
        if (_isDisposed)
        {
          throw new ObjectDisposedException(GetType().FullName);
        }

        // A blank subject from the primary model does not pass the filter below, so the other
        // model is consulted. If none passes, as for a mail without a subject, it is null.
        var outlookPropertyName = GetAttribute<OutlookPropertyNameAttribute>("Subject").PropertyName;
        var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>("Subject").PropertyName;

        // Don't get a Subject that is null, empty, or consists entirely of whitespace.
        return GetBackingProperty<string>(outlookPropertyName, redemptionPropertyName,
          s => !string.IsNullOrWhiteSpace(s));
      }
    }

    /// <summary>
    ///   Gets the zenbetra reply email identifier property of this email.
    /// </summary>
    /// <value>The zenbetra reply email id.</value>
    [OutlookPropertyName("TSReplyEmailId")]
    [RedemptionItemPropertyName("TSReplyEmailId")]
    public string ZenbetraReplyEmailId
    {
      get
      {
        if (_isDisposed)
        {
          throw new ObjectDisposedException(GetType().FullName);
        }

        // The C# property name differs from the stored user-property name: the attributes map it
        // to the stored name.
        var outlookPropertyName = GetAttribute<OutlookPropertyNameAttribute>("ZenbetraReplyEmailId").PropertyName;
        var redemptionPropertyName = GetAttribute<RedemptionItemPropertyNameAttribute>("ZenbetraReplyEmailId").PropertyName;

        return GetUserProperty<string>(outlookPropertyName, redemptionPropertyName, s => true);
      }
    }

    protected override void Dispose(bool disposing)
    {
      // Runs even when called from the finalizer; only the base Dispose depends on disposing.
      ReleaseUnmanagedResources();

      if (disposing)
      {
        base.Dispose(disposing);
      }

      _isDisposed = true;
    }

    private void ReleaseUnmanagedResources()
    {
      // IsValueCreated keeps dispose from forcing a conversion just to release its result.
      if (_ownsOomBackingSource && _oomBackingSourceLoader.IsValueCreated)
      {
        OomBackingSource?.ReleaseComObject();
      }

      if (_ownsRdoBackingSource && _rdoBackingSourceLoader.IsValueCreated)
      {
        RdoBackingSource?.ReleaseComObject();
      }
    }

    private MailItem GetOutlookBackingObject()
    {
      _logger.Warn("Populating backing source: Outlook Object Model.");

      // Throws InvalidOperationException when not on the main thread, before any conversion is
      // attempted.
      if (_respectRunningOnMainThreadOnly)
      {
        if (Thread.CurrentThread.ManagedThreadId != MAIN_THREAD_ID)
        {
          var ex = new InvalidOperationException($@"Cannot access Outlook Object Model instance off the main thread.  MainThreadId: {MAIN_THREAD_ID}, ThreadId: {Thread.CurrentThread.ManagedThreadId}");
          _logger.Error(ex.Message);
          throw ex;
        }
      }
      
      return _mailConverter.ToOutlookObject(RdoBackingSource);
    }

    private RDOMail GetRedemptionBackingObject()
    {
      _logger.Warn("Populating backing source: Redemption.");

      // The conversion reads the Outlook object passed to the constructor, so the same main-thread
      // rule applies.
      if (_respectRunningOnMainThreadOnly)
      {
        if (Thread.CurrentThread.ManagedThreadId != MAIN_THREAD_ID)
        {
          var ex = new InvalidOperationException($@"Cannot access Outlook Object Model instance off the main thread.  MainThreadId: {MAIN_THREAD_ID}, ThreadId: {Thread.CurrentThread.ManagedThreadId}");
          _logger.Error(ex.Message);
          throw ex;
        }
      }
      
      return _mailConverter.ToRedemptionObject(OomBackingSource);
    }

    /// <summary>
    /// Returns the user property's value, or an empty string when it is not found; errors are
    /// logged, not thrown.
    /// </summary>
    private string GetOutlookObjectPropertyName(string propertyName)
    {
      UserProperties userProperties = null;
      Microsoft.Office.Interop.Outlook.UserProperty userProperty = null;
      var value = string.Empty;

      try
      {
        userProperties = OomBackingSource.UserProperties;
        userProperty = userProperties.Find(propertyName);

        if (userProperty != null)
        {
          value = userProperty.Value;
        }
      }
      catch (System.Exception ex)
      {
        Logger.Error($"The user property {propertyName} could not be retrieved.  Exception: {ex.Message}");
      }
      finally
      {
        if (userProperty != null)
        {
          userProperty.ReleaseComObject();
        }

        if (userProperties != null)
        {
          userProperties.ReleaseComObject();
        }
      }

      return value;
    }

    private string GetRedemptionPropertyName(string propertyName)
    {
      RDOUserProperties userProperties = null;
      RDOUserProperty userProperty = null;
      var value = string.Empty;

      try
      {
        userProperties = RdoBackingSource.UserProperties;
        userProperty = userProperties.Find(propertyName);

        if (userProperty != null)
        {
          // A null Value throws here, which is caught and leaves the empty string.
          value = userProperty.Value.ToString();
        }
      }
      catch (System.Exception ex)
      {
        Logger.Error($"The user property {propertyName} could not be retrieved.  Exception: {ex.Message}");
      }
      finally
      {
        if (userProperty != null)
        {
          userProperty.ReleaseComObject();
        }

        if (userProperties != null)
        {
          userProperties.ReleaseComObject();
        }
      }

      return value;
    }

    private string GetOutlookSchemaProperty(string schemaName)
    {
      PropertyAccessor propertyAccessor = null;
      var value = string.Empty;

      try
      {
        propertyAccessor = OomBackingSource.PropertyAccessor;
        value = propertyAccessor.GetProperty(schemaName) as string ?? string.Empty;
      }
      catch (System.Exception ex)
      {
        Logger.Error($"The property {schemaName} could not be retrieved.  Exception: {ex.Message}");
      }
      finally
      {
        if (propertyAccessor != null)
        {
          propertyAccessor.ReleaseComObject();
        }
      }

      return value;
    }

    private string GetRedemptionSchemaProperty(string schemaName)
    {
      var value = string.Empty;

      try
      {
        value = RdoBackingSource.Fields[schemaName]?.ToString() ?? string.Empty;
      }
      catch (System.Exception ex)
      {
        Logger.Error($"The property {schemaName} could not be retrieved.  Exception: {ex.Message}");
      }

      return value;
    }

    /// <summary>
    /// The strategies are lambdas, so the non-primary backing source and its conversion are touched
    /// only if its strategy is invoked. When no value passes the filter, the result is default.
    /// </summary>
    private T GetBackingProperty<T>(string outlookObjectPropertyName, string redemptionPropertyName, Func<T, bool> filter)
    {
      Func<T> outlookStrategy = () => GetPropertyValue<T>(OomBackingSource, outlookObjectPropertyName);
      Func<T> redemptionStrategy = () => GetPropertyValue<T>(RdoBackingSource, redemptionPropertyName);
      var result = default(T);

      switch (PrimaryAccessModel)
      {
        case Zenbetra.Outlook.Objects.PrimaryAccessModel.OutlookObjectModel:
          result = FallbackStrategyHelper.ReturnFallbackStrategy(outlookStrategy, redemptionStrategy)
            .FirstOrDefault(filter);
          break;
        case Zenbetra.Outlook.Objects.PrimaryAccessModel.Redemption:
          result = FallbackStrategyHelper.ReturnFallbackStrategy(redemptionStrategy, outlookStrategy).FirstOrDefault(filter);
          break;
        // Reached only for enum values other than the two handled models.
        default:
          var ex = new InvalidOperationException(
            $@"Unknown primary access model value of {PrimaryAccessModel}.");
          _logger.Error(ex.Message);
          throw ex;
      }

      return result;
    }

    /// <summary>
    /// Both lookups return an empty string rather than null on a miss, so with an always-true
    /// filter the primary model's empty result is taken as is.
    /// </summary>
    private string GetUserProperty<T>(string outlookObjectPropertyName, string redemptionPropertyName, Func<string, bool> filter)
    {
      if (_isDisposed)
      {
        throw new ObjectDisposedException(GetType().FullName);
      }

      return FindBackingProperty(outlookObjectPropertyName, redemptionPropertyName, filter);
    }

    private string FindBackingProperty(string outlookObjectPropertyName, string redemptionPropertyName, Func<string, bool> filter)
    {
      Func<string> outlookStrategy = () => GetOutlookObjectPropertyName(outlookObjectPropertyName);
      Func<string> redemptionStrategy = () => GetRedemptionPropertyName(redemptionPropertyName);
      var result = default(string);

      switch (PrimaryAccessModel)
      {
        case Zenbetra.Outlook.Objects.PrimaryAccessModel.OutlookObjectModel:
          result = FallbackStrategyHelper.ReturnFallbackStrategy(outlookStrategy, redemptionStrategy)
            .First(filter);
          break;
        case Zenbetra.Outlook.Objects.PrimaryAccessModel.Redemption:
          result = FallbackStrategyHelper.ReturnFallbackStrategy(redemptionStrategy, outlookStrategy).First(filter);
          break;
        default:
          var ex = new InvalidOperationException(
            $@"Unknown primary access model value of {PrimaryAccessModel}.");
          _logger.Error(ex.Message);
          throw ex;
      }

      return result;
    }
  }
}
