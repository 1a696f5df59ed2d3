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
                finally { cashier.Stop(); }
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            ui.Join();
            if (error != null) throw error;
        }

        /// <summary>Starts the StoreServer on a free loopback port and points the store's SYSTEM_PARAM rows and pos.ini at it.</summary>
        public static System.Diagnostics.Process Serve(out string address)
        {
            System.Net.Sockets.TcpListener free = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            free.Start();
            address = "127.0.0.1:" + ((System.Net.IPEndPoint)free.LocalEndpoint).Port;
            free.Stop();
            System.Diagnostics.Process server = Host.StartStoreServer(address);
            new DataBase().update("UPDATE SYSTEM_PARAM SET PARAM_VALUE = REPLACE(PARAM_VALUE, '127.0.0.1:18080', '" + address
                + "'), REGEXP_STR = REPLACE(REGEXP_STR, '127.0.0.1:18080', '" + address + "')");
            File.WriteAllText("pos.ini", File.ReadAllText("pos.ini").Replace("127.0.0.1:18080", address));
            return server;
        }

        public static DataTable Rows(string sql, string orderId)
        {
            return new DataBase().GetDataTable(sql, new Dictionary<string, object> { { "id", orderId } });
        }
    }
}
