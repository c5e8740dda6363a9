namespace Zenbetra.API.Model
{
    /// <summary>
    /// Base type for request payloads, which RequestDataBuilder.Payload serializes to JSON.
    /// </summary>
    public class BaseModel
    {
        public BaseModel() {}
    }
}
