/*
 * Opens the point-of-sale payment window for sales and returns. It copies amounts, promotion data
 * and member details, mostly passed as strings, into a new Pay or ReturnsPay form's labels and
 * fields, then shows the form. Each entry point builds its own form, fills it, and sets the
 * still-to-pay label to the payable amount minus the paid amount. The sale paths first delete any
 * goods request file at a fixed drive path, and two of them then write the sale items to a file of
 * the same name under the startup folder. Sale paths block on ShowDialog, while return paths call
 * showPayList and then Show, so they return at once.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.IO;
using PosCommons.CacheManager;
using PosCommons.OperateFile;

namespace Payment
{
    /// <summary>
    /// Holds no state apart from the logger, so each call works on its own freshly created form and
    /// instances can be reused freely.
    /// </summary>
    public class Run
    {
        private NLog.Logger logger = NLog.LogManager.GetCurrentClassLogger();

        /// <summary>
        /// 无会员
        /// </summary>
        /// <param name="payAmount">应付金额</param>
        /// <param name="changeAmount">找零</param>
        public void Payment1(string payAmount, string paidAmount, string changeAmount, string shouldPayAmount,
                            string originalAmount, string orderPromoId, string orderPromoName, string promoAmount, string discountAmount, object o,
                            string orderPromoIntegral, List<PosCommons.Model.ProductModel.SaleItem> saleItems)
        {
            // The four trailing nulls leave the form's pay type and the order, status, share and
            // balance arguments unset; only Paymentcrm and the return paths supply some of them.
            payment.Pay f = new payment.Pay(o, null, null, null, null, null);
            f.label4.Text = payAmount;
            f.label_paid.Text = paidAmount;
            f.label1_change.Text = changeAmount;
            f.shouldPayAmount = shouldPayAmount;
            f.orderOriginalAmount = originalAmount;
            f.orderPromoId = orderPromoId;
            f.orderPromoName = orderPromoName;
            f.promoAmount = promoAmount;
            f.discountAmount = discountAmount;
            f.label_stillPay.Text = (Convert.ToDouble(payAmount) - Convert.ToDouble(paidAmount)).ToString("F2");
            f.orderPromoIntegral = orderPromoIntegral;

            // Any file left at this fixed path is removed through fileFullPath before the new list
            // is written.
            string goodsRequestFilePath = "D:\\BridaVik\\DLLS\\goodsRequest.txt";
            fileFullPath(goodsRequestFilePath);
            // The sale items are written to a path built from Application.StartupPath, which is
            // not the path deleted above unless the application runs from that folder.
            string goodsFilePath = Application.StartupPath + "\\DLLS\\goodsRequest.txt";
            OperateTxtFile.WriteTxtData(saleItems, goodsFilePath);
            // TopMost is false, so the dialog can be covered by other top-most windows; ShowDialog
            // then blocks this method until the form closes.
            f.TopLevel = true;
            f.TopMost = false;
            f.ShowDialog();
        }//End 无会员


        /// <summary>
        /// 有会员
        /// </summary>
        /// <param name="payAmount">应付金额</param>
        /// <param name="changeAmount">找零</param>
        public void Payment(string payAmount, string paidAmount, string changeAmount, string shouldPayAmount,
                            string originalAmount, string orderPromoId, string orderPromoName, string promoAmount, string discountAmount, 
                            object o, string orderPromoIntegral, List<PosCommons.Model.ProductModel.SaleItem> saleItems, string partyId,
                            List<Object> listPromoMoney, string sumMoney, string promoRebateStr)
        {
            // Same setup as Payment1, plus the member and rebate fields set further down.
            payment.Pay f = new payment.Pay(o, null, null, null, null, null);
            f.label4.Text = payAmount;
            f.label_paid.Text = paidAmount;
            f.label1_change.Text = changeAmount;
            f.shouldPayAmount = shouldPayAmount;
            f.orderOriginalAmount = originalAmount;
            f.orderPromoId = orderPromoId;
            f.orderPromoName = orderPromoName;
            f.promoAmount = promoAmount;
            f.discountAmount = discountAmount;
            // Same derivation as in Payment1: payable minus paid, rounded to two decimals for
            // display.
            f.label_stillPay.Text = (Convert.ToDouble(payAmount) - Convert.ToDouble(paidAmount)).ToString("F2");
            f.orderPromoIntegral = orderPromoIntegral;
            f.partyId = partyId;
            f.listPromoMoney = listPromoMoney;
            // TryParse returns false on empty, null or badly formatted text, leaving
            // parsedSumMoney at 0, so a bad total reaches the form as 0 instead of throwing.
            decimal parsedSumMoney;
            decimal.TryParse(sumMoney, out parsedSumMoney);
            f.sumMoney = parsedSumMoney;
            f.promoRebateStr = promoRebateStr;
            string goodsRequestFilePath = "D:\\BridaVik\\DLLS\\goodsRequest.txt";
            fileFullPath(goodsRequestFilePath);
            string goodsFilePath = Application.StartupPath + "\\DLLS\\goodsRequest.txt";
            OperateTxtFile.WriteTxtData(saleItems,goodsFilePath);
            f.TopLevel = true;
            f.TopMost = false;
            f.ShowDialog();
        }//End 有会员

        /// <summary>
        /// 有会员及金服参数
        /// </summary>
        /// <param name="payAmount">应付金额</param>
        /// <param name="changeAmount">找零</param>
        public void Paymentcrm(string payAmount, string paidAmount, string changeAmount, string pasueInDate, string shouldPayAmount,
                            string originalAmount, string orderPromoId, string orderPromoName, string promoAmount, string discountAmount,
                            object o, string orderPromoIntegral, List<PosCommons.Model.ProductModel.SaleItem> saleItems, string partyId,
                            string ftoken, string barCode, string NFCBarCode, string assetId, string isHy, string memberLeftMoney, string isShare, Dictionary<string, string> perOrderDic, 
                            string saleOrderIdJK, List<Object> listPromoMoney, decimal sumMoney, string promoRebateStr, string customerId, string saleStatus,
                            string otherPromoShare, string lblmemberLeftMoney)
        {
            // This path passes the sale order id, sale status, other-promotion share and member
            // balance label into the constructor rather than setting them afterwards.
            payment.Pay f = new payment.Pay(o, null, saleOrderIdJK, saleStatus, otherPromoShare, lblmemberLeftMoney);
            f.label4.Text = payAmount;
            f.label_paid.Text = paidAmount;
            f.label1_change.Text = changeAmount;
            f.shouldPayAmount = shouldPayAmount;
            f.orderOriginalAmount = originalAmount;
            f.orderPromoId = orderPromoId;
            f.orderPromoName = orderPromoName;
            f.pasueInDate = pasueInDate;
            f.promoAmount = promoAmount;
            f.discountAmount = discountAmount;
            // Uses the raw arguments rather than the label text; both hold the same values at this
            // point.
            f.label_stillPay.Text = (Convert.ToDouble(payAmount) - Convert.ToDouble(paidAmount)).ToString("F2");
            f.orderPromoIntegral = orderPromoIntegral;
            f.partyId = partyId;
            f.ftoken = ftoken;
            f.barCode = barCode;
            f.NFCBarCode = NFCBarCode;
            f.assetId = assetId;
            f.customerId = customerId;
            f.isHy = isHy;
            f.isShare = isShare;
            f.memberLeftMoney = memberLeftMoney;
            // The dictionary is handed over by reference, so later changes by either side are
            // visible to both.
            f.preOrderDic = perOrderDic;
            f.listPromoMoney = listPromoMoney;
            // sumMoney arrives already as a decimal here, so no parsing step is needed.
            f.sumMoney = sumMoney;
            f.promoRebateStr = promoRebateStr;
            // Only the delete step runs here; no goods file is written before the dialog opens.
            string goodsRequestFilePath = "D:\\BridaVik\\DLLS\\goodsRequest.txt";
            fileFullPath(goodsRequestFilePath);
            f.TopLevel = true;
            f.TopMost = false;
            f.ShowDialog();
        }//End 有会员及金服参数
        /// <summary>
        /// Removes the given path if File.Exists reports it; nothing happens when it does not
        /// exist.
        /// </summary>
        public void fileFullPath(string fileFullPath)
        {
            // File.Exists returns true only for files, so the attribute test below runs only for
            // existing files.
            if (File.Exists(fileFullPath))
            {
                //根据路径获取文件信息
                FileAttributes attr = File.GetAttributes(fileFullPath);
                //判断fileFullPath是不是一个路径
                if (attr == FileAttributes.Directory)
                {
                    //删除该路径的文件
                    Directory.Delete(fileFullPath, true);
                }
                else
                { 
                    //删除文件
                    File.Delete(fileFullPath);
                }
                // Runs after the branch has already removed the path; File.Delete does not throw
                // when the file is already gone.
                File.Delete(fileFullPath);  
            }
        }


        /// <summary>
        /// 退货支付
        /// </summary>
        /// <param name="payAmount">退货金额</param>
        /// <param name="paidAmount">已退金额</param>
        /// <param name="payType">支付类型</param>
        /// <param name="o">对象</param>
        /// <param name="isReturnAllPoints">是否退回所有的积分</param>
        /// <param name="returnPoints">退回的积分数</param>
        /// <param name="partyId">退回的会员</param>
        public void returnToPayment(string payAmount, string paidAmount, string changeAmount, string payType, object o,
                                     bool isReturnAllPoints, string returnPoints, string partyId)
        {
            // payType is passed to the constructor, so the form is created in the mode chosen by
            // the caller.
            payment.Pay f = new payment.Pay(o, payType,null, null, null, null);
            f.label4.Text = payAmount;
            f.label_paid.Text = paidAmount;
            f.label1_change.Text = changeAmount;
            // Reads the values back from the labels just set, so the result is the same as
            // computing from the arguments; "50" and "20" give "30.00".
            f.label_stillPay.Text = (Convert.ToDouble(f.label4.Text) - Convert.ToDouble(f.label_paid.Text)).ToString("F2");
            f.isReturnAllPoints = isReturnAllPoints;
            f.returnPoints = returnPoints;
            f.returnPartyId = partyId;
            f.TopLevel = true;
            f.TopMost = false;
            // showPayList runs before Show, so the form's list is filled by the time the window
            // appears.
            f.showPayList();
            // Show is non-blocking, so this method returns while the return window is still open
            // and the caller cannot read its outcome here.
            f.Show();
        }

        /// <summary>
        /// 其他退货支付
        /// </summary>
        /// <param name="payAmount">退货金额</param>
        /// <param name="paidAmount">已退金额</param>
        /// <param name="payType">支付类型</param>
        /// <param name="o">对象</param>
        /// <param name="isReturnAllPoints">是否退回所有的积分</param>
        /// <param name="returnPoints">退回的积分数</param>
        /// <param name="partyId">退回的会员</param>
        public void returnsToPayment(string payAmount, string paidAmount, string changeAmount, string payType, object o,
                                     bool isReturnAllPoints, string returnPoints, string partyId)
        {
            // Same setup as returnToPayment, but it opens a ReturnsPay form.
            payment.ReturnsPay f = new payment.ReturnsPay(o, payType, null, null, null, null);
            f.label4.Text = payAmount;
            f.label_paid.Text = paidAmount;
            f.label1_change.Text = changeAmount;
            f.label_stillPay.Text = (Convert.ToDouble(f.label4.Text) - Convert.ToDouble(f.label_paid.Text)).ToString("F2");
            f.isReturnAllPoints = isReturnAllPoints;
            f.returnPoints = returnPoints;
            f.returnPartyId = partyId;
            f.TopLevel = true;
            f.TopMost = false;
            // As in returnToPayment, the list is filled first and Show returns without waiting for
            // the window to close.
            f.showPayList();
            f.Show();
        }

        /// <summary>
        /// Opens an empty Pay form built with the parameterless constructor, with none of the
        /// amount fields filled.
        /// </summary>
        public bool showPayment(object o1, object o2, object o3)
        {
            payment.Pay f = new payment.Pay();
            f.TopLevel = true;
            f.TopMost = false;
            f.ShowDialog();
            // Returns true after the dialog closes, whatever the user did in it.
            return true;
        }
    }
}
