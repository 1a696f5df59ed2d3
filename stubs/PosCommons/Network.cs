// Stand-in for the POS host's PosCommons.NetWork: posts to the store's back-end services and reads
// their JSON answers. A failed request answers "网络异常:" and the reason, as the plug-in expects.
using System;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace PosCommons.NetWork
{
    public class RestClient
    {
        public static string post(string url, string body) { return Send(url, body, "application/json"); }
        public static string postForCrm(string url, string body) { return Send(url, body, "application/json"); }
        public static string postForCrm2(string url, string body) { return Send(url, body, "application/json"); }
        public static string postForPromo(string url, string body) { return Send(url, body, "application/json"); }
        public static string returnPost(string url, string body) { return Send(url, body, "application/json"); }
        public static string DYPost(string url, string body) { return Send(url, body, "application/json"); }
        public static string MMIPost(string url, string body) { return Send(url, body, "application/json"); }
        public static string AlipayPostRequest(string url, string body) { return Send(url, body, "application/json"); }
        public static string TradePostRequest(string url, string body) { return Send(url, body, "application/x-www-form-urlencoded"); }

        private static string Send(string url, string body, string contentType)
        {
            try
            {
                HttpWebRequest request = (HttpWebRequest)WebRequest.Create(url);
                request.Method = "POST";
                request.ContentType = contentType + ";charset=UTF-8";
                request.Timeout = 30000;
                byte[] data = Encoding.UTF8.GetBytes(body ?? "");
                using (Stream stream = request.GetRequestStream()) stream.Write(data, 0, data.Length);
                using (WebResponse response = request.GetResponse())
                using (StreamReader reader = new StreamReader(response.GetResponseStream(), Encoding.UTF8))
                    return reader.ReadToEnd();
            }
            catch (Exception ex)
            {
                return "网络异常:" + ex.Message;
            }
        }
    }

    public class JsonTools
    {
        public static T DeserializeObject<T>(string json)
        {
            return JsonConvert.DeserializeObject<T>(json);
        }
    }
}
