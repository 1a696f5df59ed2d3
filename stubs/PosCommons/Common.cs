// Stand-in for the POS host's settings and helpers: SystemCommon (store parameters), UserLoginModel
// (the signed-in cashier), ini files, string and signature helpers, ids, the goods file and the
// local network card's address.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net.NetworkInformation;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json;
using PosCommons.Database;
using PosCommons.Model.ProductModel;

namespace PosCommons.CommonMethod
{
    public class SystemCommon
    {
        /// <summary>The brand code of the store, set by the host at sign-in.</summary>
        public static string flCode;

        /// <summary>The value (REGEXP_STR) of the store parameter named name, or "" when there is none.</summary>
        public static string getStringSystemParam(string name)
        {
            List<SystemParam> list = new DataBase().getModelList<SystemParam>(
                "SELECT REGEXP_STR FROM SYSTEM_PARAM WHERE PARAM_NAME=@name", new Dictionary<string, object> { { "name", name } });
            return list.Count > 0 && list[0].REGEXP_STR != null ? list[0].REGEXP_STR : "";
        }
    }

    public class UtilValidate
    {
        public static bool isNotEmpty(object value)
        {
            return value != null && value != DBNull.Value && value.ToString().Length > 0;
        }
    }

    public class StringUtil
    {
        /// <summary>Seconds since 1970-01-01 UTC.</summary>
        public static string CreateTimeStamp()
        {
            return ((long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalSeconds).ToString();
        }

        /// <summary>HMAC-SHA1 of text under key, as upper-case hex.</summary>
        public static string HMACSHA1Text(string text, string key)
        {
            using (HMACSHA1 hmac = new HMACSHA1(Encoding.UTF8.GetBytes(key)))
                return Hex(hmac.ComputeHash(Encoding.UTF8.GetBytes(text))).ToUpperInvariant();
        }

        /// <summary>SHA-1 of text, as lower-case hex.</summary>
        public static string Sha1(string text, Encoding encoding)
        {
            using (SHA1 sha = SHA1.Create())
                return Hex(sha.ComputeHash(encoding.GetBytes(text)));
        }

        /// <summary>The parameters as key=value joined by &amp;, in ordinal key order.</summary>
        public static string SortStr(Dictionary<string, string> parameters)
        {
            return string.Join("&", parameters.OrderBy(p => p.Key, StringComparer.Ordinal).Select(p => p.Key + "=" + p.Value));
        }

        /// <summary>MD5 (upper-case hex) of the sorted parameters.</summary>
        public static string Sign(Dictionary<string, string> parameters)
        {
            using (MD5 md5 = MD5.Create())
                return Hex(md5.ComputeHash(Encoding.UTF8.GetBytes(SortStr(parameters)))).ToUpperInvariant();
        }

        public static string[] OrderAscii(string[] values)
        {
            return values.OrderBy(v => v, StringComparer.Ordinal).ToArray();
        }

        /// <summary>UTF-8 URL encoding.</summary>
        public static string HttpUrlEncode(string text)
        {
            return Uri.EscapeDataString(text ?? "");
        }

        private static string Hex(byte[] bytes)
        {
            return string.Concat(bytes.Select(b => b.ToString("x2")));
        }
    }

    public class NetworkAdapterHelper
    {
        /// <summary>The address of the first network card that is up, as 12 hex digits, or "".</summary>
        public static string getLocalMacAddr()
        {
            NetworkInterface nic = NetworkInterface.GetAllNetworkInterfaces().FirstOrDefault(n =>
                n.OperationalStatus == OperationalStatus.Up && n.NetworkInterfaceType != NetworkInterfaceType.Loopback);
            return nic == null ? "" : nic.GetPhysicalAddress().ToString();
        }
    }
}

namespace PosCommons.Model.UserModel
{
    /// <summary>The signed-in cashier and store, set by the host at sign-in.</summary>
    public class UserLoginModel
    {
        public static string USER_LOGIN_ID;
        public static string PARTY_ID;
        public static string PRODUCT_STORE_ID;
        public static string STORE_NAME;
        public static string GEO_ID;
        public static string SCALE_ID;
    }
}

namespace PosCommons.OperateIniFile
{
    /// <summary>Reads ini files (section, key = value lines).</summary>
    public class OperateIniFile
    {
        public static string ReadIniData(string section, string key, string noText, string iniFilePath)
        {
            if (!File.Exists(iniFilePath)) return noText;
            string current = null;
            foreach (string raw in File.ReadAllLines(iniFilePath))
            {
                string line = raw.Trim();
                if (line.StartsWith("[") && line.EndsWith("]"))
                    current = line.Substring(1, line.Length - 2).Trim();
                else if (string.Equals(current, section, StringComparison.OrdinalIgnoreCase) && line.Contains("="))
                {
                    int eq = line.IndexOf('=');
                    if (string.Equals(line.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                        return line.Substring(eq + 1).Trim();
                }
            }
            return noText;
        }
    }
}

namespace PosCommons.Module
{
    public class UtilCommons
    {
        /// <summary>A value of the program's pos.ini, or "".</summary>
        public static string iniReadValue(string section, string key)
        {
            return OperateIniFile.OperateIniFile.ReadIniData(section, key, "", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pos.ini"));
        }
    }
}

namespace PosCommons.Model
{
    /// <summary>The receipt printer settings, set by the host from its settings.</summary>
    public class isPrintParameter
    {
        public static string printPaperType;
        public static string scPrintId;
        public static string scPrintName;
    }
}

namespace PosCommons.UUID
{
    /// <summary>New ids for the documents of a sale.</summary>
    public class SetUpUUID
    {
        public static string getRandomUUID() { return Guid.NewGuid().ToString("N"); }
        public static string getPaymentUUID() { return "PAY" + Stamp(); }
        public static string getSaleOrderUUID() { return "SO" + Stamp(); }
        public static string getSaleDeliveryUUID() { return "SD" + Stamp(); }
        public static string getTransferUUID() { return "IT" + Stamp(); }
        public string getSaleReturnCode() { return "SR" + Stamp(); }
        public string getSaleReceiveCode() { return "RC" + Stamp(); }
        public static string getTakeNoUUID() { return DateTime.Now.ToString("HHmmss") + new Random().Next(100, 1000); }

        private static string Stamp()
        {
            return DateTime.Now.ToString("yyyyMMddHHmmssfff") + Guid.NewGuid().ToString("N").Substring(0, 6);
        }
    }
}

namespace PosCommons.OperateFile
{
    public class OperateTxtFile
    {
        /// <summary>Writes the goods of the sale to path as JSON, making its folder if needed.</summary>
        public static void WriteTxtData(List<SaleItem> items, string path)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            File.WriteAllText(path, JsonConvert.SerializeObject(items), Encoding.UTF8);
        }
    }
}
