using ACL.Net;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace GarreMex.Payment;

public abstract class WebHookManager<T>
{
  string RegisteredWebhookUrl;

  readonly object Lock = new();

  protected abstract IEnumerable<T> GetList();
  protected abstract T Create(string url);
  protected abstract void Delete(T webhook);
  protected abstract string GetInfo(T webhook);

  protected abstract string GetUrl(T webhook);

  public void Register(string url)
  {
    if (RegisteredWebhookUrl == url)
      return; // takes care of simultaneous transactions on different threads

    lock (Lock)
    {
      if (RegisteredWebhookUrl == url)
        return; // takes care of simultaneous transactions on different threads

      var existingWebhooks = GetList().ToArray();

      var webhook = existingWebhooks.FirstOrDefault(h => GetUrl(h) == url);
      if (webhook is not null)
      {
        // webhook exists
        RegisteredWebhookUrl = url;
        Trace.WriteLine("existing webhook " + GetInfo(webhook));
        return;
      }

      // webhook doesn't exist, let's remove all others as stale
      foreach (var h in existingWebhooks)
      {
        Trace.WriteLine("cleanup stale webhook " + GetInfo(h));
        Delete(h);
      }

      // create new webhook
      webhook = Create(url);
      Trace.WriteLine("new webhook " + GetInfo(webhook));
      RegisteredWebhookUrl = url;
    }
  }
}
