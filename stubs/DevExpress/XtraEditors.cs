// Stand-in for DevExpress.XtraEditors (DevExpress, not served): SimpleButton over the WinForms
// Button, TextEdit over the WinForms TextBox, their repository items, masks and button events.
using System;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.Utils;
using DevExpress.XtraEditors.Controls;
using DevExpress.XtraEditors.Mask;
using DevExpress.XtraEditors.Repository;

namespace DevExpress.XtraEditors
{
    public class SimpleButton : Button
    {
        private BorderStyles buttonStyle;

        public SimpleButton()
        {
            Appearance = new AppearanceObject(this);
        }

        public AppearanceObject Appearance { get; }

        /// <summary>Any style but the default draws the button flat.</summary>
        public BorderStyles ButtonStyle
        {
            get { return buttonStyle; }
            set
            {
                buttonStyle = value;
                FlatStyle = value == BorderStyles.Default ? FlatStyle.Standard : FlatStyle.Flat;
            }
        }

        /// <summary>False: a click does not take the keyboard focus.</summary>
        public bool AllowFocus
        {
            get { return GetStyle(ControlStyles.Selectable); }
            set { SetStyle(ControlStyles.Selectable, value); }
        }
    }

    public class TextEdit : TextBox
    {
        public TextEdit()
        {
            Properties = new RepositoryItemTextEdit(this);
            KeyPress += OnMaskKeyPress;
            TextChanged += (s, e) => EditValueChanged?.Invoke(this, e);
        }

        public RepositoryItemTextEdit Properties { get; }

        public object EditValue
        {
            get { return Text; }
            set { Text = Convert.ToString(value); }
        }

        public event EventHandler EditValueChanged;

        // A numeric mask takes digits, and one decimal point unless the mask is "n0".
        private void OnMaskKeyPress(object sender, KeyPressEventArgs e)
        {
            if (Properties.Mask.MaskType != MaskType.Numeric || char.IsControl(e.KeyChar) || char.IsDigit(e.KeyChar))
                return;
            bool point = e.KeyChar == '.' && Properties.Mask.EditMask != "n0"
                && !Text.Remove(SelectionStart, SelectionLength).Contains(".");
            e.Handled = !point;
        }
    }
}

namespace DevExpress.XtraEditors.Controls
{
    public enum BorderStyles { Default, Simple, HotFlat }

    public class EditorButton
    {
        public EditorButton() { }

        public EditorButton(string caption)
        {
            Caption = caption;
        }

        public string Caption { get; set; }
    }

    public class EditorButtonCollection : Collection<EditorButton>
    {
        public void AddRange(EditorButton[] buttons)
        {
            foreach (EditorButton button in buttons)
                Add(button);
        }
    }

    public class ButtonPressedEventArgs : EventArgs
    {
        public ButtonPressedEventArgs(EditorButton button)
        {
            Button = button;
        }

        public EditorButton Button { get; }
    }

    public delegate void ButtonPressedEventHandler(object sender, ButtonPressedEventArgs e);
}

namespace DevExpress.XtraEditors.Mask
{
    public enum MaskType { None, Numeric }

    public class MaskProperties
    {
        public MaskType MaskType { get; set; }
        public string EditMask { get; set; }
    }
}

namespace DevExpress.LookAndFeel
{
    public enum TouchUIMode { Default, False }

    public class UserLookAndFeel
    {
        public TouchUIMode TouchUIMode { get; set; }
    }
}

namespace DevExpress.XtraEditors.Repository
{
    /// <summary>The settings of an editor, in a form or in a grid column.</summary>
    public class RepositoryItem : Component, ISupportInitialize
    {
        public void BeginInit() { }

        public void EndInit() { }
    }

    /// <summary>The Properties of a TextEdit: each value set goes straight to its text box.</summary>
    public class RepositoryItemTextEdit : RepositoryItem
    {
        private readonly TextBox owner;
        private bool autoHeight = true;

        public RepositoryItemTextEdit() : this(new TextBox()) { }

        public RepositoryItemTextEdit(TextBox owner)
        {
            this.owner = owner;
            Appearance = new AppearanceObject(owner);
        }

        public AppearanceObject Appearance { get; }

        public MaskProperties Mask { get; } = new MaskProperties();

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();

        public int MaxLength
        {
            get { return owner.MaxLength; }
            set { owner.MaxLength = value; }
        }

        /// <summary>False: the box takes the height it is given instead of the font's.</summary>
        public bool AutoHeight
        {
            get { return autoHeight; }
            set { autoHeight = value; owner.AutoSize = value; }
        }
    }

    /// <summary>Buttons in a grid cell; a click raises ButtonClick with the button pressed.</summary>
    public class RepositoryItemButtonEdit : RepositoryItemTextEdit
    {
        public EditorButtonCollection Buttons { get; } = new EditorButtonCollection();

        public event ButtonPressedEventHandler ButtonClick;

        public void PerformClick(object sender, EditorButton button)
        {
            ButtonClick?.Invoke(sender, new ButtonPressedEventArgs(button));
        }
    }

    /// <summary>Multi-line text in a grid cell: the cell wraps its text.</summary>
    public class RepositoryItemMemoEdit : RepositoryItemTextEdit { }
}
