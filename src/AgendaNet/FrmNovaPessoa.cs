/*
 * A fixed-size dialog asks for one name of up to 40 characters and adds it to the agenda through
 * CamadaDeNegocios.Pessoa.Incluir. The OK handler alone decides the outcome: on success it closes
 * the dialog with OK, and otherwise it shows a message and leaves the dialog open. Cancelar closes
 * it with Cancel through its DialogResult alone.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace AgendaNet
{
    public class FrmNovaPessoa:System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components = null;
        public FrmNovaPessoa()
        {
            InitializeComponent();
            // OK has no DialogResult of its own, so it closes the dialog only through this
            // handler.
            Button1.Click += new EventHandler(Button1_Click);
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
        internal TextBox TextBox1;
        internal Button Button1;
        internal Button Button2;
        private void InitializeComponent() {
            Label1 = new System.Windows.Forms.Label();
            TextBox1 = new System.Windows.Forms.TextBox();
            Button1 = new System.Windows.Forms.Button();
            Button2 = new System.Windows.Forms.Button();
            SuspendLayout();
            //
            //Label1
            //
            Label1.Location = new System.Drawing.Point(8, 16);
            Label1.Name = "Label1";
            Label1.Size = new System.Drawing.Size(48, 16);
            Label1.TabIndex = 0;
            Label1.Text = "Nome:";
            //
            //TextBox1
            //
            TextBox1.Location = new System.Drawing.Point(64, 16);
            TextBox1.MaxLength = 40;
            TextBox1.Name = "TextBox1";
            TextBox1.Size = new System.Drawing.Size(256, 20);
            TextBox1.TabIndex = 1;
            TextBox1.Text = "";
            //
            //Button1
            //
            Button1.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            Button1.Location = new System.Drawing.Point(88, 56);
            Button1.Name = "Button1";
            Button1.TabIndex = 2;
            Button1.Text = "OK";
            //
            //Button2
            //
            Button2.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            Button2.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            Button2.Location = new System.Drawing.Point(200, 56);
            Button2.Name = "Button2";
            Button2.TabIndex = 3;
            Button2.Text = "Cancelar";
            //
            //FrmNovaPessoa
            //
            AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            ClientSize = new System.Drawing.Size(336, 96);
            Controls.Add(Button2);
            Controls.Add(Button1);
            Controls.Add(TextBox1);
            Controls.Add(Label1);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "FrmNovaPessoa";
            ShowInTaskbar = false;
            StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            Text = "Novo contato";
            ResumeLayout(false);
        }
        private void Button1_Click(object sender, System.EventArgs e)
        {
            // An empty name is refused without calling Incluir: Pessoa treats it as no contact,
            // so such a row could never be shown or deleted. Incluir returns False when the name
            // is already in the agenda; in both cases the dialog stays open.
            if (TextBox1.Text == string.Empty) {
                MessageBox.Show("Informe o nome do novo contato.", this.Text);
            } else if (CamadaDeNegocios.Pessoa.Incluir(TextBox1.Text)) {
                DialogResult = DialogResult.OK;
            } else {
                MessageBox.Show("O contato " + TextBox1.Text + " já existe na Agenda.", this.Text);
            }
        }
    }
}
