using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;

#if CLIENT
using GarreMex.Common.Intl;
using GarreMex.Common.UI.Web;
#else
using ACL.UI.Web;
using Microsoft.Win32;
#endif

namespace GarreMex.Payment;

public static class Tools
{
    const string FormPlaceholder = "${form}";

    public const string URLParameter = "url";

    public const string PaymentMethodParameter = "pm";

    public static void EncodeVal(StringBuilder sb, string field, string val, string delimiter = "&")
    {
        if (string.IsNullOrEmpty(val))
            return;

        sb.Append(field);
        if (delimiter == "&")
            val = WebUtility.UrlEncode(val);
        sb.Append(val);
        sb.Append(delimiter);
    }

    static string GetHiddenInputField(string name, string value)
    {
        return $"<input type=\"hidden\" name=\"{name}\" value=\"{WebUtility.HtmlEncode(value)}\">";
    }

    public static string GetPostFormHtml(string url, params (string Name, string Value)[] formFields)
    {
        var hiddenFields = formFields.Select(kvp => GetHiddenInputField(kvp.Name, kvp.Value));
        return $"<form method=\"post\" action=\"{url}\">{string.Concat(hiddenFields)}</form>";
    }

    public static string GetFormSubmitPage(string formHtml)
    {
        return
            $"<html><body onload=\"document.forms[0].submit()\">{formHtml}</body></html>";
    }

    public static string GetFormPage(string formHtml, string? pageTemplateHtml = null)
    {
        pageTemplateHtml ??= "<html>\n" +
                             "<head>\n" +
                             "    <meta name=\"viewport\" content=\"width=device-width, initial-scale=1\">\n" +
                             "</head>\n" +
                             $"<body>{FormPlaceholder}</body>\n" +
                             "</html>";
        return pageTemplateHtml.Replace(FormPlaceholder, formHtml);
    }

    public static string SHA1HashStringForString(string s, Encoding? encoding = null)
    {
        using var hashAlgo = SHA1.Create();
        return SHAHashStringForString(s, hashAlgo, encoding);
    }

    private static string SHAHashStringForString(string s, HashAlgorithm hashAlgo, Encoding? encoding = null)
    {
        var hashBytes = hashAlgo.ComputeHash((encoding ?? Encoding.UTF8).GetBytes(s));
        return HexStringFromBytes(hashBytes);
    }

    public static string HexStringFromBytes(byte[] bytes)
    {
        var sb = new StringBuilder(bytes.Length * 2);
        foreach (byte b in bytes)
        {
            sb.Append(b.ToString("X2"));
        }
        return sb.ToString();
    }
    
    public static decimal GetAmountFromString(string text, decimal factor = 1)
    {
        try
        {
            return decimal.Parse(text,
                System.Globalization.NumberStyles.Number,
                System.Globalization.CultureInfo.InvariantCulture) * factor;
        }
        catch
        {
            System.Diagnostics.Trace.WriteLine("error parsing amount value " + text);
            throw;
        }
    }

    public static string GetMD5Hash(string text, bool lowerCase = false)
    {
        var hash = HexStringFromBytes(MD5.HashData(Encoding.UTF8.GetBytes(text)));
        return lowerCase
            ? hash.ToLower()
            : hash;
    }

    public static string GetCallbackUrlWithBase64ReturnUrlParameter(StartPaymentRequest request)
    {
        return $"{request.CallbackUrl}?{URLParameter}={Base64UrlEncoder.Encode(request.ReturnUrl)}&{PaymentMethodParameter}={request.Info.PaymentMethod}";
    }

    public static ACL.Net.HttpResponse? ForwardToBase64ReturnUrlParameter(ACL.Net.HttpRequest request)
    {
        var url = request[Tools.URLParameter];
        return url is not null
            ? ACL.Net.HttpResponse.Redirect(Base64UrlEncoder.Decode(url), false)
            : null;
    }

    public static string GetFullEtcPath(string pluginName) => Path.GetFullPath(Path.Combine(ACL.Sys.Tools.ExeDirectory, "..", "etc", $"{pluginName}.json"));
}
