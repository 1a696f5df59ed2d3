// Stand-in for the POS host's PosCommons.Moudule: the base forms of its windows, the answers that
// its Sale and Return modules hand to the payment window, and DllInvoke, which calls a host module.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using PosCommons.Model.ProductModel;
using PosCommons.Model.ReturnModel;

namespace PosCommons.Moudule
{
    /// <summary>Base of the host's dialog windows.</summary>
    public class BaseForm : Form
    {
    }

    /// <summary>The host's main window.</summary>
    public class BaseMainForm : Form
    {
    }

    /// <summary>What Sale.dll's SalePanel hands back: the sale's lines, member and amounts.</summary>
    public class OutRes
    {
        public List<SaleItem> saleItemsOut { get; set; }
        public string partyId { get; set; }
        public string partyIntegral { get; set; }
        public string integralConsumePercent { get; set; }
        public string shouldPay { get; set; }
        public string realPay { get; set; }
        public string malingAmount { get; set; }
        public string isPeeling { get; set; }
    }

    /// <summary>What Return.dll's getReturnGoodsParam hands back: the lines to refund and the return window.</summary>
    public class OutResReturn
    {
        public object home { get; set; }
        public string serialNum { get; set; }
        public string shouldPay { get; set; }
        public string realPay { get; set; }
        public string returnReason { get; set; }
        public List<ReturnItem> returnItemsOut { get; set; }
    }
}

namespace PosCommons.Moudule.DLL
{
    /// <summary>Calls a method of a host module (Sale.dll, Return.dll, PosPrintTemplate.dll) found beside the program;
    /// without that file, the loaded assembly that holds typeName answers (the stand-in host, stubs/PosHost).</summary>
    public static class DllInvoke
    {
        /// <summary>Loads dllName from the program's folder, makes typeName and calls methodName with args.</summary>
        public static void Invoke(string dllName, string typeName, string methodName, object[] args, out object result)
        {
            string path = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, dllName);
            Type type = File.Exists(path) ? Assembly.LoadFrom(path).GetType(typeName, true)
                : AppDomain.CurrentDomain.GetAssemblies().Select(a => a.GetType(typeName)).FirstOrDefault(t => t != null)
                  ?? throw new TypeLoadException(typeName + " (" + dllName + ") is not loaded");
            object target = Activator.CreateInstance(type);
            result = type.GetMethod(methodName).Invoke(target, args);
        }
    }
}
