/*
 * Runs the payment program as a separate dotnet process on a free loopback port and tests it over
 * HTTP. RunningProgram starts the process, collects its standard output lines and blocks until a
 * "listen on" line appears. xUnit shares one instance across ProgramTests through IClassFixture
 * and disposes it by killing the process. Tests read redirects without following them and find
 * callback results in the printed output lines.
 */
using System.Diagnostics;
using System.Net;
using System.Net.Sockets;

namespace Engine.Tests;

/// <summary>Starts the engine's program on a loopback port and drives it over HTTP.</summary>
public sealed class RunningProgram : IDisposable
{
    readonly Process process;
    readonly List<string> output = [];
    public readonly string Root;
    /// <summary>
    /// Redirects are not followed, so the 302 from /pay and its Location header can be checked.
    /// </summary>
    public readonly HttpClient Client = new(new HttpClientHandler { AllowAutoRedirect = false });

    public RunningProgram()
    {
        // Port 0 lets the system pick a free port. The listener is stopped again so the program
        // can bind that port.
        var probe = new TcpListener(IPAddress.Loopback, 0);
        probe.Start();
        var port = ((IPEndPoint)probe.LocalEndpoint).Port;
        probe.Stop();
        Root = $"http://127.0.0.1:{port}";
        process = Process.Start(new ProcessStartInfo("dotnet", $"GarreMex.Payment.dll 127.0.0.1:{port}")
        {
            WorkingDirectory = AppContext.BaseDirectory,
            RedirectStandardOutput = true,
        })!;
        // Data is null when the stream ends and is stored as an empty line.
        process.OutputDataReceived += (_, e) => { lock (output) output.Add(e.Data ?? ""); };
        process.BeginOutputReadLine();
        // The constructor blocks until the program reports that it is listening.
        WaitForLine("listen on");
    }

    public string WaitForLine(string text)
    {
        // Polls up to 100 × 100 ms = 10 s. It returns the first matching line ever read, so an
        // earlier line can satisfy a later call.
        for (var i = 0; i < 100; i++)
        {
            lock (output)
            {
                var line = output.FirstOrDefault(l => l.Contains(text));
                if (line != null) return line;
            }
            Thread.Sleep(100);
        }
        // The message includes all output read so far.
        throw new TimeoutException($"no line with '{text}' in: {string.Join("\n", output)}");
    }

    public string Get(string path) => Client.GetStringAsync(Root + path).Result;

    public void Dispose()
    {
        process.Kill();
        process.Dispose();
    }
}

public class ProgramTests(RunningProgram program) : IClassFixture<RunningProgram>
{
    [Fact]
    public void PayFormIsServedAtRoot()
    {
        Assert.Contains("<form action='pay' method='get'>", program.Get("/"));
    }

    [Fact]
    public void PaySendsThePayerToTheSimulatedGateway()
    {
        // /pay answers with a redirect to the gateway rather than a page.
        var response = program.Client.GetAsync(program.Root + "/pay?amount=45.30&description=Order&paymentmethod=CreditCard").Result;
        Assert.Equal(HttpStatusCode.Redirect, response.StatusCode);
        Assert.StartsWith(program.Root + "/payment/simulation?idpayment=", response.Headers.Location!.ToString());
        Assert.Contains("&ReturnUrl=" + WebUtility.UrlEncode(program.Root + "/paymentreturn?idpayment="), response.Headers.Location!.ToString());
    }

    [Fact]
    public void GatewayCallbackReachesTheProgram()
    {
        // The id is the text between "idpayment=" and the next "&".
        var gateway = program.Client.GetAsync(program.Root + "/pay?amount=12.50&paymentmethod=creditcard").Result.Headers.Location!.PathAndQuery;
        var id = gateway.Split("idpayment=")[1].Split('&')[0];

        // Without a State parameter, the simulated gateway page offers links for the possible
        // states.
        var page = program.Get(gateway);
        Assert.Contains("State=Success", page);
        Assert.Contains("State=Pending", page);

        // With State=Success, the page confirms the state and the program prints a JSON line that
        // contains the payment id.
        Assert.Contains("<p>Success</p>", program.Get(gateway + "&State=Success"));
        var line = program.WaitForLine(id);
        Assert.Contains("\"State\":\"Success\"", line);
        Assert.Contains("\"Amount\":12.50", line);
        Assert.Contains("\"CardHolder\":\"Donald Duck\"", line);

        // Appending "9" makes a new id, so the Fail line cannot be confused with the earlier
        // Success line.
        program.Get(gateway.Replace(id, id + "9") + "&State=Fail");
        Assert.Contains("\"State\":\"Fail\"", program.WaitForLine(id + "9"));
    }

    [Fact]
    public void UnknownProviderCodeIsAnswered()
    {
        Assert.StartsWith("unknown gateway nosuch for GET /payment/nosuch", program.Get("/payment/nosuch?idpayment=1"));
    }

    [Fact]
    public void RefundAnswersWithTheResultText()
    {
        // The simulation gateway accepts the refund; an unknown provider code fails with the
        // engine's message.
        Assert.StartsWith("refund 7 success refundid:", program.Get("/refund?idpayment=7&transactionid=t1&providercode=simulation&amount=5.5&currency=EUR"));
        Assert.Equal("refund 7 failed: no gateway with provider code nope found", program.Get("/refund?idpayment=7&transactionid=t1&providercode=nope&amount=5"));
    }

    [Fact]
    public void ReturnPageWaitsForTheCallback()
    {
        Assert.Contains("Waiting for payment callback for id 42", program.Get("/paymentreturn?idpayment=42"));
    }
}
