/*
 * A DevExpress SimpleButton that fixes its own look in the constructor (flat border, bold white
 * unwrapped text on gray, 200 by 50 pixels) and carries payment-method and member details in
 * public fields and properties for the code that handles the click. It starts unselected, with
 * isSel false.
 */
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace payment
{
    public class MemberChooseBtn : DevExpress.XtraEditors.SimpleButton
    {
        private System.ComponentModel.IContainer components = null;
        public string paymentMethodTypeId;
        public string description;
        public decimal? preferentialRange { get; set; }
        public string mark { get; set; }
        public string isChange { get; set; }
        public string seqNum { get; set; }
        public Dictionary<string, object> btnData { get; set; }
        public string cardId { get; set; }
        public  string equityId { get; set; }
        public string type { get; set; }
        public string typeId { get; set; }
        public bool isSel { get; set; }
        public MemberChooseBtn()
        {
            InitializeComponent();
            this.ButtonStyle = BorderStyles.Simple;
            this.Appearance.Font = new Font("微软雅黑", 15F, FontStyle.Bold);
            this.Appearance.ForeColor = System.Drawing.Color.White;
            // With wrapping off, a long caption stays on one line instead of growing past the
            // 50-pixel height.
            this.Appearance.TextOptions.WordWrap = WordWrap.NoWrap;
            this.Size = new Size(200, 50);
            this.Appearance.BackColor = Color.Gray;
            // Clicking the button does not take keyboard focus from other controls.
            this.AllowFocus = false;
            this.isSel = false;
            // Only the bottom margin is set, so buttons stacked by a layout that honors margins
            // sit 5 pixels apart.
            this.Margin = new Padding(0,0,0,5);
        }
        
        protected override void Dispose(bool disposing)
        {
            // Owned components are freed only on an explicit dispose, not from the finalizer path.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // MemberChooseBtn
            this.ResumeLayout(false);

        }
    }
}
