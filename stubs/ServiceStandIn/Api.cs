// Stand-in for the Zenbetra API service: the endpoints the add-in's ApiClient calls.
using System.Collections.Specialized;

namespace ServiceStandIn
{
    partial class Server
    {
        partial void HandleApi(string method, string path, NameValueCollection query, NameValueCollection headers, string body, ref int status, ref string reply)
        {
            if (method == "GET" && path == "/")
            {
                status = 200;
                reply = "";
            }
        }
    }
}
