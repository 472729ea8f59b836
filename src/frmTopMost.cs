/*
 * A small, borderless, half-transparent status badge that shows sync text reported through
 * changeLabel. It also blinks that text on a timer, in a colour picked by the last report. On load
 * it is placed near the screen's top-left and reparented to the shell's Progman window.
 * Double-clicking the label or the form calls the main form's RestoreWindow. Closing the badge
 * ends the whole process.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using System.Runtime.InteropServices;//dll


namespace PosSync {
public class frmTopMost : Form {
        private Point ptMouseCurrentPos;
    private Point ptMouseNewPos;
    private Point ptFormPos;
    private Point ptFormNewPos;
    private MainForm pParent;
    private Label label1;
    private Timer timer1;

    [DllImport("user32 ",EntryPoint="FindWindow")]//dll
    extern static IntPtr FindWindow(string lpClassName,string lpWindowName );
    [DllImport("user32 ",EntryPoint="SetParent")]//dll
    extern static IntPtr SetParent(IntPtr hWndChild,IntPtr hWndNewParent);

        private bool blnMouseDown = false;
        /// <summary>
        /// Written only by changeLabel and read by each timer tick to choose the blink's second
        /// colour.
        /// </summary>
        private bool m_syncstate=true;
        private IContainer components = null;

        public frmTopMost(MainForm pMain) {
            InitializeComponent();
            pParent = pMain;
        }

        private void frmTopMost_Load(object sender, EventArgs e) {
           
            // These values override the designer's 97x38 client size.
            this.Top = 2;
            this.Left = 160;
            this.Width = 160;
            this.Height = 35;
            timer1.Start();

            // FindWindow returns zero if no window matches, and SetParent then receives that zero
            // handle.
            IntPtr hWndNew=FindWindow("Progman","Program Manager");
            SetParent(this.Handle,hWndNew);//dll
     
            
        }

        private void frmTopMost_DoubleClick(object sender, EventArgs e) {
            SwitchToMain();
        }

        private void SwitchToMain() {
            pParent.RestoreWindow();
        }

        private void frmTopMost_MouseDoubleClick(object sender, MouseEventArgs e) {
            SwitchToMain();
        }

        private void timer1_Tick(object sender, EventArgs e) {
            // Each tick alternates the colour: with a failed report it goes yellow, red, yellow,
            // red; otherwise yellow, black.
            if(label1.ForeColor!=Color.Yellow){
                label1.ForeColor=Color.Yellow;
            }else{
                if(m_syncstate)label1.ForeColor=Color.Black;
                else label1.ForeColor=Color.Red;
            }
        }

        public void changeLabel(string text){
            // The till's syncAll thread reports too: the label is changed on the badge's UI thread.
            if(InvokeRequired){BeginInvoke(new Action<string>(changeLabel),text);return;}
            // A report containing 失败 marks failure until a later report without it arrives.
            if(text.Contains("失败"))m_syncstate=false;
            else m_syncstate=true;
            label1.Text=text;
        }

        private void frmTopMost_FormClosed(object sender, FormClosedEventArgs e) {
            // Exits with code 0 and takes down the main form as well.
            Environment.Exit(0);
        }

        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.components = new Container();
            this.label1 = new Label();
            this.timer1 = new Timer(this.components);
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.Dock = DockStyle.Fill;
            this.label1.Font = new Font("宋体", 9F, FontStyle.Regular, GraphicsUnit.Point, ((byte)(134)));
            this.label1.Location = new Point(0, 0);
            this.label1.Name = "label1";
            this.label1.Size = new Size(97, 38);
            this.label1.TabIndex = 0;
            this.label1.Text = "等待同步";
            this.label1.TextAlign = ContentAlignment.MiddleLeft;
            this.label1.DoubleClick += new EventHandler(this.frmTopMost_DoubleClick);
            // 
            // timer1
            // 
            this.timer1.Tick += new EventHandler(this.timer1_Tick);
            // 
            // frmTopMost
            // 
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.BackColor = Color.SkyBlue;
            this.ClientSize = new Size(97, 38);
            this.Controls.Add(this.label1);
            this.FormBorderStyle = FormBorderStyle.None;
            this.Name = "frmTopMost";
            this.Opacity = 0.5D;
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.Text = "frmTopMost";
            this.TopMost = true;
            this.FormClosed += new FormClosedEventHandler(this.frmTopMost_FormClosed);
            this.Load += new EventHandler(this.frmTopMost_Load);
            this.MouseDoubleClick += new MouseEventHandler(this.frmTopMost_MouseDoubleClick);
            this.ResumeLayout(false);
        }

}
}
