/*
 * Shows a log text in a borderless, maximized window. The text is either the string passed to the
 * constructor or, when that is empty, the contents of log.txt in the DLLS folder under the current
 * directory. Both constructors record the form's starting size and stamp every nested child
 * control's Tag with its starting geometry and font size. Each resize divides the current size by
 * that recorded size and rescales the tagged controls from their tags. The text source is picked
 * once, when the form is first shown.
 */
using NLog;
using PosCommons.UI;
using System;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
namespace payment
{
  public class LogForm : Form
  {
    /// <summary>
    /// Width and height captured right after InitializeComponent; every resize ratio is measured
    /// against these, not against the previous size.
    /// </summary>
    private float x;
    private float y;
    public TextBox textBox1;
    private SoundButton soundButton12;
    private Logger logger = LogManager.GetCurrentClassLogger();
    /// <summary>
    /// Caller-supplied log text; an empty value makes the form read the log file instead.
    /// </summary>
    public string temporary = "";
    private IContainer components = null;

    public LogForm(string logText)
    {
      this.InitializeComponent();
      this.temporary = logText;
      this.x = this.Width;
      this.y = this.Height;
      this.setTag(this);
    }

    public LogForm()
    {
      this.InitializeComponent();
      this.x = this.Width;
      this.y = this.Height;
      this.setTag(this);
    }

    private void setTag(Control cons)
    {
      foreach (Control control in cons.Controls)
      {
        // The tag format is "width;height;left;top;fontSize". For example, the close button is
        // stamped "140;50;324;529;15.75". These original values are never rewritten, so repeated
        // resizes do not compound rounding.
        control.Tag = control.Width.ToString() + ";" + control.Height + ";" + control.Left + ";" + control.Top + ";" + control.Font.Size;
        if (control.Controls.Count > 0)
          this.setTag(control);
      }
    }

    private void setControls(float newx, float newy, Control cons)
    {
      try
      {
        foreach (Control control in cons.Controls)
        {
          // Controls without a Tag are skipped together with their children. If one control's tag
          // fails to parse, the remaining controls are left as they are and the error is only
          // logged.
          if (control.Tag != null)
          {
            string[] strArray = control.Tag.ToString().Split(new char[1]
            {
              ';'
            });
            // Horizontal values scale by newx, while vertical values and the font scale by newy.
            // For example, a form widened from 800 to 1200 gives newx 1.5, so the 140-wide button
            // becomes 210.
            control.Width = Convert.ToInt32(Convert.ToSingle(strArray[0]) * newx);
            control.Height = Convert.ToInt32(Convert.ToSingle(strArray[1]) * newy);
            control.Left = Convert.ToInt32(Convert.ToSingle(strArray[2]) * newx);
            control.Top = Convert.ToInt32(Convert.ToSingle(strArray[3]) * newy);
            float num = Convert.ToSingle(strArray[4]) * newy;
            control.Font = new Font(control.Font.Name, num, control.Font.Style, control.Font.Unit);
            if (control.Controls.Count > 0)
              this.setControls(newx, newy, control);
          }
        }
      }
      catch (Exception ex)
      {
        this.logger.Error("setControls:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
      }
    }

    private void LogForm_Resize(object sender, EventArgs e)
    {
      float newx = this.Width / this.x;
      float newy = this.Height / this.y;
      this.setControls(newx, newy, this);
    }

    public void getReason()
    {
      StreamReader streamReader = null;
      try
      {
        string path = Environment.CurrentDirectory + "\\DLLS\\log.txt";
        if (File.Exists(path))
        {
          // Integer division gives whole kilobytes. A file of 3,500,000 bytes yields 3417K, which
          // is not under 3072, so that file is deleted and a dialog is shown instead of loading
          // it.
          string str = (LogForm.GetDirectoryLength(path) / 1024L).ToString() + "K";
          string s = str.Replace("K", "");
          if (Convert.ToDecimal(s) < 3072m)
          {
            streamReader = new StreamReader(path, Encoding.Default);
            this.textBox1.Text = streamReader.ReadToEnd();
          }
          else
          {
            if (File.GetAttributes(path) == FileAttributes.Directory)
              Directory.Delete(path, true);
            else
              File.Delete(path);
            File.Delete(path);
            NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.只包含关闭按钮, "日志文件过大无法打开，已自动清理，请尝试重新支付！");
          }
        }
        else
          NewMessageDialog.showDialog("提示信息", NewMessageDialog.MessageDialogStyle.只包含关闭按钮, "未找到移动支付日志文件，请尝试重新支付！");
      }
      catch (Exception ex)
      {
        this.logger.Error("LogForm getReason:" + ex.Message + "获取导致当前异常的示例：" + ex.InnerException?.ToString());
      }
      finally
      {
        // Runs whether or not reading throws; the reader is null when the file was never opened.
        streamReader?.Close();
      }
    }

    /// <summary>
    /// A path that is not a directory is measured as a single file. A directory sums its own files
    /// and then recurses into each subdirectory.
    /// </summary>
    public static long GetDirectoryLength(string dirPath)
    {
      long num = 0;
      if (!Directory.Exists(dirPath))
      {
        num = LogForm.FileSize(dirPath);
      }
      else
      {
        DirectoryInfo directoryInfo = new DirectoryInfo(dirPath);
        foreach (FileInfo file in directoryInfo.GetFiles())
          num += file.Length;
        DirectoryInfo[] directories = directoryInfo.GetDirectories();
        if (directories.Length != 0)
        {
          int index = 0;
          while (index < directories.Length)
          {
            num += LogForm.GetDirectoryLength(directories[index].FullName);
            ++index;
          }
        }
      }
      return num;
    }

    private void TextBox_TextChanged(object sender, EventArgs e)
    {
      // Moving the caret to the end and scrolling keeps the last log line in view after every text
      // change.
      this.textBox1.Select(0, 0);
      this.textBox1.Select(this.textBox1.Text.Length, 0);
      this.textBox1.ScrollToCaret();
    }

    public void getReason2()
    {
      this.textBox1.Text = this.temporary.ToString();
    }

    public static long FileSize(string filePath)
    {
      FileInfo fileInfo = new FileInfo(filePath);
      return fileInfo.Length;
    }

    private void LogForm_Shown(object sender, EventArgs e)
    {
      if (string.IsNullOrEmpty(this.temporary))
        this.getReason();
      else
        this.getReason2();
    }

    private void soundButton12_Click(object sender, EventArgs e)
    {
      this.Close();
    }

    protected override void Dispose(bool disposing)
    {
      if (disposing && this.components != null)
        this.components.Dispose();
      base.Dispose(disposing);
    }

    private void InitializeComponent()
    {
      this.textBox1 = new TextBox();
      this.soundButton12 = new SoundButton();
      this.SuspendLayout();
      this.textBox1.Dock = DockStyle.Top;
      this.textBox1.Location = new Point(0, 0);
      this.textBox1.Multiline = true;
      this.textBox1.Name = "textBox1";
      this.textBox1.ScrollBars = ScrollBars.Vertical;
      this.textBox1.Size = new Size(800, 513);
      this.textBox1.TabIndex = 0;
      this.textBox1.TextChanged += new EventHandler(this.TextBox_TextChanged);
      this.soundButton12.Appearance.BackColor = Color.Red;
      this.soundButton12.Appearance.Font = new Font("微软雅黑", 15.75f, FontStyle.Bold, GraphicsUnit.Point, (byte) 134);
      this.soundButton12.Appearance.ForeColor = Color.White;
      this.soundButton12.Appearance.Options.UseBackColor = true;
      this.soundButton12.Appearance.Options.UseFont = true;
      this.soundButton12.Appearance.Options.UseForeColor = true;
      this.soundButton12.ButtonStyle = DevExpress.XtraEditors.Controls.BorderStyles.HotFlat;
      this.soundButton12.ImageIndex = 0;
      this.soundButton12.Location = new Point(324, 529);
      this.soundButton12.Margin = new Padding(0);
      this.soundButton12.Name = "soundButton12";
      this.soundButton12.Size = new Size(140, 50);
      this.soundButton12.TabIndex = 159;
      this.soundButton12.TabStop = false;
      this.soundButton12.Text = "关闭";
      this.soundButton12.Click += new EventHandler(this.soundButton12_Click);
      this.AutoScaleDimensions = new SizeF(6f, 12f);
      this.AutoScaleMode = AutoScaleMode.Font;
      this.AutoSize = true;
      this.ClientSize = new Size(800, 600);
      this.Controls.Add(this.soundButton12);
      this.Controls.Add(this.textBox1);
      this.FormBorderStyle = FormBorderStyle.None;
      this.Location = new Point(200, 150);
      this.Name = nameof (LogForm);
      this.RightToLeftLayout = true;
      this.StartPosition = FormStartPosition.Manual;
      this.Text = "消息日志";
      this.WindowState = FormWindowState.Maximized;
      this.Shown += new EventHandler(this.LogForm_Shown);
      this.Resize += new EventHandler(this.LogForm_Resize);
      this.ResumeLayout(false);
      this.PerformLayout();
    }
  }
}
