namespace Zenbetra.API
{
    /// <summary>
    /// Defines the set of available policies.
    /// </summary>
    public enum ResiliancyPolicy
    {
        /// <summary>
        /// None is the first member, so it is the value of an unset policy.
        /// </summary>
        None,
        RetryOnce,
        RetryTwice,
        ExponentialBackoff
    }
}
