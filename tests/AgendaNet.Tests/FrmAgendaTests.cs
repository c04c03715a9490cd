/*
 * UI tests drive FrmAgenda and FrmSplash on the test thread and check the results in three places:
 * the controls, the titles of the modal windows answered, and the Agenda.xml written to disk. The
 * constructor makes a fresh temporary folder current and hooks a timer, and Iniciar seeds the
 * file, shows FrmAgenda and starts that timer. A test queues answers in the order its windows will
 * appear, then acts through buttons, grid rows and typed keys; each modal window the timer finds
 * takes the next answer. Dispose releases the form and timer, restores the folder and deletes the
 * temporary one.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Xunit;

// AgendaBD is static and Agenda.xml sits in the current folder.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace AgendaNet.Tests
{
    // Each test starts FrmAgenda as Main does, in a folder of its own, and answers the modal
    // windows it opens (prompts, FrmNovaPessoa) from a timer, since ShowDialog blocks until
    // the window closes.
    public class FrmAgendaTests : IDisposable
    {
        /// <summary>
        /// Iniciar writes this as Agenda.xml, with Bruno Lima in row 0 and Carla Dias in row 1.
        /// </summary>
        private const string DoisContatos =
            "<NewDataSet>" +
            "<Contatos><Nome>Bruno Lima</Nome><Endereco>Rua A, 10</Endereco><Cidade>Lisboa</Cidade>" +
            "<Estado>LX</Estado><CodPostal>11000</CodPostal><Telefone>211111111</Telefone><EMail>bruno@exemplo.pt</EMail></Contatos>" +
            "<Contatos><Nome>Carla Dias</Nome><Endereco>Rua B, 20</Endereco><Cidade>Porto</Cidade>" +
            "<Estado>PO</Estado><CodPostal>40000</CodPostal><Telefone>222222222</Telefone><EMail>carla@exemplo.pt</EMail></Contatos>" +
            "</NewDataSet>";

        private readonly string _pastaAnterior = Environment.CurrentDirectory;
        private readonly string _pasta = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());
        /// <summary>
        /// Answers in the order the modal windows will appear; each new window takes the next one.
        /// </summary>
        private readonly Queue<Action<Form>> _respostas = new Queue<Action<Form>>();
        /// <summary>
        /// Titles of every modal window answered, in order; tests compare this list to count the
        /// prompts.
        /// </summary>
        private readonly List<string> _janelas = new List<string>();
        /// <summary>
        /// A Windows Forms timer ticks on the UI thread, also inside the nested message loop of
        /// ShowDialog, so it can act while the test is blocked in a modal call.
        /// </summary>
        private readonly System.Windows.Forms.Timer _timer = new System.Windows.Forms.Timer { Interval = 100 };
        /// <summary>
        /// Only the last window answered is skipped, so a dialog that stays open counts as new once
        /// a message it raised has been answered: in the test that adds names, FrmNovaPessoa is
        /// answered at first and again after each of its two messages.
        /// </summary>
        private Form _respondida;
        private FrmAgenda _form;

        public FrmAgendaTests()
        {
            Directory.CreateDirectory(_pasta);
            Environment.CurrentDirectory = _pasta;
            _timer.Tick += delegate {
                Form janela = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
                if (janela != null && janela != _respondida) {
                    _respondida = janela;
                    _janelas.Add(janela.Text);
                    // An unexpected window is closed, so that the test fails instead of hanging.
                    // The answer runs after this tick: a window that it opens needs the timer.
                    Action<Form> resposta = _respostas.Count > 0 ? _respostas.Dequeue() : f => f.Close();
                    janela.BeginInvoke((MethodInvoker)delegate { resposta(janela); });
                }
            };
        }

        public void Dispose()
        {
            _timer.Dispose();
            if (_form != null) _form.Dispose();
            // The temporary folder stops being current first, because Windows refuses to delete a
            // directory that is a process's current one.
            Environment.CurrentDirectory = _pastaAnterior;
            Directory.Delete(_pasta, true);
        }

        private void Iniciar(string agenda)
        {
            // With null no file is written, so FrmAgenda starts with no agenda on disk.
            if (agenda != null) File.WriteAllText("Agenda.xml", agenda);
            _form = new FrmAgenda();
            // Show, not ShowDialog, so the test keeps running on this thread and drives the form
            // directly.
            _form.Show();
            _timer.Start();
        }

        private T Controle<T>(string nome) where T : Control
        {
            // Searches all nested controls; a name that is not found throws
            // IndexOutOfRangeException at the [0].
            return (T)_form.Controls.Find(nome, true)[0];
        }

        private static Action<Form> Clicar(string botao)
        {
            // Single throws unless exactly one direct child button has that text, so a prompt's
            // button is picked by its caption, such as OK or Cancel.
            return janela => janela.Controls.OfType<Button>().Single(b => b.Text == botao).PerformClick();
        }

        private static Action<Form> NovoNome(string nome)
        {
            return janela => {
                // The name is set directly, not typed, and the OK click then runs FrmNovaPessoa's
                // own checks.
                janela.Controls.Find("TextBox1", true)[0].Text = nome;
                Clicar("OK")(janela);
            };
        }

        // Sends keys as the keyboard does: a WM_CHAR a character, which also passes through
        // the form's KeyPreview.
        private static void Teclar(Control controle, string teclas)
        {
            // WndProc is protected, so it is reached through reflection; reading controle.Handle
            // creates the window handle if there is none yet.
            MethodInfo wndProc = typeof(Control).GetMethod("WndProc", BindingFlags.NonPublic | BindingFlags.Instance);
            foreach (char c in teclas) {
                wndProc.Invoke(controle, new object[] { Message.Create(controle.Handle, 0x102, (IntPtr)c, IntPtr.Zero) });
            }
        }

        // Replaces a field's text by typing.
        private void Digitar(string caixa, string texto)
        {
            TextBox controle = Controle<TextBox>(caixa);
            // With all text selected, the first typed character replaces the old text, as when a
            // user overwrites the field.
            controle.SelectAll();
            Teclar(controle, texto);
        }

        private static string Campo(string nome, string coluna)
        {
            // Reads the saved file rather than the form, so assertions see only what reached disk;
            // Single throws if the name is missing or repeated.
            return XDocument.Load("Agenda.xml").Descendants("Contatos")
                .Single(c => c.Element("Nome").Value == nome).Element(coluna).Value;
        }

        private static string[] Nomes()
        {
            // Returns the names in file order; a new contact appears last, as the test that adds
            // names expects.
            return XDocument.Load("Agenda.xml").Descendants("Nome").Select(n => n.Value).ToArray();
        }

        [Fact]
        public void StartListsTheContactsAndShowsTheFirst()
        {
            Iniciar(DoisContatos);

            DataGrid grade = Controle<DataGrid>("DataGrid1");
            // The DataGrid indexer is [row, column], and column 0 holds Nome.
            Assert.Equal("Bruno Lima", grade[0, 0]);
            Assert.Equal("Carla Dias", grade[1, 0]);
            Assert.Equal("Bruno Lima", Controle<TextBox>("TextBox1").Text);
            Assert.Equal("Lisboa", Controle<TextBox>("TextBox3").Text);
            Assert.Equal("bruno@exemplo.pt", Controle<TextBox>("TextBox7").Text);
        }

        [Fact]
        public void TheSplashWaitsForTheLoaderThreadAndForItsSeconds()
        {
            Thread lento = new Thread(() => Thread.Sleep(1500));
            lento.Start();
            // With 0 seconds only the sleeping thread keeps the splash open, so ShowDialog returns
            // after the thread ends.
            using (FrmSplash splash = new FrmSplash(0, ref lento)) splash.ShowDialog();
            Assert.False(lento.IsAlive);

            Thread terminado = new Thread(() => { });
            terminado.Start();
            terminado.Join();
            Stopwatch tempo = Stopwatch.StartNew();
            // The thread has already ended, so only the one-second minimum keeps the splash up.
            using (FrmSplash splash = new FrmSplash(1, ref terminado)) splash.ShowDialog();
            Assert.True(tempo.ElapsedMilliseconds >= 1000);
        }

        [Fact]
        public void SelectingARowShowsItsContact()
        {
            Iniciar(DoisContatos);

            // Nothing was typed, so the row change raises no prompt.
            Controle<DataGrid>("DataGrid1").CurrentRowIndex = 1;

            Assert.Equal("Carla Dias", Controle<TextBox>("TextBox1").Text);
            Assert.Equal("Porto", Controle<TextBox>("TextBox3").Text);
            Assert.Empty(_janelas);
        }

        [Fact]
        public void NovoAddsANewNameAndRefusesARepeatedOrEmptyOne()
        {
            Iniciar(DoisContatos);
            // Five windows follow: the dialog given a repeated name, its message, the dialog given
            // an empty name, its message, and the dialog given a new name.
            _respostas.Enqueue(NovoNome("Carla Dias"));
            _respostas.Enqueue(Clicar("OK"));
            _respostas.Enqueue(NovoNome(""));
            _respostas.Enqueue(Clicar("OK"));
            _respostas.Enqueue(NovoNome("Ana Souza"));

            Controle<Button>("Button1").PerformClick();

            Assert.Equal(new[] { "Novo contato", "Novo contato", "Novo contato", "Novo contato", "Novo contato" }, _janelas);
            Assert.Equal(new[] { "Bruno Lima", "Carla Dias", "Ana Souza" }, Nomes());
            Assert.Equal("Ana Souza", Controle<DataGrid>("DataGrid1")[2, 0]);
        }

        [Fact]
        public void TypedChangesAreOfferedForSavingOnARowChange()
        {
            Iniciar(DoisContatos);
            DataGrid grade = Controle<DataGrid>("DataGrid1");
            // The first row change after typing is answered Cancel, and the second is answered OK.
            _respostas.Enqueue(Clicar("Cancel"));
            _respostas.Enqueue(Clicar("OK"));

            grade.CurrentRowIndex = 1;
            Digitar("TextBox3", "Braga");
            // Cancel leaves the file unchanged, and when row 1 is selected again it shows Porto,
            // not the typed text.
            grade.CurrentRowIndex = 0;
            Assert.Equal("Porto", Campo("Carla Dias", "Cidade"));

            grade.CurrentRowIndex = 1;
            Assert.Equal("Porto", Controle<TextBox>("TextBox3").Text);
            Digitar("TextBox3", "Braga");
            Digitar("TextBox6", "239");
            grade.CurrentRowIndex = 0;

            Assert.Equal(new[] { "Agenda", "Agenda" }, _janelas);
            Assert.Equal("Braga", Campo("Carla Dias", "Cidade"));
            Assert.Equal("239", Campo("Carla Dias", "Telefone"));
            // Column 2 of the grid is Cidade, so the saved change reaches the grid too.
            Assert.Equal("Braga", grade[1, 2]);
            Assert.Equal("Lisboa", Controle<TextBox>("TextBox3").Text);
        }

        [Fact]
        public void ClosingTheWindowOffersToSaveWhatWasTyped()
        {
            Iniciar(DoisContatos);
            _respostas.Enqueue(Clicar("OK"));

            Digitar("TextBox7", "bruno@exemplo.com");
            // Closing raises a single save prompt, which is answered OK.
            _form.Close();

            Assert.Equal(new[] { "Agenda" }, _janelas);
            Assert.Equal("bruno@exemplo.com", Campo("Bruno Lima", "EMail"));
        }

        [Fact]
        public void AnEmptyAgendaOpensAndTheContactsAddedCanBeSelected()
        {
            Iniciar(null);
            _respostas.Enqueue(NovoNome("Ana"));
            _respostas.Enqueue(NovoNome("Bia"));
            Button novo = Controle<Button>("Button1");

            novo.PerformClick();
            Assert.Equal("Ana", Controle<TextBox>("TextBox1").Text);
            novo.PerformClick();
            Controle<DataGrid>("DataGrid1").CurrentRowIndex = 1;

            Assert.Equal("Bia", Controle<TextBox>("TextBox1").Text);
            Assert.Equal(new[] { "Ana", "Bia" }, Nomes());
        }

        [Fact]
        public void EnterMovesToTheNextField()
        {
            Iniciar(DoisContatos);
            Controle<TextBox>("TextBox2").Focus();

            // "\r" is the WM_CHAR of the Enter key.
            Teclar(_form.ActiveControl, "\r");
            Assert.Same(Controle<TextBox>("TextBox3"), _form.ActiveControl);
            Teclar(_form.ActiveControl, "\r");
            // The letters land in TextBox4, so each Enter moved focus on without writing into
            // TextBox3.
            Teclar(_form.ActiveControl, "SP");

            Assert.Equal("SP", Controle<TextBox>("TextBox4").Text);
            Assert.Equal("Lisboa", Controle<TextBox>("TextBox3").Text);
        }

        [Fact]
        public void ExcluirDeletesTheContactOnlyOnceConfirmed()
        {
            Iniciar(DoisContatos);
            // Cancel keeps both contacts; each OK deletes the contact on display.
            _respostas.Enqueue(Clicar("Cancel"));
            _respostas.Enqueue(Clicar("OK"));
            _respostas.Enqueue(Clicar("OK"));
            Button excluir = Controle<Button>("Button2");

            excluir.PerformClick();
            Assert.Equal(new[] { "Bruno Lima", "Carla Dias" }, Nomes());
            excluir.PerformClick();
            Assert.Equal(new[] { "Carla Dias" }, Nomes());
            Assert.Equal("Carla Dias", Controle<TextBox>("TextBox1").Text);
            excluir.PerformClick();

            Assert.Empty(Nomes());
            Assert.Equal("", Controle<TextBox>("TextBox1").Text);
            Assert.False(excluir.Enabled);
        }

        [Fact]
        public void EncerrarOffersToSaveThenClosesOnceConfirmed()
        {
            Iniciar(DoisContatos);
            // First click: the save prompt gets OK, then the close prompt gets Cancel, so the form
            // stays. Second click: nothing is unsaved, so only the close prompt appears, and it
            // gets OK.
            _respostas.Enqueue(Clicar("OK"));
            _respostas.Enqueue(Clicar("Cancel"));
            _respostas.Enqueue(Clicar("OK"));
            Button encerrar = Controle<Button>("Button3");

            Digitar("TextBox2", "Rua C, 30");
            encerrar.PerformClick();
            Assert.False(_form.IsDisposed);
            Assert.Equal("Rua C, 30", Campo("Bruno Lima", "Endereco"));
            encerrar.PerformClick();

            Assert.True(_form.IsDisposed);
            // Three windows in all, because the save prompt appears only on the first click.
            Assert.Equal(3, _janelas.Count);
        }
    }
}
