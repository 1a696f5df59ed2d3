// Stand-in for the POS host program: signs the cashier of pos.ini in, reads a sale (a JSON file:
// mode, member, lines and, optionally, the cashier's touches), calls Payment.Run as the host does and
// prints what the store database holds for the order.
//   xvfb-run -a mono PosHost.exe sale.json
// A return of a saved order (mode "returns" or "return" in the file, the order id after it):
//   xvfb-run -a mono PosHost.exe returns.json <order>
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
        /// <summary>For Paymentcrm, the sale's status: "2" for a takeaway order (the Pay window offers the takeaway platforms).</summary>
        public string saleStatus = "1";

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
                    "", new List<object>(), Convert.ToDecimal(total), "0", partyId, saleStatus, "", "");
            else
                run.showPayment(null, null, null);
        }
    }

    /// <summary>The host's return screen for an order that a sale saved: every line of it goes back, and the refund
    /// window opens through Payment.Run (mode "returns": ReturnsPay; "return": Pay in refund mode).</summary>
    public class HostReturn
    {
        public string orderId, partyId;
        /// <summary>Set by Return.dll: the return was saved (paymentToReturn) or the cashier went back (payToReturn).</summary>
        public bool saved, back;

        public HostReturn(string orderId)
        {
            this.orderId = orderId;
            partyId = new DataBase().GetDataRow("SELECT PARTY_ID FROM ORDER_HEADER WHERE ORDER_ID=@id",
                new Dictionary<string, object> { { "id", orderId } })?["PARTY_ID"].ToString() ?? "";
        }

        /// <summary>What Return.dll's getReturnGoodsParam hands over: the order's lines, the amount to refund.</summary>
        public PosCommons.Moudule.OutResReturn Goods()
        {
            DataTable dt = new DataBase().GetDataTable("SELECT * FROM ORDER_ITEM WHERE ORDER_ID=@id ORDER BY ORDER_ITEM_SEQ_ID",
                new Dictionary<string, object> { { "id", orderId } });
            var items = dt.Rows.Cast<DataRow>().Select(r => new PosCommons.Model.ReturnModel.ReturnItem
            {
                orderLineNo = r["ORDER_ITEM_SEQ_ID"].ToString(), productId = r["PRODUCT_ID"].ToString(), productName = r["PRODUCT_NAME"].ToString(),
                price = r["UNIT_PRICE"].ToString(), saleNum = r["QUANTITY"].ToString(), realPay = Convert.ToDecimal(r["SALE_AMOUNT"]).ToString("F2"),
                typeId = "FINISHED_GOOD", returnReason = "正常退货", memberPoint = "0", proTare = "0", unit = ""
            }).ToList();
            string total = items.Sum(i => Convert.ToDecimal(i.realPay)).ToString("F2");
            return new PosCommons.Moudule.OutResReturn
            {
                home = this, serialNum = orderId, shouldPay = total, realPay = total, returnReason = "正常退货", returnItemsOut = items
            };
        }

        /// <summary>Opens the refund window as Return.dll does and keeps the screen running until it closes.</summary>
        public void Refund(string mode)
        {
            Payment.Run run = new Payment.Run();
            PosCommons.Moudule.OutResReturn goods = Goods();
            if (mode == "returns")
                run.returnsToPayment(goods.realPay, "0.00", "0.00", "退 货", goods, true, "0", partyId);
            else
                run.returnToPayment(goods.realPay, "0.00", "0.00", "退 货", goods, true, "0", partyId);
            Form window = Application.OpenForms.Cast<Form>().LastOrDefault(f => f is payment.ReturnsPay || f is payment.Pay);
            if (window != null) Application.Run(window);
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
            // the receipt printer: 2 = the print template (PosPrintTemplate.dll writes it to receipts/)
            PosCommons.Model.isPrintParameter.printPaperType = OperateIniFile.ReadIniData("Print", "printPaperType", "", @".\pos.ini");
            PosCommons.Model.isPrintParameter.scPrintName = OperateIniFile.ReadIniData("Print", "scPrintName", "", @".\pos.ini");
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
            try { return sale.mode.StartsWith("return") && args.Length > 1 ? Return(sale.mode, args[1]) : Sell(sale); }
            finally { if (server != null) server.Kill(); }
        }

        /// <summary>Pays the sale and prints what it saved.</summary>
        public static int Sell(HostSale sale)
        {
            sale.Pay();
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

        /// <summary>Refunds the order that a sale saved (the id on the command line) and prints what the return wrote.</summary>
        public static int Return(string mode, string orderId)
        {
            HostReturn ret = new HostReturn(orderId);
            ret.Refund(mode);
            if (!ret.saved)
            {
                Console.WriteLine(ret.back ? "back to the return screen, nothing saved" : "no return saved");
                return 1;
            }
            foreach (var t in new[] { ("RETURN_ORDER_HEAD", "ORDER_ID"), ("ORDER_HEADER", "ORDER_ID") })
                Console.WriteLine(Rows(t.Item1, t.Item2, orderId));
            Console.WriteLine(string.Join(Environment.NewLine, new DataBase().GetDataTable("SELECT r.STYLE, r.AMOUNT, r.REFUND_STATUS FROM REFUND_ORDER r "
                + "JOIN RETURN_ORDER_HEAD h ON h.DOC_ID=r.DOC_ID WHERE h.ORDER_ID=@id", new Dictionary<string, object> { { "id", orderId } })
                .Rows.Cast<DataRow>().Select(r => "REFUND_ORDER: " + r[0] + " " + r[1] + " " + r[2])));
            return 0;
        }
    }
}
