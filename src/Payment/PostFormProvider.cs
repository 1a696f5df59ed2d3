/*
 * Builds a page that posts hidden form fields as soon as it loads: GetPostFormHtml turns
 * name/value pairs into a POST form, and GetFormSubmitPage wraps that form in a page that submits
 * it.
 */
using System.Linq;
using System.Net;

namespace Payment
{
    public class PostFormProvider
    {
        private static string GetHiddenInputField(
            string name,
            string value)
            => $"<input type=\"hidden\" name=\"{name}\" value=\"{WebUtility.HtmlEncode(value)}\">";

        /// <summary>
        /// Each pair gives one hidden input with Item1 as its name, and no pairs give an empty
        /// form.
        /// </summary>
        public static string GetPostFormHtml(
            string url,
            params (string, string)[] formFields)
            => $"<form method=\"post\" action=\"{url}\">" +
               $"{string.Concat(formFields.Select(kvp => GetHiddenInputField(kvp.Item1, kvp.Item2)))}" +
               "</form>";

        /// <summary>
        /// Only the first form in formHtml is submitted.
        /// </summary>
        public static string GetFormSubmitPage(
            string formHtml)
            => "<html>" +
               "<body onload=\"document.forms[0].submit()\">" +
               $"{formHtml}" +
               "</body>" +
               "</html>";
    }
}
