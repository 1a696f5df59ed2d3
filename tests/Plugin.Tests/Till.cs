using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Threading;
using PosCommons.Database;
using PosHost;

namespace Plugin.Tests
{
    /// <summary>A fresh store database in a folder of its own with the cashier of pos.ini signed in, and the
    /// host's sale run on one UI thread.</summary>
    internal static class Till
    {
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
            Exception error = null;
            Thread ui = new Thread(() =>
            {
                try { cashier.Start(); sale.Pay(); }
                catch (Exception e) { error = e; }
                finally { cashier.Stop(); }
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            ui.Join();
            if (error != null) throw error;
            return sale;
        }

        public static DataTable Rows(string sql, string orderId)
        {
            return new DataBase().GetDataTable(sql, new Dictionary<string, object> { { "id", orderId } });
        }
    }
}
