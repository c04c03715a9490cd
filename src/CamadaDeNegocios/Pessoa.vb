' Represents one contact in an address book and passes all storage work to AgendaBD in the data
' layer. Shared members load the contacts table and add records by name. Instance members copy one
' person's row into private fields, and each property setter raises a modified flag. Modificar
' writes the fields back, and Excluir deletes the record by the loaded name. The expected order
' is: call Observar first, then set properties, then call Modificar or Excluir.
Imports System.Data
Imports CamadaDeDados


Public Class Pessoa

#Region "Atributos"

    Private _nome As String = String.Empty
    Private _endereco As String = String.Empty
    Private _cidade As String = String.Empty
    Private _estado As String = String.Empty
    Private _codPostal As String = String.Empty
    Private _telefone As String = String.Empty
    Private _eMail As String = String.Empty
    ''' <summary>
    ''' Any property setter sets this to True. It is cleared after a successful load or save, and
    ''' Modificar refuses to write while it is False.
    ''' </summary>
    Private _modificado As Boolean = False

#End Region

#Region "Métodos e Funções"

    ' Carrega a tabela de contatos no Dataset desconectado
    Public Shared Sub ObservarContactos()

        AgendaBD.carregarDados()

    End Sub

    ' Retorna uma referência da tabela de contatos
    Public Shared ReadOnly Property Contatos() As DataTable

        Get
            ' Loads the table lazily, so callers get a filled table without calling
            ' ObservarContactos first.
            If Not AgendaBD.DadosCarregados Then
                AgendaBD.carregarDados()
            End If
            Return AgendaBD.Dados
        End Get

    End Property

    ' Observa uma pessoa específica da tabela de contatos
    Public Function Observar(ByVal Nome As String) As Boolean
        ' An empty name returns False without querying the data layer and leaves every field
        ' unchanged.
        If Nome <> String.Empty Then

            Dim obPessoa As DataRow = AgendaBD.ExibirPessoa(Nome)

            If Not IsNothing(obPessoa) Then

                Me._nome = obPessoa.Item("Nome").ToString
                Me._endereco = obPessoa.Item("Endereco").ToString
                Me._cidade = obPessoa.Item("Cidade").ToString
                Me._estado = obPessoa.Item("Estado").ToString
                Me._codPostal = obPessoa.Item("CodPostal").ToString
                Me._telefone = obPessoa.Item("Telefone").ToString
                Me._eMail = obPessoa.Item("EMail").ToString

                ' Values just read from the table count as unchanged, so Modificar does nothing
                ' until a setter runs.
                Me._modificado = False
                Return True

            Else
                ' Nenhum registro encontrado com o nome especificado:
                If Me._nome <> String.Empty Then Me._nome = String.Empty
                ' The other fields keep their old values, but the emptied name makes Modificar and
                ' Excluir refuse to act until a later Observar succeeds.
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ' Modifica parcialmente os detalhes de uma pessoa
    ' já presente na tabela de contatos
    Public Function Modificar() As Boolean
        ' Saving requires both an edit since the last load or save and a loaded person with a
        ' non-empty name.
        If Me._modificado And Me._nome <> String.Empty Then

            Dim dadosRegistro(7) As String
            ' The name goes first and is the only field without a setter, so it comes from the
            ' last successful Observar.
            dadosRegistro(0) = Me._nome
            dadosRegistro(1) = Me._endereco
            dadosRegistro(2) = Me._cidade
            dadosRegistro(3) = Me._estado
            dadosRegistro(4) = Me._codPostal
            dadosRegistro(5) = Me._telefone
            dadosRegistro(6) = Me._eMail

            If AgendaBD.ModificarReg(dadosRegistro) Then
                ' The flag is cleared only on success, so after a failed save the edits stay
                ' pending and Modificar can be called again.
                Me._modificado = False
                Return True
            Else
                Return False
            End If

        Else
            ' Nada a modificar
            Return False
        End If

    End Function

    ' Inclui uma nova pessoa na tabela de contatos
    Public Shared Function Incluir(ByVal Nome As String) As Boolean

        ' The data layer's result is returned as is, and no instance is filled; call Observar with
        ' the same name to edit the new contact.
        Return AgendaBD.NovoReg(Nome)

    End Function

    ' Exclui uma pessoa da tabela de contatos
    Public Function Excluir() As Boolean
        If Me._nome <> String.Empty Then
            If AgendaBD.ExcluirReg(Me._nome) Then
                ' With the name emptied, a second Excluir or a Modificar returns False without
                ' reaching the data layer.
                Me._nome = String.Empty
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

#End Region

#Region "Propriedades"

    ''' <summary>
    ''' This has no setter because the name is what identifies the record to ExcluirReg and in the
    ''' update array.
    ''' </summary>
    Public ReadOnly Property Nome() As String
        Get
            Return Me._nome
        End Get
    End Property

    Public Property Endereco() As String
        Get
            Return Me._endereco
        End Get
        Set(ByVal Value As String)
            ' The flag is set even when the new value equals the old one.
            Me._endereco = Value
            Me._modificado = True
        End Set
    End Property

    Public Property Cidade() As String
        Get
            Return Me._cidade
        End Get
        Set(ByVal Value As String)
            Me._cidade = Value
            Me._modificado = True
        End Set
    End Property

    Public Property Estado() As String
        Get
            Return Me._estado
        End Get
        Set(ByVal Value As String)
            Me._estado = Value
            Me._modificado = True
        End Set
    End Property

    Public Property CodPostal() As String
        Get
            Return Me._codPostal
        End Get
        Set(ByVal Value As String)
            Me._codPostal = Value
            Me._modificado = True
        End Set
    End Property

    Public Property Telefone() As String
        Get
            Return Me._telefone
        End Get
        Set(ByVal Value As String)
            Me._telefone = Value
            Me._modificado = True
        End Set
    End Property

    Public Property EMail() As String
        Get
            Return Me._eMail
        End Get
        Set(ByVal Value As String)
            Me._eMail = Value
            Me._modificado = True
        End Set
    End Property

    ''' <summary>
    ''' Callers can use this to detect unsaved edits before loading another person.
    ''' </summary>
    Public ReadOnly Property DadosModificados() As Boolean
        Get
            Return Me._modificado
        End Get
    End Property

#End Region

End Class
