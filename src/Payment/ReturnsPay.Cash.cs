/*
 * Looks up the CASH row of PAYMENT_METHOD_TYPE and uses it to fill a payment dialog for a return.
 * The dialog gets this form's outstanding amount as its remaining figure and default entry, then
 * opens modally.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using PosCommons;
using PosCommons.Moudule;
using POS;
using PosCommons.Printer;
using Newtonsoft.Json;
using PosCommons.Model.ProductModel;
using PosCommons.AccessController;
using PosClient.resource;
using PosCommons.Utils;
using PosCommons.Database;
using PosCommons.Model.CommonModel;

namespace payment
{
    public partial class ReturnsPay : BaseForm
    {
        private void useCash(ref PayMethod payMethod)
        {
            Dictionary<string, object> parameters = new Dictionary<string, object>();
            string sql = "SELECT * FROM PAYMENT_METHOD_TYPE WHERE PAYMENT_METHOD_TYPE_ID='CASH'";
            List<PayMethods> payMethodList = this.db.getModelList<PayMethods>(sql, parameters);
            // With no CASH row, temp is null and nothing is filled or shown.
            PayMethods temp = payMethodList.FirstOrDefault<PayMethods>();
            if (temp != null)
            {
                payMethod.labelText_payMethod.Text = temp.description;
                payMethod.otherName = temp.otherName;

                payMethod.labelText_stillPay.Text = payMethod.stillPay = label_stillPay.Text;
                payMethod.textBox_payAmount.Text = payMethod.labelText_stillPay.Text;
                payMethod.payMethodTypeId = temp.paymentMethodTypeId;
                payMethod.label9.Text = temp.mnemonicCode;

                // Modal call, so useCash returns only after the dialog closes.
                payMethod.ShowDialog();
            }

        }
        //积分设置信息
        public class IntegralConsumeInfo
        {
            public String status { get; set; } //返廻状态
            public string message { get; set; }//返回消息
        }
    }
}
