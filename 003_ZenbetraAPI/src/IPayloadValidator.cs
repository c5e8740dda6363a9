namespace Zenbetra.API
{
    /// <summary>
    /// Defines the contract for the mechanism use to ensure a supplied serialized payload is valid.
    /// </summary>
    public interface IPayloadValidator
    {
        /// <summary>
        /// Validate the supplied serialized payload.
        /// </summary>
        /// <param name="serializedPayload">
        /// The serialized payload of a generic model.
        /// </param>
        void ValidatePayload(string serializedPayload);
    }
}
