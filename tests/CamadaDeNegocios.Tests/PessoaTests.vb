Imports System.IO
Imports CamadaDeNegocios
Imports Xunit

' Each test works in a folder of its own, since Agenda.xml sits in the current folder.
' Pessoa.ObservarContactos reads Agenda.xml anew, as the program does at each start.
Public Class PessoaTests
    Implements IDisposable

    ''' <summary>
    ''' Captured when the instance is built, before the constructor changes folder, so Dispose can
    ''' return to it.
    ''' </summary>
    Private ReadOnly _pastaAnterior As String = Environment.CurrentDirectory
    ''' <summary>
    ''' A new GUID-named folder under the temp path for each test instance, so no two tests share an
    ''' Agenda.xml.
    ''' </summary>
    Private ReadOnly _pasta As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        Directory.CreateDirectory(_pasta)
        Environment.CurrentDirectory = _pasta
        ' Loads after the folder switch; with no Agenda.xml here, the first test expects zero
        ' rows.
        Pessoa.ObservarContactos()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = _pastaAnterior
        ' The old folder is made current first, so the temporary one is no longer in use when it
        ' is deleted with its contents.
        Directory.Delete(_pasta, True)
    End Sub

    <Fact>
    Public Sub IncluirStartsFromNoFileAndRefusesARepeatedName()
        Assert.Equal(0, Pessoa.Contatos.Rows.Count)

        Assert.True(Pessoa.Incluir("Ana d'Ávila"))
        ' A repeated name returns False and adds nothing, so the reload below finds two rows, not
        ' three.
        Assert.False(Pessoa.Incluir("Ana d'Ávila"))
        Assert.True(Pessoa.Incluir("Bia"))

        ' Reading from disk again shows Incluir wrote to Agenda.xml, not only to memory.
        Pessoa.ObservarContactos()
        Assert.Equal(2, Pessoa.Contatos.Rows.Count)
        Dim ana As New Pessoa()
        Assert.True(ana.Observar("Ana d'Ávila"))
        ' A contact added by name alone reads back with empty fields.
        Assert.Equal(String.Empty, ana.Cidade)

        ' A file that is there but partly written is not taken as an agenda to save over.
        File.WriteAllText("Agenda.xml", "<NewDataSet><Contatos><Nome>Ana</Nome>")
        ' Any exception type passes; truncated XML only has to fail to load.
        Assert.ThrowsAny(Of Exception)(Sub() Pessoa.ObservarContactos())
    End Sub

    <Fact>
    Public Sub ModificarSavesOnlyChangesAndKeepsEachFieldInItsColumn()
        Pessoa.Incluir("Ana")
        Dim ana As New Pessoa()
        ana.Observar("Ana")
        ' No field has changed yet, so Modificar reports nothing saved.
        Assert.False(ana.Modificar())

        ana.Endereco = "Rua A"
        ana.Cidade = "Porto"
        ana.Estado = "PO"
        ana.CodPostal = "40000"
        ana.Telefone = "222"
        ana.EMail = "ana@exemplo.pt"
        Assert.True(ana.Modificar())
        Assert.False(ana.DadosModificados)

        Pessoa.ObservarContactos()
        Dim lida As New Pessoa()
        Assert.True(lida.Observar("Ana"))
        ' One ordered array comparison shows whether any value came back under another field's
        ' name.
        Assert.Equal({"Rua A", "Porto", "PO", "40000", "222", "ana@exemplo.pt"},
                     {lida.Endereco, lida.Cidade, lida.Estado, lida.CodPostal, lida.Telefone, lida.EMail})
    End Sub

    <Fact>
    Public Sub ExcluirRemovesTheContactAndThenHasNoneToRemove()
        Pessoa.Incluir("Ana")
        Pessoa.Incluir("Bia")
        Dim ana As New Pessoa()
        ana.Observar("Ana")

        Assert.True(ana.Excluir())
        ' Excluir clears Nome, so the second call has nothing to remove and returns False.
        Assert.Equal(String.Empty, ana.Nome)
        Assert.False(ana.Excluir())

        Pessoa.ObservarContactos()
        Assert.Equal(1, Pessoa.Contatos.Rows.Count)
        ' Only Bia remains after the reload, and Ana can no longer be found.
        Assert.False(ana.Observar("Ana"))
    End Sub

End Class
