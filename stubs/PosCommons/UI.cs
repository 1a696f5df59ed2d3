// Stand-in for the POS host's PosCommons.UI: its message dialogs, its touch buttons (built on the
// DevExpress SimpleButton stand-in) and the panel that lays out the payment-method buttons.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.Model.ProductModel;

namespace PosCommons.UI
{
    /// <summary>The host's message box: a title, a text and one or two buttons.</summary>
    public class NewMessageDialog
    {
        public enum MessageDialogStyle
        {
            Default, Affirm, AffirmCancel, Error, Information, NO, OK, Ok, OKCancel, OneButton, Oneselft,
            TwoButton, WARNING, Warning, YES, YES_OR_NO, YesNo, 只包含关闭按钮
        }

        /// <summary>When a test or the host's scripted cashier sets it, each dialog of this file is answered by it
        /// (title, message) at once instead of being shown.</summary>
        public static Func<string, string, DialogResult> Answer;

        public static DialogResult showDialog(string title, string message)
        {
            return showDialog(title, MessageDialogStyle.OneButton, message);
        }

        /// <summary>Styles that ask a question get OK and Cancel; the others only OK.</summary>
        public static DialogResult showDialog(string title, MessageDialogStyle style, string message)
        {
            bool ask = style == MessageDialogStyle.Default || style == MessageDialogStyle.AffirmCancel
                || style == MessageDialogStyle.Information || style == MessageDialogStyle.OKCancel
                || style == MessageDialogStyle.TwoButton || style == MessageDialogStyle.YES_OR_NO
                || style == MessageDialogStyle.YesNo;
            MessageBoxIcon icon = style == MessageDialogStyle.Error ? MessageBoxIcon.Error
                : style == MessageDialogStyle.Warning || style == MessageDialogStyle.WARNING ? MessageBoxIcon.Warning
                : MessageBoxIcon.Information;
            if (Answer != null) return Answer(title, message);
            return MessageBox.Show(message, title, ask ? MessageBoxButtons.OKCancel : MessageBoxButtons.OK, icon);
        }
    }

    /// <summary>A plain modal message.</summary>
    public class MessageDialog
    {
        public static DialogResult show(string title, string message)
        {
            if (NewMessageDialog.Answer != null) return NewMessageDialog.Answer(title, message);
            return MessageBox.Show(message, title, MessageBoxButtons.OK);
        }
    }

    /// <summary>A message the cashier reads (LookMessage) or confirms (Affirm).</summary>
    public class LookMessageDialogs
    {
        public enum LookMessageDialogsStyle { LookMessage, Affirm }

        public static DialogResult showDialog(string title, LookMessageDialogsStyle style, string message)
        {
            if (NewMessageDialog.Answer != null) return NewMessageDialog.Answer(title, message);
            return MessageBox.Show(message, title,
                style == LookMessageDialogsStyle.Affirm ? MessageBoxButtons.OKCancel : MessageBoxButtons.OK);
        }
    }

    /// <summary>A dialog that closes itself when its timer has counted <see cref="second"/> down to zero.</summary>
    public class CountdownForm : Form
    {
        public Timer timer1 = new Timer { Interval = 1000 };
        public Label title = new Label { Dock = DockStyle.Top, Height = 32, Font = new Font("SimSun", 14f, FontStyle.Bold) };
        public Label message = new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter };

        public CountdownForm()
        {
            Size = new Size(420, 220);
            StartPosition = FormStartPosition.CenterScreen;
            FormBorderStyle = FormBorderStyle.FixedDialog;
            Controls.Add(message);
            Controls.Add(title);
            timer1.Tick += (s, e) => { if (--Seconds <= 0) { timer1.Enabled = false; Close(); } };
            FormClosed += (s, e) => timer1.Dispose();
        }

        protected virtual int Seconds { get; set; }
    }

    /// <summary>A short notice shown without blocking, closed by its timer.</summary>
    public class TipsDialog : CountdownForm
    {
        public static int second;
        public static TipsDialog dialog;

        protected override int Seconds { get { return second; } set { second = value; } }

        public static void show(string title, string message)
        {
            dialog = new TipsDialog();
            dialog.Text = title;
            dialog.title.Text = title;
            dialog.message.Text = message;
            dialog.Show();
        }
    }

    /// <summary>A notice with a picture and a confirm button, closed by the button or its timer.</summary>
    public class ChangeDialog : CountdownForm
    {
        public static int second;
        public static ChangeDialog dialog;
        public PictureBox dialogImg = new PictureBox { Dock = DockStyle.Left, Width = 64, SizeMode = PictureBoxSizeMode.CenterImage };
        public Button confirmBtn = new Button { Dock = DockStyle.Bottom, Height = 40, Text = "确定", DialogResult = DialogResult.OK };

        public ChangeDialog()
        {
            Controls.Add(dialogImg);
            Controls.Add(confirmBtn);
            AcceptButton = confirmBtn;
        }

        protected override int Seconds { get { return second; } set { second = value; } }

        public static ChangeDialog GetChangeDialog()
        {
            dialog = new ChangeDialog();
            return dialog;
        }
    }

    /// <summary>Asks for a guest card's password; OK only when it is typed right.</summary>
    public class GuestCard : Form
    {
        public GuestCard(string password)
        {
            Text = "请输入卡密码";
            Size = new Size(320, 150);
            StartPosition = FormStartPosition.CenterScreen;
            var box = new TextBox { Dock = DockStyle.Top, UseSystemPasswordChar = true };
            var ok = new Button { Dock = DockStyle.Bottom, Text = "确定" };
            var cancel = new Button { Dock = DockStyle.Bottom, Text = "取消", DialogResult = DialogResult.Cancel };
            ok.Click += (s, e) =>
            {
                if (box.Text == password) DialogResult = DialogResult.OK;
                else NewMessageDialog.showDialog(Text, "密码错误！");
            };
            Controls.AddRange(new Control[] { box, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
        }
    }

    /// <summary>The host's touch button.</summary>
    public class SoundButton : SimpleButton
    {
    }

    /// <summary>A goods button.</summary>
    public class ProductBtn : SoundButton
    {
    }

    /// <summary>A button for one payment method, carrying that method's settings.</summary>
    public class PayMethodBtn : SoundButton
    {
        public string paymentMethodTypeId { get; set; }
        public string seqNum { get; set; }
        public string isChange { get; set; }
        public string mark { get; set; }
        public decimal? preferentialRange { get; set; }
        public string mnemonicCode { get; set; }
        public string otherName { get; set; }
        public string incomeRule { get; set; }
    }

    /// <summary>Page up and page down buttons.</summary>
    public class UpDownButton : UserControl
    {
        public SimpleButton up = new SimpleButton { Text = "▲", Dock = DockStyle.Top };
        public SimpleButton down = new SimpleButton { Text = "▼", Dock = DockStyle.Bottom };

        public UpDownButton()
        {
            Controls.Add(up);
            Controls.Add(down);
            Resize += (s, e) => { up.Height = down.Height = Height / 2; };
        }
    }

    /// <summary>The panel of payment-method buttons, laid out in rows of four.</summary>
    public class ProBtnPan : Panel
    {
        private const int Columns = 4;

        public List<PayMethodBtn> payBtnList = new List<PayMethodBtn>();

        /// <summary>Puts <paramref name="count"/> empty buttons on the panel; the caller captions them from <paramref name="methods"/>.</summary>
        public void InitLayout(List<PayMethods> methods, int count)
        {
            Controls.Clear();
            payBtnList = new List<PayMethodBtn>();
            int rows = (count + Columns - 1) / Columns;
            int w = ClientSize.Width / Columns, h = Math.Max(1, ClientSize.Height / Math.Max(1, rows));
            for (int i = 0; i < count; i++)
            {
                var btn = new PayMethodBtn { Bounds = new Rectangle(i % Columns * w, i / Columns * h, w, h) };
                payBtnList.Add(btn);
                Controls.Add(btn);
            }
        }
    }
}
