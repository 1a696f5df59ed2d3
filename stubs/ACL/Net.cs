// Stand-in for the maker's ACL.Net: the HTTP request, response and socket types the payment engine
// uses, serving real HTTP through System.Net.HttpListener.
using System.Net;
using System.Text;
using System.Web;

namespace ACL.Net;

public interface IProtocolResponse
{
    void WriteTo(HttpListenerResponse response);
}

public class ProtocolRequest
{
    /// <summary>True once the whole request has been read.</summary>
    public bool Ready { get; protected set; }
}

/// <summary>Parameters of the query and of a url-encoded form body, looked up case-insensitively.</summary>
public class RequestParameters
{
    readonly Dictionary<string, string> values = new(StringComparer.OrdinalIgnoreCase);

    public RequestParameters(params string[] encodedParts)
    {
        foreach (var part in encodedParts)
        {
            var parsed = HttpUtility.ParseQueryString(part ?? "");
            foreach (string key in parsed.AllKeys)
            {
                if (key != null) values[key] = parsed[key];
            }
        }
    }

    public string? this[string name] => values.TryGetValue(name, out var v) ? v : null;
}

public class HttpRequest : ProtocolRequest
{
    readonly Dictionary<string, string> headers = new(StringComparer.OrdinalIgnoreCase);

    /// <param name="requestLine">path and query, e.g. "/pay?amount=1"</param>
    public HttpRequest(string method, string requestLine, IEnumerable<KeyValuePair<string, string>> headers = null, string body = null, string remoteIP = null)
    {
        Method = method;
        FullRequestLine = requestLine;
        RemoteIP = remoteIP;
        foreach (var h in headers ?? []) this.headers[h.Key] = h.Value;
        var query = requestLine.Contains('?') ? requestLine[(requestLine.IndexOf('?') + 1)..] : "";
        var form = Header("Content-Type")?.StartsWith("application/x-www-form-urlencoded") == true ? body : null;
        HeaderAction = new RequestParameters(query, form);
        Ready = true;
    }

    public string Method { get; }
    public string FullRequestLine { get; }
    public string RemoteIP { get; }
    public RequestParameters HeaderAction { get; }

    /// <summary>First path segment: "pay" for "/pay?amount=1".</summary>
    public string CommandName => FullRequestLine.Split('?')[0].TrimStart('/').Split('/')[0];

    public string? Header(string name) => headers.TryGetValue(name, out var v) ? v : null;

    /// <summary>Host as the client sent it, or as a proxy forwarded it, with port.</summary>
    public string RealHost => Header("X-Forwarded-Host") ?? Header("Host") ?? "";

    public string HostName => RealHost.Split(':')[0];

    /// <summary>True when the request came over https, directly or behind a proxy.</summary>
    public bool SecureWithProxy => string.Equals(Header("X-Forwarded-Proto"), "https", StringComparison.OrdinalIgnoreCase);

    public string? this[string name] => HeaderAction[name];

    public static string GetProtocol(bool secure) => secure ? "https://" : "http://";

    public override string ToString() => $"{Method} {FullRequestLine}";
}

public class HttpResponse : IProtocolResponse
{
    public HttpResponse(string text, int statusCode = 200)
    {
        Text = text;
        StatusCode = statusCode;
    }

    public string Text { get; }
    public int StatusCode { get; }
    public string Location { get; private set; }
    public bool CloseSocket { get; set; }

    public static HttpResponse Redirect(string url, bool permanent = false)
        => new("", permanent ? 301 : 302) { Location = url };

    public void WriteTo(HttpListenerResponse response)
    {
        response.StatusCode = StatusCode;
        if (Location != null) response.RedirectLocation = Location;
        response.KeepAlive = !CloseSocket;
        response.ContentType = "text/html; charset=utf-8";
        var bytes = Encoding.UTF8.GetBytes(Text ?? "");
        response.OutputStream.Write(bytes);
        response.Close();
    }
}

/// <summary>"127.0.0.1:8080", "localhost:8080" or "*:80".</summary>
public class IPAddressAndPort
{
    public IPAddressAndPort(string text)
    {
        var i = text.LastIndexOf(':');
        Address = i < 0 ? "*" : text[..i];
        Port = int.Parse(i < 0 ? text : text[(i + 1)..]);
    }

    public string Address { get; }
    public int Port { get; }
}

/// <summary>Serves HTTP on the address; each request is handed to the callback on the thread pool.</summary>
public class ProtocolSocket
{
    readonly HttpListener listener = new();
    readonly Func<ProtocolRequest, IProtocolResponse?> callback;

    public ProtocolSocket(IPAddressAndPort address, Func<ProtocolRequest, IProtocolResponse?> callback)
    {
        this.callback = callback;
        var host = address.Address is "*" or "0.0.0.0" ? "+" : address.Address;
        listener.Prefixes.Add($"http://{host}:{address.Port}/");
        listener.Start();
        _ = Task.Run(Accept);
    }

    async Task Accept()
    {
        while (listener.IsListening)
        {
            var context = await listener.GetContextAsync();
            _ = Task.Run(() => Serve(context));
        }
    }

    void Serve(HttpListenerContext context)
    {
        var r = context.Request;
        try
        {
            using var reader = new StreamReader(r.InputStream, r.ContentEncoding);
            var headers = r.Headers.AllKeys.Select(k => new KeyValuePair<string, string>(k, r.Headers[k]));
            var request = new HttpRequest(r.HttpMethod, r.RawUrl, headers, reader.ReadToEnd(), r.RemoteEndPoint?.Address.ToString());
            (callback(request) ?? new HttpResponse("", 404)).WriteTo(context.Response);
        }
        catch (Exception ex)
        {
            Logging.Log.Error(ex, $"error serving {r.RawUrl}");
            new HttpResponse(WebUtility.HtmlEncode(ex.Message), 500).WriteTo(context.Response);
        }
    }
}
