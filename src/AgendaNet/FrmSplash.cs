/*
 * A splash window stays up until a loader thread has finished and a minimum number of seconds has
 * passed, whichever comes later. The constructor keeps the thread and the seconds, Load fixes the
 * deadline and starts a 100 ms timer, and each tick checks both conditions and closes the window
 * once they hold. The thread must already be started, because IsAlive is false for a thread that
 * has not started.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;

namespace AgendaNet
{
    public class FrmSplash:System.Windows.Forms.Form
    {
        private Thread _thread;
        private int _segundos;
        private DateTime _fim;
        private System.ComponentModel.IContainer components = null;
        public FrmSplash(int segundos, ref Thread thread)
        {
            _segundos = segundos;
            _thread = thread;
            Load += new EventHandler(FrmSplash_Load);
            InitializeComponent();
            Timer1.Tick += new EventHandler(Timer1_Tick);
        }
        protected override void Dispose(bool disposing) {
            if (disposing) {
                if (components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        internal Label Label1;
        internal Label Label2;
        internal System.Windows.Forms.Timer Timer1;
        private void InitializeComponent() {
            components = new System.ComponentModel.Container();
            Label1 = new System.Windows.Forms.Label();
            Label2 = new System.Windows.Forms.Label();
            Timer1 = new System.Windows.Forms.Timer(components);
            SuspendLayout();
            //
            //Label1
            //
            Label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 16f, System.Drawing.FontStyle.Bold);
            Label1.Location = new System.Drawing.Point(16, 24);
            Label1.Name = "Label1";
            Label1.Size = new System.Drawing.Size(288, 32);
            Label1.Text = "AgendaNet";
            Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            //
            //Label2
            //
            Label2.Location = new System.Drawing.Point(16, 72);
            Label2.Name = "Label2";
            Label2.Size = new System.Drawing.Size(288, 16);
            Label2.Text = "Carregando os contatos...";
            Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            //
            //Timer1
            //
            Timer1.Interval = 100;
            //
            //FrmSplash
            //
            AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            ClientSize = new System.Drawing.Size(320, 112);
            Controls.Add(Label2);
            Controls.Add(Label1);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            ControlBox = false;
            Name = "FrmSplash";
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            Text = "Agenda";
            ResumeLayout(false);
        }
        private void FrmSplash_Load(object sender, System.EventArgs e)
        {
            // The minimum time counts from when the splash is shown.
            _fim = DateTime.Now.AddSeconds(_segundos);
            // Because the timer polls every 100 ms, the window can close up to one interval after
            // both conditions hold.
            Timer1.Enabled = true;
        }
        private void Timer1_Tick(object sender, System.EventArgs e)
        {
            // Closes only once the loader thread has ended and the minimum time has passed, so
            // FrmAgenda never binds the grid to a table that is still being read.
            if (!_thread.IsAlive && DateTime.Now >= _fim) {
                Timer1.Enabled = false;
                Close();
            }
        }
    }
}
