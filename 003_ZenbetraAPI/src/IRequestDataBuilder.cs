namespace Zenbetra.API
{
    /// <summary>
    /// Defines the generic contract for a class that builds a <see cref="RequestData"/>.
    /// </summary>
    internal interface IRequestDataBuilder
    {
        /// <summary>
        /// Builds an instance of <see cref="RequestData"/> from the associated underlying configuration, JSON payload and HttpMethodType type in the builder.
        /// </summary>
        /// <returns>
        /// An instance of <see cref="RequestData"/>.
        /// </returns>
        RequestData GetResult();
    }
}
