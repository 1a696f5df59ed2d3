// Stand-in for DevExpress.Utils (DevExpress, not served): the appearance of a control, applied to
// the WinForms control it belongs to.
using System.Drawing;
using System.Windows.Forms;

namespace DevExpress.Utils
{
    public enum WordWrap { Default, NoWrap }

    public class TextOptions
    {
        public WordWrap WordWrap { get; set; }
    }

    public class AppearanceOptions
    {
        public bool UseFont { get; set; }
        public bool UseBackColor { get; set; }
        public bool UseForeColor { get; set; }
    }

    /// <summary>Font and colours of a control; each value set goes straight to the control.</summary>
    public class AppearanceObject
    {
        private readonly Control owner;

        public AppearanceObject(Control owner)
        {
            this.owner = owner;
        }

        public AppearanceOptions Options { get; } = new AppearanceOptions();

        public TextOptions TextOptions { get; } = new TextOptions();

        public Font Font
        {
            get { return owner.Font; }
            set { owner.Font = value; Options.UseFont = true; }
        }

        public Color BackColor
        {
            get { return owner.BackColor; }
            set { owner.BackColor = value; Options.UseBackColor = true; }
        }

        public Color ForeColor
        {
            get { return owner.ForeColor; }
            set { owner.ForeColor = value; Options.UseForeColor = true; }
        }
    }
}

namespace DevExpress.Utils.Menu
{
    // The plug-in imports this namespace and uses none of it.
    internal static class NamespaceMarker { }
}
