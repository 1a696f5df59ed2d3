// Stand-in for the POS host program: signs the cashier of pos.ini in, reads a sale (a JSON file:
// mode, member, lines and, optionally, the cashier's touches), calls Payment.Run as the host does and
// prints what the store database holds for the order.
//   xvfb-run -a mono PosHost.exe sale.json
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Windows.Forms;
using Newtonsoft.Json;
using PosCommons.Database;
using PosCommons.Model.ProductModel;
using PosCommons.Model.UserModel;
using PosCommons.OperateIniFile;

namespace PosHost
{
    /// <summary>The host's sale as the JSON file gives it.</summary>
    public class HostSale
    {
        public static string LastOrderId;

        public string mode = "payment1";
        public string partyId = "";
        public List<SaleItem> items = new List<SaleItem>();
        public List<string[]> cashier;
        /// <summary>For Paymentcrm, a reservation: pick-up name (qhr), phone (lxdh), date (qhrq); empty for none.</summary>
        public Dictionary<string, string> reservation = new Dictionary<string, string>();
        public bool returned;
        /// <summary>The member's points and their rate (Sale.dll hands them on), and for Paymentcrm the balance and the coupon lookup flag ("yes").</summary>
        public string partyIntegral = "0", integralConsumePercent = "0", memberLeftMoney = "0", isShare = "";

        public string Total => items.Sum(i => i.shouldPay).ToString("F2");

        public static HostSale Load(string path)
        {
            return Parse(File.ReadAllText(path));
        }

        public static HostSale Parse(string json)
        {
            HostSale sale = JsonConvert.DeserializeObject<HostSale>(json);
            int line = 1;
            foreach (SaleItem item in sale.items)
            {
                item.saleItemIndex = (line++).ToString();
                item.saleAmount = item.shouldPay = item.realPay = item.saleNum * item.unitPrice;
                item.discountAmount = "0";
                item.isMain = "Y";
                item.isGift = "N";
                item.proTare = "0";
                item.promoPlanId = item.promoPlanId ?? "";
                item.itemPromoIntegral = "0";
                item.promoSharing = item.promoSharing ?? "N";
                item.promoPlan = item.promoPlan ?? "";
                item.productTypeId = item.productTypeId ?? "FINISHED_GOOD";
            }
            return sale;
        }

        /// <summary>Opens the Pay window through Payment.Run as the host's sale screen does.</summary>
        public void Pay()
        {
            Payment.Run run = new Payment.Run();
            string total = Total;
            if (mode == "payment1")
                run.Payment1(total, "0.00", "0.00", total, total, "", "", "0.00", "0.00", this, "0", items);
            else if (mode == "payment")
                run.Payment(total, "0.00", "0.00", total, total, "", "", "0.00", "0.00", this, "0", items, partyId,
                    new List<object>(), total, "0");
            else if (mode == "paymentcrm")
                run.Paymentcrm(total, "0.00", "0.00", "", total, total, "", "", "0.00", "0.00", this, "0", items, partyId,
                    "", partyId, "", "", "Y", memberLeftMoney, isShare, reservation,
                    "", new List<object>(), Convert.ToDecimal(total), "0", partyId, "1", "", "");
            else
                run.showPayment(null, null, null);
        }
    }

    public static class Host
    {
        /// <summary>The store database of pos.ini, made from store.sql and the StoreServer's SYSTEM_PARAM rows when it is not there yet.</summary>
        public static void OpenStore()
        {
            string file = OperateIniFile.ReadIniData("DataBase", "connectionString", "", @".\pos.ini").Split('=').Last().Trim();
            if (File.Exists(file)) return;
            DataBase db = new DataBase();
            foreach (string script in new[] { "store.sql", "seed-system-param.sql" })
                db.update(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script)));
            db.Close();
        }

        /// <summary>Signs in the cashier and store of pos.ini.</summary>
        public static void SignIn()
        {
            UserLoginModel.USER_LOGIN_ID = OperateIniFile.ReadIniData("Login", "userLoginId", "", @".\pos.ini");
            UserLoginModel.PARTY_ID = OperateIniFile.ReadIniData("Login", "partyId", "", @".\pos.ini");
            UserLoginModel.PRODUCT_STORE_ID = OperateIniFile.ReadIniData("Login", "productStoreId", "", @".\pos.ini");
            UserLoginModel.STORE_NAME = OperateIniFile.ReadIniData("Login", "storeName", "", @".\pos.ini");
            UserLoginModel.GEO_ID = OperateIniFile.ReadIniData("Login", "geoId", "", @".\pos.ini");
        }

        /// <summary>The rows of one table that belong to the order, as text.</summary>
        public static string Rows(string table, string keyColumn, string orderId)
        {
            DataTable dt = new DataBase().GetDataTable("SELECT * FROM " + table + " WHERE " + keyColumn + "=@id",
                new Dictionary<string, object> { { "id", orderId } });
            return string.Join(Environment.NewLine, dt.Rows.Cast<DataRow>().Select(r => table + ": " + string.Join(", ",
                dt.Columns.Cast<DataColumn>().Where(c => !r.IsNull(c) && r[c].ToString() != "").Select(c => c.ColumnName + "=" + r[c]))));
        }

        /// <summary>Starts the StoreServer stand-in (stubs/StoreServer, built beside this program's tree) on the
        /// address, and waits until it answers; null when a server already answers there.</summary>
        public static System.Diagnostics.Process StartStoreServer(string address)
        {
            string host = address.Split(':')[0];
            int port = int.Parse(address.Split(':')[1]);
            if (Answers(host, port)) return null;
            string dll = null;
            for (DirectoryInfo dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null && dll == null; dir = dir.Parent)
                dll = new[] { "stubs", "" }.Select(s => Path.Combine(dir.FullName, s, "StoreServer", "bin", "Debug", "net10.0", "StoreServer.dll")).FirstOrDefault(File.Exists);
            if (dll == null) throw new FileNotFoundException("StoreServer.dll is not built (dotnet build Payment.sln)");
            var process = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("dotnet", "\"" + dll + "\" " + address)
                { UseShellExecute = false, RedirectStandardOutput = true });
            // ready when it says so (a connection while HttpListener starts can bring it down)
            var listening = new System.Threading.ManualResetEvent(false);
            process.OutputDataReceived += (s, e) =>
            {
                if (e.Data == null) return;
                if (e.Data.StartsWith("StoreServer listening")) listening.Set();
                System.Diagnostics.Trace.WriteLine("[StoreServer] " + e.Data);
            };
            process.BeginOutputReadLine();
            listening.WaitOne(10000);
            return process;
        }

        private static bool Answers(string host, int port)
        {
            try { using (new TcpClient(host, port)) return true; }
            catch (SocketException) { return false; }
        }

        [STAThread]
        public static int Main(string[] args)
        {
            HostSale sale = HostSale.Load(Path.GetFullPath(args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "sale.json")));
            Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory;
            OpenStore();
            SignIn();
            Application.EnableVisualStyles();
            if (sale.cashier != null) new Cashier(sale.cashier).Start();
            // the store's back-end services (SYSTEM_PARAM and pos.ini point at this address)
            System.Diagnostics.Process server = StartStoreServer("127.0.0.1:18080");
            try { sale.Pay(); }
            finally { if (server != null) server.Kill(); }
            if (HostSale.LastOrderId == null)
            {
                Console.WriteLine(sale.returned ? "back to the sale, nothing saved" : "no order saved");
                return 1;
            }
            Console.WriteLine("order " + HostSale.LastOrderId);
            foreach (var t in new[] { ("ORDER_HEADER", "ORDER_ID"), ("ORDER_ITEM", "ORDER_ID"), ("ORDER_DISCOUNT", "DOC_ID"), ("PAYMENT", "ORDER_ID") })
                Console.WriteLine(Rows(t.Item1, t.Item2, HostSale.LastOrderId));
            return 0;
        }
    }
}
