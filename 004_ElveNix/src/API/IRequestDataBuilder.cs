/*
 * Declares a builder whose GetResult returns the assembled RequestData for a request.
 */
using ElveNix.API.Model.Sashimi.V1;

namespace ElveNix.API
{
    public interface IRequestDataBuilder
    {
        RequestData GetResult();
    }
}
