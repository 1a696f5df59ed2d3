// Stand-in for the maker's ACL.UI.Web: the handler arguments of the web server and base64url text.
using System.Buffers.Text;
using System.Text;
using ACL.Net;

namespace ACL.UI.Web;

public class HttpHandlerArgs
{
    public HttpHandlerArgs(object server, HttpRequest request)
    {
        Server = server;
        Request = request;
    }

    public object Server { get; }
    public HttpRequest Request { get; }
    public IProtocolResponse? Response { get; set; }
}

public static class Base64UrlEncoder
{
    public static string Encode(string text) => Base64Url.EncodeToString(Encoding.UTF8.GetBytes(text));

    public static string Decode(string text) => Encoding.UTF8.GetString(Base64Url.DecodeFromChars(text));
}
