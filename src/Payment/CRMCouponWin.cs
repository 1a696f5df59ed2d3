using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using PosCommons.Model.ProductModel;

namespace payment
{
    /// <summary>
    /// 会员优惠券选择窗口：panel2 查询会员（手机号 phoneNum、券号 CounponNum、积分 jfButton），
    /// panel4 以 listView1 分页（prevPage / nextPage）列出可用优惠券。
    /// </summary>
    public class CRMCouponWin : PosCommons.Moudule.BaseForm
    {
        public Panel panel2;
        public Panel panel4;
        public ListView listView1;
        public SimpleButton phoneNum;
        public SimpleButton CounponNum;
        public SimpleButton jfButton;
        public SimpleButton prevPage;
        public SimpleButton nextPage;
        public SimpleButton simpleButton1;
        public SimpleButton simpleButtonBtn;
        private readonly Pay pay;
        private readonly List<SaleItem> saleItems;
        private readonly string wholeOrderPrice;

        public CRMCouponWin(Pay pay, List<SaleItem> saleItems, string wholeOrderPrice)
        {
            this.pay = pay;
            this.saleItems = saleItems;
            this.wholeOrderPrice = wholeOrderPrice;
            InitializeComponent();
        }

        private void InitializeComponent()
        {
            panel2 = new Panel { Dock = DockStyle.Top, Height = 60 };
            phoneNum = new SimpleButton { Text = "手机号", Dock = DockStyle.Left, Width = 130 };
            CounponNum = new SimpleButton { Text = "券号", Dock = DockStyle.Left, Width = 130 };
            jfButton = new SimpleButton { Text = "积分", Dock = DockStyle.Left, Width = 130 };
            panel2.Controls.AddRange(new Control[] { jfButton, CounponNum, phoneNum });
            panel4 = new Panel { Dock = DockStyle.Fill };
            listView1 = new ListView { Dock = DockStyle.Fill, View = View.Details, FullRowSelect = true };
            listView1.Columns.Add("优惠券", 260);
            listView1.Columns.Add("金额", 100);
            var pager = new Panel { Dock = DockStyle.Bottom, Height = 50 };
            prevPage = new SimpleButton { Text = "上一页", Dock = DockStyle.Left, Width = 100 };
            nextPage = new SimpleButton { Text = "下一页", Dock = DockStyle.Left, Width = 100 };
            simpleButton1 = new SimpleButton { Text = "确定", Dock = DockStyle.Right, Width = 100, DialogResult = DialogResult.OK };
            simpleButtonBtn = new SimpleButton { Text = "取消", Dock = DockStyle.Right, Width = 100, DialogResult = DialogResult.Cancel };
            pager.Controls.AddRange(new Control[] { nextPage, prevPage, simpleButtonBtn, simpleButton1 });
            panel4.Controls.AddRange(new Control[] { listView1, pager });
            Controls.AddRange(new Control[] { panel4, panel2 });
            ClientSize = new Size(520, 420);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            Text = "会员优惠券";
        }
    }
}
