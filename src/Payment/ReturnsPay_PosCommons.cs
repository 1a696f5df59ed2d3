/*
 * Handles the confirm button on the returns payment form. It calls confirmBtn_Click only when the
 * still-to-pay label reads zero and the payment totals agree; otherwise it shows a dialog and
 * returns, and exceptions are only logged.
 */
using System;
using System.Linq;

namespace payment
{

    public partial class ReturnsPay : PosCommons.Moudule.BaseForm
    {
        private void simpleButton_confirm_Click(object sender, EventArgs e)
        {
            try
            {
                if (Convert.ToDouble(label_stillPay.Text) == 0)
                {
                    // Only cash produces change, so the check below depends on whether payList
                    // holds any CASH entry.
                    var cashPayItem = payList.Where(w => w.payMethodTypeId == "CASH").ToList();
                    if (cashPayItem != null && cashPayItem.Count > 0)
                    {
                        {
                            // With cash, the grid's summed amount must equal label4 plus change;
                            // e.g. 100 paid against 95 needs change of 5. If any of these texts is
                            // empty, the check is skipped.
                            if (!string.IsNullOrEmpty(gridColumn3.SummaryText) && !string.IsNullOrEmpty(label4.Text)
                                 && !string.IsNullOrEmpty(label1_change.Text) && (Convert.ToDecimal(gridColumn3.SummaryText) != Convert.ToDecimal(label4.Text) + Convert.ToDecimal(label1_change.Text)))
                            {
                                PosCommons.UI.NewMessageDialog.showDialog("提示消息", "支付金额总计有误!");
                                return;
                            }
                        }
                    }
                    else
                    {
                        // Without cash there is no change, so this rejects only when the paid
                        // label is below label4.
                        if (!string.IsNullOrEmpty(gridColumn3.SummaryText) && !string.IsNullOrEmpty(label4.Text)
                            && !string.IsNullOrEmpty(label1_change.Text)
                            && Convert.ToDecimal(label_paid.Text.Trim()) < Convert.ToDecimal(label4.Text))
                        {
                            PosCommons.UI.NewMessageDialog.showDialog("提示消息", "支付金额总计有误!");
                            return;
                        }
                    }
                    // Passes null for sender and arguments once the checks pass.
                    confirmBtn_Click(null, null);
                }
                else
                {
                    // Logs the summed maxAmount of payList beside the label values.
                    logger.Error("金额不满足：" + payList.Sum(w => w.maxAmount).ToString() + "," + label4.Text + "," + label_stillPay.Text + "," + Convert.ToDouble(label_stillPay.Text));
                    PosCommons.UI.NewMessageDialog.showDialog("提示消息", "金额未满足!");
                    return;
                }
            }
            catch (Exception ex)
            {
                logger.Error("Pay simpleButton_confirm_Click:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException);
            }
        }
    }
}
