/*
 * A small topmost form that shows the waiting image centered over a caller-given rectangle while
 * other work runs. Wait_Start starts a background thread that runs Wait_Thread, which shows the
 * form and calls Wait_Cartoon every 100 ms to repaint the image. Wait_Cartoon closes the form once
 * waitExit is set. Wait_End sets that flag and then blocks until the thread has finished, so it
 * needs Wait_Start to have run first, because it reads waitThread.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

using DevExpress.XtraEditors;

namespace Remote
{
    public class WaitDlg : DevExpress.XtraEditors.XtraForm
    {
        /// <summary>
        /// Matches Wait_Cartoon's signature so that method can be passed to Invoke.
        /// </summary>
        public delegate bool waitingFunc(object obj);

        private System.Threading.Thread waitThread = null;

        /// <summary>
        /// The only signal from Wait_End to the polling loop; the dialog thread reads it in
        /// Wait_Cartoon.
        /// </summary>
        public bool waitExit = false;
        /// <summary>
        /// Screen rectangle of the parent, used in WaitDlg_Load to center the dialog.
        /// </summary>
        public int mParentX;
        public int mParentY;
        public int mParentW;
        public int mParentH;

        private System.ComponentModel.IContainer components = null;
        public System.Windows.Forms.Label label_gif;

        public WaitDlg(int x, int y, int w, int h)
        {
            InitializeComponent();
            mParentX = x;
            mParentY = y;
            mParentW = w;
            mParentH = h;
        }//end public WaitDlg(int x,int y,int w,int h)

        private void WaitDlg_Load(object sender, EventArgs e)
        {
            // Example: parent x=100, width 400 and dialog width 98 give x = 100 + 302/2 = 251,
            // using integer division.
            this.Location = new Point(mParentX + (mParentW - this.Width) / 2, mParentY + (mParentH - this.Height) / 2);
        }

        public void Wait_End()
        {
            waitExit = true;
            // Polls every 120 ms instead of joining, and returns once Wait_Thread has closed the
            // form and returned.
            while (true == waitThread.IsAlive)
            {
                System.Threading.Thread.Sleep(120);
            }
        }//end public void wait_End()

        public void Wait_Start(WaitDlg obj)
        {
            // The thread runs obj's Wait_Thread and is also handed obj as its argument, so obj,
            // not necessarily this instance, is the dialog that is shown.
            waitThread = new System.Threading.Thread(new System.Threading.ParameterizedThreadStart(obj.Wait_Thread));
            waitThread.IsBackground = true;
            waitThread.Start(obj);
        }//end public void wait_Start(WaitDlg obj)

        public bool Wait_Cartoon(object obj)
        {
            bool ret = false;
            WaitDlg waitDlg = (WaitDlg)obj;

            // Wait_Thread shows the form on the worker thread, so calls from that thread take the
            // direct branch below.
            if (waitDlg.label_gif.InvokeRequired)
            {
                waitingFunc func = new waitingFunc(waitDlg.Wait_Cartoon);
                waitDlg.Invoke(func, new object[] { waitDlg });
            }
            else
            {
                waitDlg.label_gif.Refresh();
                if (waitDlg.waitExit)
                {
                    // Returning true ends Wait_Thread's loop, which makes IsAlive false and
                    // releases Wait_End.
                    waitDlg.Close();
                    ret = true;
                }
            }
            return ret;
        }//end public bool wait_Cartoon(object obj)

        public void Wait_Thread(object obj)
        {
            WaitDlg waitDlg = (WaitDlg)obj;

            waitDlg.Show();

            while (true)
            {
                if (Wait_Cartoon(obj))
                {
                    return;
                }

                System.Threading.Thread.Sleep(100);
            }

        }//end public void wait_Thread(object obj)

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.label_gif = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label_gif
            // 
            this.label_gif.BackColor = System.Drawing.Color.Transparent;
            this.label_gif.Cursor = System.Windows.Forms.Cursors.WaitCursor;
            this.label_gif.Dock = System.Windows.Forms.DockStyle.Fill;
            this.label_gif.Font = new System.Drawing.Font("Tahoma", 9F);
            this.label_gif.Image = global::Remote.Properties.Resources.waiting;
            this.label_gif.Location = new System.Drawing.Point(0, 0);
            this.label_gif.Margin = new System.Windows.Forms.Padding(0);
            this.label_gif.Name = "label_gif";
            this.label_gif.Size = new System.Drawing.Size(98, 98);
            this.label_gif.TabIndex = 1;
            this.label_gif.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // WaitDlg
            // 
            this.Appearance.BackColor = System.Drawing.Color.White;
            this.Appearance.Options.UseBackColor = true;
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 14F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.ClientSize = new System.Drawing.Size(98, 98);
            this.ControlBox = false;
            this.Controls.Add(this.label_gif);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "WaitDlg";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.TopMost = true;
            this.Load += new System.EventHandler(this.WaitDlg_Load);
            this.ResumeLayout(false);
        }
    }//end public class WaitDlg
}
