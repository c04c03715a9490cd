/*
 * Runs an address-book window. A background thread loads the contact table while a modal splash
 * dialog is shown, and the table is then bound to a read-only grid. Selecting a row reads its
 * first column as a name, loads that contact into one shared Pessoa object and copies its fields
 * into the text boxes. Typing in a box writes the change back to that object. Before the selection
 * moves, a new contact is added or the window closes, pending changes bring up a save prompt, and
 * colocarDados refreshes the view after each action.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Threading;
using System.Runtime.CompilerServices;

namespace AgendaNet
{
    public class FrmAgenda:System.Windows.Forms.Form
    {
        /// <summary>
        /// The single contact shown in the text boxes. colocarDados reloads it through Observar
        /// when the row changes, and the TextChanged handlers write user edits into it, so its
        /// DadosModificados flag drives every save prompt.
        /// </summary>
        private CamadaDeNegocios.Pessoa _pessoaAtual;
        private System.ComponentModel.IContainer components = null;
        /// <summary>
        /// Windows Forms needs a single-threaded apartment on the UI thread, and Application.Run
        /// blocks on the message loop until this form closes.
        /// </summary>
        [STAThread]
        public static void Main()
        {
            Application.Run(new FrmAgenda());
        }
        public FrmAgenda()
        {
            Load += new EventHandler(Form1_Load);
            Closing += new CancelEventHandler(Form1_Closing);
            KeyPress += new KeyPressEventHandler(Form1_KeyPress);
            // Created before InitializeComponent and before the TextChanged handlers below, so no
            // handler can ever run against a null contact.
            _pessoaAtual = new CamadaDeNegocios.Pessoa();
            InitializeComponent();
            // What the user types reaches the contact; text set from code (colocarDados, Limpar)
            // leaves Modified false. Modified is cleared after each edit, as Mono keeps it set
            // when Text is assigned.
            TextBox2.TextChanged += delegate { if (TextBox2.Modified) { TextBox2.Modified = false; _pessoaAtual.Endereco = TextBox2.Text; } };
            TextBox3.TextChanged += delegate { if (TextBox3.Modified) { TextBox3.Modified = false; _pessoaAtual.Cidade = TextBox3.Text; } };
            TextBox4.TextChanged += delegate { if (TextBox4.Modified) { TextBox4.Modified = false; _pessoaAtual.Estado = TextBox4.Text; } };
            TextBox5.TextChanged += delegate { if (TextBox5.Modified) { TextBox5.Modified = false; _pessoaAtual.CodPostal = TextBox5.Text; } };
            TextBox6.TextChanged += delegate { if (TextBox6.Modified) { TextBox6.Modified = false; _pessoaAtual.Telefone = TextBox6.Text; } };
            TextBox7.TextChanged += delegate { if (TextBox7.Modified) { TextBox7.Modified = false; _pessoaAtual.EMail = TextBox7.Text; } };
        }
        protected override void Dispose(bool disposing) {
            if (disposing) {
                if (components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }
        private System.Windows.Forms.DataGrid _DataGrid1;
        internal virtual System.Windows.Forms.DataGrid DataGrid1{
            get {
                return _DataGrid1;
            }
            // Setting the property moves the CurrentCellChanged handler from the old grid to the
            // new one, so a replaced grid stops calling DataGrid1_CurrentCellChanged and assigning
            // null just detaches it; the three button properties follow the same pattern for
            // Click.
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_DataGrid1 != null) {
                    _DataGrid1.CurrentCellChanged -= new EventHandler(DataGrid1_CurrentCellChanged);
                }
                _DataGrid1 = value;
                if (_DataGrid1 != null) {
                    _DataGrid1.CurrentCellChanged += new EventHandler(DataGrid1_CurrentCellChanged);
                }
            }
        }
        internal Panel Panel1;
        internal Label Label1;
        internal TextBox TextBox1;
        internal Label Label2;
        internal TextBox TextBox2;
        internal Label Label3;
        internal TextBox TextBox3;
        internal Label Label4;
        internal TextBox TextBox4;
        internal Label Label5;
        internal TextBox TextBox5;
        internal Label Label6;
        internal TextBox TextBox6;
        internal Label Label7;
        internal TextBox TextBox7;
        private System.Windows.Forms.Button _Button1;
        internal virtual System.Windows.Forms.Button Button1{
            get {
                return _Button1;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_Button1 != null) {
                    _Button1.Click -= new EventHandler(Button1_Click);
                }
                _Button1 = value;
                if (_Button1 != null) {
                    _Button1.Click += new EventHandler(Button1_Click);
                }
            }
        }
        private System.Windows.Forms.Button _Button2;
        internal virtual System.Windows.Forms.Button Button2{
            get {
                return _Button2;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_Button2 != null) {
                    _Button2.Click -= new EventHandler(Button2_Click);
                }
                _Button2 = value;
                if (_Button2 != null) {
                    _Button2.Click += new EventHandler(Button2_Click);
                }
            }
        }
        private System.Windows.Forms.Button _Button3;
        internal virtual System.Windows.Forms.Button Button3{
            get {
                return _Button3;
            }
            [MethodImpl(MethodImplOptions.Synchronized)]
            set {
                if (_Button3 != null) {
                    _Button3.Click -= new EventHandler(Button3_Click);
                }
                _Button3 = value;
                if (_Button3 != null) {
                    _Button3.Click += new EventHandler(Button3_Click);
                }
            }
        }
        /// <summary>
        /// Builds and places every control. BeginInit and SuspendLayout are paired with EndInit and
        /// ResumeLayout at the end, so layout runs once. The grid is ReadOnly, so editing happens
        /// only in the text boxes, whose MaxLength caps input, and KeyPreview lets Form1_KeyPress
        /// see keys first.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough()]private void InitializeComponent() {
            DataGrid1 = new System.Windows.Forms.DataGrid();
            Panel1 = new System.Windows.Forms.Panel();
            TextBox7 = new System.Windows.Forms.TextBox();
            Label7 = new System.Windows.Forms.Label();
            TextBox6 = new System.Windows.Forms.TextBox();
            Label6 = new System.Windows.Forms.Label();
            TextBox5 = new System.Windows.Forms.TextBox();
            Label5 = new System.Windows.Forms.Label();
            TextBox4 = new System.Windows.Forms.TextBox();
            Label4 = new System.Windows.Forms.Label();
            TextBox3 = new System.Windows.Forms.TextBox();
            Label3 = new System.Windows.Forms.Label();
            TextBox2 = new System.Windows.Forms.TextBox();
            Label2 = new System.Windows.Forms.Label();
            TextBox1 = new System.Windows.Forms.TextBox();
            Label1 = new System.Windows.Forms.Label();
            Button1 = new System.Windows.Forms.Button();
            Button2 = new System.Windows.Forms.Button();
            Button3 = new System.Windows.Forms.Button();
            DataGrid1.BeginInit();
            Panel1.SuspendLayout();
            SuspendLayout();
            //
            //DataGrid1
            //
            DataGrid1.AlternatingBackColor = System.Drawing.Color.WhiteSmoke;
            DataGrid1.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            DataGrid1.BackgroundColor = System.Drawing.Color.FromArgb(224, 224, 224);
            DataGrid1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            DataGrid1.CaptionBackColor = System.Drawing.Color.DarkKhaki;
            DataGrid1.CaptionFont = new System.Drawing.Font("Microsoft Sans Serif", 8f);
            DataGrid1.CaptionForeColor = System.Drawing.Color.Black;
            DataGrid1.DataMember = "";
            DataGrid1.FlatMode = true;
            DataGrid1.Font = new System.Drawing.Font("Microsoft Sans Serif", 8f);
            DataGrid1.ForeColor = System.Drawing.Color.Black;
            DataGrid1.GridLineColor = System.Drawing.Color.Silver;
            DataGrid1.HeaderBackColor = System.Drawing.Color.Black;
            DataGrid1.HeaderFont = new System.Drawing.Font("Microsoft Sans Serif", 8f);
            DataGrid1.HeaderForeColor = System.Drawing.Color.White;
            DataGrid1.LinkColor = System.Drawing.Color.DarkSlateBlue;
            DataGrid1.Location = new System.Drawing.Point(8, 8);
            DataGrid1.Name = "DataGrid1";
            DataGrid1.ParentRowsBackColor = System.Drawing.Color.FromArgb(224, 224, 224);
            DataGrid1.ParentRowsForeColor = System.Drawing.Color.Black;
            DataGrid1.ReadOnly = true;
            DataGrid1.SelectionBackColor = System.Drawing.Color.Firebrick;
            DataGrid1.SelectionForeColor = System.Drawing.Color.White;
            DataGrid1.Size = new System.Drawing.Size(480, 144);
            DataGrid1.TabIndex = 0;
            //
            //Panel1
            //
            Panel1.Controls.Add(TextBox7);
            Panel1.Controls.Add(Label7);
            Panel1.Controls.Add(TextBox6);
            Panel1.Controls.Add(Label6);
            Panel1.Controls.Add(TextBox5);
            Panel1.Controls.Add(Label5);
            Panel1.Controls.Add(TextBox4);
            Panel1.Controls.Add(Label4);
            Panel1.Controls.Add(TextBox3);
            Panel1.Controls.Add(Label3);
            Panel1.Controls.Add(TextBox2);
            Panel1.Controls.Add(Label2);
            Panel1.Controls.Add(TextBox1);
            Panel1.Controls.Add(Label1);
            Panel1.Location = new System.Drawing.Point(64, 160);
            Panel1.Name = "Panel1";
            Panel1.Size = new System.Drawing.Size(368, 160);
            Panel1.TabIndex = 1;
            //
            //TextBox7
            //
            TextBox7.Location = new System.Drawing.Point(64, 128);
            TextBox7.MaxLength = 60;
            TextBox7.Name = "TextBox7";
            TextBox7.Size = new System.Drawing.Size(256, 20);
            TextBox7.TabIndex = 13;
            TextBox7.Text = "";
            //
            //Label7
            //
            Label7.Location = new System.Drawing.Point(16, 128);
            Label7.Name = "Label7";
            Label7.Size = new System.Drawing.Size(40, 16);
            Label7.TabIndex = 12;
            Label7.Text = "E-mail:";
            //
            //TextBox6
            //
            TextBox6.Location = new System.Drawing.Point(64, 104);
            TextBox6.MaxLength = 12;
            TextBox6.Name = "TextBox6";
            TextBox6.Size = new System.Drawing.Size(120, 20);
            TextBox6.TabIndex = 11;
            TextBox6.Text = "";
            //
            //Label6
            //
            Label6.Location = new System.Drawing.Point(8, 104);
            Label6.Name = "Label6";
            Label6.Size = new System.Drawing.Size(56, 16);
            Label6.TabIndex = 10;
            Label6.Text = "Telefone:";
            //
            //TextBox5
            //
            TextBox5.Location = new System.Drawing.Point(264, 80);
            TextBox5.MaxLength = 5;
            TextBox5.Name = "TextBox5";
            TextBox5.Size = new System.Drawing.Size(56, 20);
            TextBox5.TabIndex = 9;
            TextBox5.Text = "";
            //
            //Label5
            //
            Label5.Location = new System.Drawing.Point(184, 80);
            Label5.Name = "Label5";
            Label5.Size = new System.Drawing.Size(72, 16);
            Label5.TabIndex = 8;
            Label5.Text = "Cód. Postal:";
            //
            //TextBox4
            //
            TextBox4.Location = new System.Drawing.Point(64, 80);
            TextBox4.MaxLength = 35;
            TextBox4.Name = "TextBox4";
            TextBox4.Size = new System.Drawing.Size(40, 20);
            TextBox4.TabIndex = 7;
            TextBox4.Text = "";
            //
            //Label4
            //
            Label4.Location = new System.Drawing.Point(8, 80);
            Label4.Name = "Label4";
            Label4.Size = new System.Drawing.Size(56, 16);
            Label4.TabIndex = 6;
            Label4.Text = "Estado:";
            //
            //TextBox3
            //
            TextBox3.Location = new System.Drawing.Point(64, 56);
            TextBox3.MaxLength = 40;
            TextBox3.Name = "TextBox3";
            TextBox3.Size = new System.Drawing.Size(256, 20);
            TextBox3.TabIndex = 5;
            TextBox3.Text = "";
            //
            //Label3
            //
            Label3.Location = new System.Drawing.Point(8, 56);
            Label3.Name = "Label3";
            Label3.Size = new System.Drawing.Size(64, 16);
            Label3.TabIndex = 4;
            Label3.Text = "Cidade:";
            //
            //TextBox2
            //
            TextBox2.Location = new System.Drawing.Point(64, 32);
            TextBox2.MaxLength = 40;
            TextBox2.Name = "TextBox2";
            TextBox2.Size = new System.Drawing.Size(256, 20);
            TextBox2.TabIndex = 3;
            TextBox2.Text = "";
            //
            //Label2
            //
            Label2.Location = new System.Drawing.Point(8, 32);
            Label2.Name = "Label2";
            Label2.Size = new System.Drawing.Size(56, 16);
            Label2.TabIndex = 2;
            Label2.Text = "Endereço:";
            //
            //TextBox1
            //
            TextBox1.Location = new System.Drawing.Point(64, 8);
            TextBox1.MaxLength = 40;
            TextBox1.Name = "TextBox1";
            TextBox1.Size = new System.Drawing.Size(256, 20);
            TextBox1.TabIndex = 1;
            TextBox1.Text = "";
            //
            //Label1
            //
            Label1.Location = new System.Drawing.Point(8, 8);
            Label1.Name = "Label1";
            Label1.Size = new System.Drawing.Size(48, 16);
            Label1.TabIndex = 0;
            Label1.Text = "Nome:";
            //
            //Button1
            //
            Button1.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            Button1.Location = new System.Drawing.Point(80, 328);
            Button1.Name = "Button1";
            Button1.TabIndex = 2;
            Button1.Text = "Novo";
            //
            //Button2
            //
            Button2.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            Button2.Location = new System.Drawing.Point(208, 328);
            Button2.Name = "Button2";
            Button2.TabIndex = 3;
            Button2.Text = "Excluir";
            //
            //Button3
            //
            Button3.BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            Button3.Location = new System.Drawing.Point(336, 328);
            Button3.Name = "Button3";
            Button3.TabIndex = 4;
            Button3.Text = "Encerrar";
            //
            //FrmAgenda
            //
            AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            BackColor = System.Drawing.Color.FromArgb(255, 224, 192);
            ClientSize = new System.Drawing.Size(498, 359);
            Controls.Add(Button3);
            Controls.Add(Button2);
            Controls.Add(Button1);
            Controls.Add(Panel1);
            Controls.Add(DataGrid1);
            FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            KeyPreview = true;
            Name = "FrmAgenda";
            Text = "Agenda";
            DataGrid1.EndInit();
            Panel1.ResumeLayout(false);
            ResumeLayout(false);
        }
        private void Form1_Load(object sender, System.EventArgs e)
        {
            // Este Thead é que faz carregar os contatos da Agenda
            Thread oThread = new Thread(new ThreadStart(CamadaDeNegocios.Pessoa.ObservarContactos));
            // The loader runs off the UI thread while the UI thread waits here for it to start.
            oThread.Start();

            // Enquanto os contatos não são carregados exibe a tela de Splash
            // A loader that has already ended counts as started, or this would wait forever.
            while (!oThread.IsAlive && (oThread.ThreadState & ThreadState.Stopped) == 0) { }
            // The splash dialog gets the loader thread, and ShowDialog blocks until the dialog
            // closes; only after that is the table bound.
            FrmSplash sl = new FrmSplash(5, ref oThread);
            sl.ShowDialog(this);
            sl.Dispose();

            // Recupera e exibe os contatos
            // Mono's DataGrid keeps no row for a table that was empty when it was bound, so it
            // would neither draw nor select the first contact added. The grid is disabled while
            // the table is empty (colocarDados), and bound again, before it handles the new
            // position, once the table has a row.
            CurrencyManager contatos = (CurrencyManager)BindingContext[CamadaDeNegocios.Pessoa.Contatos];
            // Example: the table is empty at load, so colocarDados disables the grid; a contact is
            // then added, the position changes with Count at 1, and the grid is rebound and
            // enabled.
            contatos.PositionChanged += delegate {
                if (!DataGrid1.Enabled && contatos.Count > 0) {
                    DataGrid1.DataSource = null;
                    DataGrid1.DataSource = CamadaDeNegocios.Pessoa.Contatos;
                    DataGrid1.Enabled = true;
                }
            };
            DataGrid1.DataSource = CamadaDeNegocios.Pessoa.Contatos;
            // Fills the boxes from the grid's current row, or clears and locks the fields when the
            // table has no rows.
            colocarDados();
        }
        /// <summary>
        /// Shows the grid's current row. When the table has rows but no row is current (-1),
        /// nothing is changed.
        /// </summary>
        private void colocarDados() {
            if (CamadaDeNegocios.Pessoa.Contatos.Rows.Count > 0) {
                if (DataGrid1.CurrentRowIndex >= 0) {
                    // Column 0 holds the name, as DataGrid1_CurrentCellChanged also assumes. When
                    // Observar returns false, the fields are cleared and locked and deletion is
                    // disabled. Text assigned here leaves Modified false, so the contact is not
                    // marked as changed.
                    String nomeContato = DataGrid1[DataGrid1.CurrentRowIndex, 0].ToString();
                    if (_pessoaAtual.Observar(nomeContato)) {
                        TextBox1.Text = _pessoaAtual.Nome;
                        TextBox2.Text = _pessoaAtual.Endereco;
                        TextBox3.Text = _pessoaAtual.Cidade;
                        TextBox4.Text = _pessoaAtual.Estado;
                        TextBox5.Text = _pessoaAtual.CodPostal;
                        TextBox6.Text = _pessoaAtual.Telefone;
                        TextBox7.Text = _pessoaAtual.EMail;
                        Button2.Enabled = true;
                        Panel1.Enabled = true;
                    } else {
                        Button2.Enabled = false;
                        Panel1.Enabled = false;
                        Limpar(this);
                    }
                }
            } else {
                // Mono's DataGrid fails when it gets focus or keys while it has no rows.
                DataGrid1.Enabled = false;
                Panel1.Enabled = false;
                Button2.Enabled = false;
                Limpar(this);
            }
        }
        private void Button1_Click(object sender, System.EventArgs e)
        {
            // antes de intro um novo verifica se os dados da pessoa atual foram modificados
            if (_pessoaAtual.DadosModificados) {
                // Saving first means the prompt refers to the contact still shown, and
                // colocarDados then redraws it before the new-contact dialog opens.
                SalvarModificacoes();
                colocarDados();
            }
            // Insere a nova pessoa
            FrmNovaPessoa frmNovaPessoa = new FrmNovaPessoa();
            // Only when the dialog returns OK is the view refreshed.
            if (frmNovaPessoa.ShowDialog(this) == DialogResult.OK) {
                colocarDados();
            }
            frmNovaPessoa.Dispose();
        }
        /// <summary>
        /// On Cancel nothing is stored and the grid is not redrawn. On OK, Modificar stores the
        /// fields of _pessoaAtual.
        /// </summary>
        private void SalvarModificacoes() {
            if (MessageBox.Show("Os dados foram modificados, Deseja salvar as modificações ?", this.Text, MessageBoxButtons.OKCancel) == DialogResult.OK) {
                _pessoaAtual.Modificar();
                // Mono's grid keeps drawing the row's old values until it is drawn again.
                DataGrid1.Invalidate();
            }
        }
        private void Button2_Click(object sender, System.EventArgs e)
        {
            // An empty name means there is no contact to delete, so no prompt is shown.
            if (_pessoaAtual.Nome != string.Empty) {
                if (MessageBox.Show("Confirma exclusão do contato: " + _pessoaAtual.Nome + " da Agenda ? ", this.Text, MessageBoxButtons.OKCancel) == DialogResult.OK) {
                    if (_pessoaAtual.Excluir()) {
                        // The grid is bound to the table again before colocarDados reads its
                        // current row, which after the deletion may be another contact or none at
                        // all.
                        DataGrid1.DataSource = CamadaDeNegocios.Pessoa.Contatos;
                        colocarDados();
                    }
                }
            }
        }
        private void DataGrid1_CurrentCellChanged(object sender, System.EventArgs e)
        {
            // Moving to another cell in the same row keeps the same name and does nothing; only a
            // change of row reloads the fields, after the save prompt. With no current row (-1)
            // there is no name to read, and nothing is done.
            if (DataGrid1.CurrentRowIndex >= 0 && _pessoaAtual.Nome != DataGrid1[DataGrid1.CurrentRowIndex, 0].ToString()) {
                // The prompt must come before colocarDados, because Observar replaces the contents
                // of _pessoaAtual with the new row's contact, and the pending edits would be lost.
                if (_pessoaAtual.DadosModificados) {
                    SalvarModificacoes();
                }
                colocarDados();
            }
        }
        /// <summary>
        /// This only offers to save. e.Cancel is never set, so the window closes whatever the user
        /// answers.
        /// </summary>
        private void Form1_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (_pessoaAtual.DadosModificados) {
                SalvarModificacoes();
            }
        }
        private void Button3_Click(object sender, System.EventArgs e)
        {
            if (_pessoaAtual.DadosModificados) {
                SalvarModificacoes();
            }
            // Close raises Closing, so Form1_Closing checks DadosModificados again before the form
            // goes away.
            if (MessageBox.Show("Deseja encerrar a aplicação ? ", this.Text, MessageBoxButtons.OKCancel) == DialogResult.OK) {
                Close();
            }
        }
        /// <summary>
        /// Recurses through nested containers and clears every TextBox at any depth; called with
        /// the form, it reaches the boxes inside Panel1. Text set here leaves Modified false, so
        /// the contact object itself is not changed.
        /// </summary>
        public void Limpar(Control controlP)
        {
            foreach (Control current in controlP.Controls) {
                if (current is TextBox) {
                    ((TextBox)current).Text = string.Empty;
                } else if (current.Controls.Count > 0) {
                    Limpar(current);
                }
            }
        }
        private void Form1_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
        {
            // Enter moves to the next field in tab order, as Tab does; this works because
            // KeyPreview lets the form see keys before its controls.
            if (e.KeyChar == (char)Keys.Enter) {
                // Marking the key as handled keeps the focused control from processing the Enter
                // character itself.
                e.Handled = true;
                // The arguments select forward order, tab stops only, nested controls included,
                // and wrap-around. For example, Enter in TextBox7, the panel's last field, moves
                // focus on to Button1.
                SelectNextControl(ActiveControl, true, true, true, true);
            }
        }
    }
}
