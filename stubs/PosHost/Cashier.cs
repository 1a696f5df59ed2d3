// Stand-in for the cashier's touches under Xvfb: presses the Pay (or ReturnsPay) window's buttons by caption in the
// order given (a grid's row button: its caption, then the row's method or index), types the amount into the PayMethod keypad window that a payment-method button opens
// and presses its OK; the host's dialogs are answered at once (Answer) and their messages kept.
// The windows a step opens after that (scan, coupon code, card password, split) get the step's
// further values typed in, one each, and their OK pressed; one left open with no value is closed.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using payment;
using PosCommons.UI;

namespace PosHost
{
    public class Cashier
    {
        private readonly Queue<Action<Form>> steps = new Queue<Action<Form>>();
        // two timers: a tick does not come again while its own handler waits in a modal window
        private readonly Timer timer = new Timer { Interval = 150 }, keypadTimer = new Timer { Interval = 100 }, dialogTimer = new Timer { Interval = 120 },
            noticeTimer = new Timer { Interval = 100 };
        private readonly Queue<string> codes = new Queue<string>();
        private string amount;
        private bool busy;
        private int idle;
        private bool seen;

        /// <summary>The answer to every dialog; the messages shown, in order.</summary>
        public DialogResult Answer = DialogResult.OK;
        public List<string> Messages = new List<string>();
        /// <summary>The texts of the notices (tips, countdown dialogs) that were closed.</summary>
        public List<string> Notices = new List<string>();

        /// <summary>Each step: a button caption of the Pay window, and the amount to type in the window it opens
        /// (for 清除单行: the row to select first).</summary>
        public Cashier(IEnumerable<string[]> steps)
        {
            foreach (string[] step in steps) this.steps.Enqueue(window => Press(window, step));
            // ["*", value...]: the values for the windows that open with the Pay window (member coupons, points)
            foreach (string[] step in steps.Where(s => s[0] == "*")) foreach (string code in step.Skip(1)) codes.Enqueue(code);
            timer.Tick += Tick;
            keypadTimer.Tick += KeypadTick;
            dialogTimer.Tick += DialogTick;
            noticeTimer.Tick += NoticeTick;
        }

        /// <summary>Adds a step that works on the Pay window.</summary>
        public Cashier Then(Action<Pay> step)
        {
            steps.Enqueue(f => step((Pay)f));
            return this;
        }

        /// <summary>Adds a step that works on the ReturnsPay window.</summary>
        public Cashier OnReturns(Action<ReturnsPay> step)
        {
            steps.Enqueue(f => step((ReturnsPay)f));
            return this;
        }

        public void Stop()
        {
            timer.Stop();
            keypadTimer.Stop();
            dialogTimer.Stop();
            noticeTimer.Stop();
        }

        public void Start()
        {
            NewMessageDialog.Answer = (title, message) =>
            {
                Messages.Add(message);
                Console.WriteLine("[dialog] " + title + ": " + message);
                return Answer;
            };
            timer.Start();
            keypadTimer.Start();
            dialogTimer.Start();
            noticeTimer.Start();
        }

        private static IEnumerable<Control> All(Control parent)
        {
            return parent.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        private static void Click(Control button)
        {
            typeof(Control).GetMethod("OnClick", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(button, new object[] { EventArgs.Empty });
        }

        private void KeypadTick(object sender, EventArgs e)
        {
            PayMethod keypad = Application.OpenForms.OfType<PayMethod>().LastOrDefault();
            if (keypad == null) return;
            // the card panel (prepaid card, pay code) takes the card number instead of an amount
            if (!string.IsNullOrEmpty(amount)) (keypad.panel2.Visible ? keypad.textEdit_cardId : keypad.textBox_payAmount).Text = amount;
            amount = null;
            keypad.simpleButtonOK_Click(null, null);
            if (!keypad.IsDisposed && keypad.Visible) keypad.Close();
        }

        private static readonly string[] CodeBoxes = { "textBox_payCode", "textBox_MemberPayCode", "textEdit_couponCode", "textEdit_couponNum", "textEditTake", "textEdit1_payAmount" };
        private static readonly Type[] Dialogs = { typeof(payment.Payment), typeof(CheckCouponCode), typeof(JHCheckCouponCode), typeof(CouponNumber),
            typeof(MiyaCoupon), typeof(PayTakeOut), typeof(CyneNo), typeof(GuestCard), typeof(CRMCouponWin), typeof(PartyIntegral) };
        private Form lastDialog;

        /// <summary>Reads the notices and closes them.</summary>
        private void NoticeTick(object sender, EventArgs e)
        {
            foreach (CountdownForm notice in Application.OpenForms.OfType<CountdownForm>().Where(f => !f.InvokeRequired).ToList())
            {
                Notices.Add(notice.message.Text);
                Console.WriteLine("[notice] " + notice.message.Text);
                notice.Close();
            }
        }

        /// <summary>Types the next value into a code window and presses its OK.</summary>
        private void DialogTick(object sender, EventArgs e)
        {
            // the mobile-pay log window: its lines are read, then it is closed
            foreach (LogForm log in Application.OpenForms.OfType<LogForm>().Where(f => f.Visible && f.textBox1.Text != "").ToList())
            {
                Notices.Add(log.textBox1.Text);
                Console.WriteLine("[log] " + log.textBox1.Text);
                log.Close();
            }
            Form dialog = Application.OpenForms.Cast<Form>().LastOrDefault(f => Dialogs.Contains(f.GetType()) && f.Visible);
            if (dialog == null) return;
            if (codes.Count == 0 && dialog == lastDialog) { Console.WriteLine("[cashier] closed " + dialog.Text); dialog.Close(); return; }
            lastDialog = dialog;
            // a value that is a button's caption (not a keypad's digits) presses it (after this tick, so a window it opens gets its values too)
            Control named = codes.Count > 0 && !codes.Peek().All(char.IsDigit) ? All(dialog).FirstOrDefault(c => c is Button && c.Text == codes.Peek()) : null;
            if (named != null) { codes.Dequeue(); dialog.BeginInvoke((Action)(() => Click(named))); return; }
            Control box = CodeBoxes.Select(n => dialog.GetType().GetField(n)?.GetValue(dialog) as Control).FirstOrDefault(c => c != null && c.Visible)
                ?? All(dialog).OfType<TextBox>().FirstOrDefault();
            if (box != null && codes.Count > 0) box.Text = codes.Dequeue();
            MethodInfo ok = dialog.GetType().GetMethod("Confirm", Type.EmptyTypes)
                ?? dialog.GetType().GetMethod("simpleButtonOK_Click", BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public);
            if (ok != null) ok.Invoke(dialog, ok.GetParameters().Length == 0 ? null : new object[] { null, EventArgs.Empty });
            else Click(All(dialog).First(c => c is Button && c.Text == "确定"));
        }

        private void Tick(object sender, EventArgs e)
        {
            // a window the step opened (some modeless, as CyneNo for the pay code) is finished first
            if (Application.OpenForms.Cast<Form>().Any(f => f is PayMethod || Dialogs.Contains(f.GetType()))) return;
            Form pay = (Form)Application.OpenForms.OfType<Pay>().LastOrDefault() ?? Application.OpenForms.OfType<ReturnsPay>().LastOrDefault(f => f.Visible);
            if (pay == null) { if (seen) Stop(); return; }
            seen = true;
            if (busy) return;
            if (steps.Count == 0)
            {
                // nothing left to touch: a window still open after a few seconds is closed, so a run never hangs
                if (++idle > 20) { Stop(); Console.WriteLine("[cashier] window left open, closed"); pay.Close(); }
                return;
            }
            busy = true;
            try { steps.Dequeue()(pay); }
            finally { busy = false; }
        }

        public void Press(Form pay, string[] step)
        {
            if (step[0] == "*") return;
            Control button = All(pay).FirstOrDefault(c => c.Text == step[0] && c is Button);
            var cell = All(pay).OfType<DevExpress.XtraGrid.GridControl>().SelectMany(g => g.Columns.Cast<DataGridViewColumn>().Select(c => (g, c.Tag)))
                .FirstOrDefault(t => t.Tag is Tuple<DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit, DevExpress.XtraEditors.Controls.EditorButton> b && b.Item2.Caption == step[0]);
            if (button == null && cell.g == null) { Console.WriteLine("[cashier] no button " + step[0]); return; }
            Console.WriteLine("[cashier] " + string.Join(" ", step));
            if (step[0] == "清除单行") ((Pay)pay).gridView1.FocusedRowHandle = int.Parse(step[1]);
            else amount = step.Length > (button == null ? 2 : 1) ? step[button == null ? 2 : 1] : null;
            codes.Clear();
            foreach (string code in step.Skip(button == null ? 3 : 2)) codes.Enqueue(code);
            if (button != null) { Click(button); return; }
            // a row button of a grid: the row whose method (or index) is the step's second value
            var view = cell.g.MainView;
            int row = Enumerable.Range(0, view.RowCount).FirstOrDefault(r => new[] { "paymentMethodTypeId", "payMethodTypeId" }
                .Any(f => Convert.ToString(view.GetRowCellValue(r, f)) == step[1]) || r.ToString() == step[1]);
            view.FocusedRowHandle = row;
            var pressed = (Tuple<DevExpress.XtraEditors.Repository.RepositoryItemButtonEdit, DevExpress.XtraEditors.Controls.EditorButton>)cell.Tag;
            pressed.Item1.PerformClick(cell.g, pressed.Item2);
        }
    }
}
