/*
 * Opens one protocol socket per address and passes each ready HTTP request to a single handler
 * delegate, then returns whatever response that handler set.
 */
using System;
using ACL.Net;
using ACL.UI.Web;

namespace GarreMex.Payment;

public class WebServer
{
    public Action<HttpHandlerArgs> HandleRequest;

    public WebServer(Action<HttpHandlerArgs> handleRequest)
    {
        HandleRequest = handleRequest;
    }

    public void Listen(params string[] addrPorts)
    {
        foreach (var addrPort in addrPorts)
        {
            new ProtocolSocket(new IPAddressAndPort(addrPort),
                RequestCallback);
        }
    }

    IProtocolResponse? RequestCallback(ProtocolRequest request)
    {
        // Returns null while the request is not yet ready, so the handler only ever receives ready
        // requests.
        if (!request.Ready)
            return null;

        var args = new HttpHandlerArgs(null, (HttpRequest)request);
        HandleRequest(args);
        return args.Response;
    }
}
