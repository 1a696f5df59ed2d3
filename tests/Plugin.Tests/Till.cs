using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json.Linq;
using PosCommons.Database;
using PosHost;

namespace Plugin.Tests
{
    /// <summary>A fresh store database in a folder of its own with the cashier of pos.ini signed in, and the
    /// host's sale run on one UI thread.</summary>
    internal static class Till
    {
        /// <summary>The sale's lines: two milk teas and an egg waffle, 32.50.</summary>
        public const string Lines = "\"items\": [ { \"productId\": \"P001\", \"productName\": \"招牌奶茶\", \"saleNum\": 2, \"unitPrice\": 12.00 }, "
            + "{ \"productId\": \"P002\", \"productName\": \"鸡蛋仔\", \"saleNum\": 1, \"unitPrice\": 8.50 } ]";

        /// <summary>A bigger sale for the coupons: five milk teas and four egg waffles, 94.00.</summary>
        public const string BigSale = "{ \"mode\": \"payment1\", \"items\": [ { \"productId\": \"P001\", \"productName\": \"招牌奶茶\", \"saleNum\": 5, \"unitPrice\": 12.00 }, "
            + "{ \"productId\": \"P002\", \"productName\": \"鸡蛋仔\", \"saleNum\": 4, \"unitPrice\": 8.50 } ] }";

        public static void Open()
        {
            string dir = Path.Combine(Path.GetTempPath(), "pos-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "pos.ini"), Path.Combine(dir, "pos.ini"));
            Environment.CurrentDirectory = dir;
            Host.OpenStore();
            Host.SignIn();
            HostSale.LastOrderId = null;
        }

        /// <summary>Opens the host's sale (mode, member and lines as the JSON of stubs/PosHost/sale.json) with the cashier's steps.</summary>
        public static HostSale Sell(string json, Cashier cashier)
        {
            HostSale sale = HostSale.Parse(json);
            OnUi(cashier, sale.Pay);
            return sale;
        }

        /// <summary>Runs the host's step (a sale, a return) on one UI thread with the cashier's steps.</summary>
        public static void OnUi(Cashier cashier, Action run)
        {
            Exception error = null;
            Thread ui = new Thread(() =>
            {
                try { cashier.Start(); run(); }
                catch (Exception e) { error = e; }
                finally
                {
                    cashier.Stop();
                    // a step that failed leaves its windows open: none is left for the next test's cashier
                    foreach (Form window in Application.OpenForms.Cast<Form>().ToList())
                        window.Dispose();
                }
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            ui.Join();
            if (error != null) throw error;
        }

        /// <summary>The rows of a grid as the cashier sees them: "cell|cell" a row, rows joined by ";".</summary>
        public static string Shown(DataGridView grid) => string.Join(";", grid.Rows.Cast<DataGridViewRow>()
            .Select(r => string.Join("|", r.Cells.Cast<DataGridViewCell>().Select(c => c.FormattedValue))));

        /// <summary>The captions and amounts of a window that do not fit in their place (too low for their font, or below their container's edge).</summary>
        public static string[] Hidden(Control window) => window.Controls.Cast<Control>()
            .SelectMany(c => (c.Visible && c.Text != "" && (c is Label || c is Button)
                && (c.Height < c.Font.Height || c.Bottom > window.ClientSize.Height) ? new[] { c.Text } : new string[0]).Concat(Hidden(c))).ToArray();

        /// <summary>The address of the StoreServer that Serve started.</summary>
        public static string Address;

        /// <summary>Starts the StoreServer on a free loopback port and points the store's SYSTEM_PARAM rows and pos.ini at it.</summary>
        public static System.Diagnostics.Process Serve()
        {
            System.Net.Sockets.TcpListener free = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            free.Start();
            Address = "127.0.0.1:" + ((System.Net.IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            System.Diagnostics.Process server = Host.StartStoreServer(Address);
            new DataBase().update("UPDATE SYSTEM_PARAM SET PARAM_VALUE = REPLACE(PARAM_VALUE, '127.0.0.1:18080', '" + Address
                + "'), REGEXP_STR = REPLACE(REGEXP_STR, '127.0.0.1:18080', '" + Address + "')");
            File.WriteAllText("pos.ini", File.ReadAllText("pos.ini").Replace("127.0.0.1:18080", Address));
            return server;
        }

        /// <summary>Posts JSON to the StoreServer and reads its JSON answer.</summary>
        public static JObject Post(string path, string json) => JObject.Parse(PosCommons.NetWork.RestClient.post("http://" + Address + "/" + path, json));

        /// <summary>Posts a form to the StoreServer and reads its JSON answer.</summary>
        public static JObject Ask(string path, string form) => JObject.Parse(PosCommons.NetWork.RestClient.TradePostRequest("http://" + Address + "/" + path, form));

        /// <summary>What the member pay code (and its stored value) still holds on the StoreServer.</summary>
        public static decimal Balance(string payCode) => (decimal)Ask("payment/isPaymentCodeValid", "paymentCode=" + payCode)["result"]["totalAmount"];

        /// <summary>What the prepaid card 9000000001 holds on the StoreServer.</summary>
        public static decimal Card()
        {
            JToken card = Post("card/queryCardStatus", "{\"cardId\":\"9000000001\"}")["data"][0];
            return (decimal)card["cashAmount"] + (decimal)card["rebateAmount"];
        }

        /// <summary>The member 13800000001's coupons not used yet (for an order of 100.00, above their thresholds).</summary>
        public static string[] FreeCoupons() => Post("coupontoziyan/usableCouponList", "{\"phone\":\"13800000001\",\"productData\":[{\"actualAmount\":\"100\"}]}")["result"].Select(c => (string)c["couponCode"]).ToArray();

        /// <summary>The order's payment lines, as "method amount".</summary>
        public static string[] Pays(string orderId) => Rows("SELECT PAYMENT_METHOD_TYPE_ID, MAX_AMOUNT FROM PAYMENT WHERE ORDER_ID=@id ORDER BY PAYMENT_METHOD_TYPE_ID", orderId)
            .Rows.Cast<DataRow>().Select(r => r[0] + " " + Convert.ToDecimal(r[1]).ToString("0.##")).ToArray();

        public static DataTable Rows(string sql, string orderId)
        {
            return new DataBase().GetDataTable(sql, new Dictionary<string, object> { { "id", orderId } });
        }
    }
}
