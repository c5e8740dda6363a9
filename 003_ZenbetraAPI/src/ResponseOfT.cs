using Newtonsoft.Json;

namespace Zenbetra.API
{
    /// <summary>
    /// A Response whose body is also read as a <typeparamref name="T"/>.
    /// </summary>
    public class Response<T> : Response
    {
        public Response(Response response) : base(response)
        {
        }

        public Response(string rawResponse) : base(rawResponse)
        {
        }

        /// <summary>
        /// The body read as <typeparamref name="T"/>; default when the response failed, is empty
        /// or is not valid JSON for <typeparamref name="T"/>.
        /// </summary>
        public T DeserialisedResponse
        {
            get
            {
                if (!IsSuccessful || string.IsNullOrWhiteSpace(RawResponse))
                    return default(T);
                try
                {
                    return JsonConvert.DeserializeObject<T>(RawResponse);
                }
                catch (JsonException)
                {
                    return default(T);
                }
            }
        }
    }
}
