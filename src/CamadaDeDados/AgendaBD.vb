Imports System.Data
Imports System.Xml

Public Class AgendaBD

    Private Shared _ds As DataSet
    ''' <summary>
    ''' Nothing resets this after a load, so it stays True for the rest of the run.
    ''' </summary>
    Private Shared _dadosCarregados As Boolean = False

    Public Shared ReadOnly Property DadosCarregados() As Boolean
        Get
            Return _dadosCarregados
        End Get
    End Property

    Public Shared Sub carregarDados()

        _ds = New DataSet()

        ' Monta a tabela na DataSet
        _ds.Tables.Add(Estrutura())

        'Carrega o XML na DataSet
        Try
            ' The table exists before this call, so ReadXml fills its string columns instead of
            ' inferring a new schema.
            _ds.ReadXml("Agenda.xml")
        Catch
            Console.WriteLine("Erro ao ler o arquivo de dados XML.")
            ' A file that is there but can't be read is not taken as empty, so no save overwrites it.
            If System.IO.File.Exists("Agenda.xml") Then Throw
        End Try

        ' Set when the file is missing too. The table then starts empty and the next save
        ' creates the file.
        _dadosCarregados = True

    End Sub

    Public Shared Sub SalvarDados()

        ' Escreve no arquivo XML
        Dim strout As System.IO.FileStream = _
            New System.IO.FileStream("Agenda.xml", System.IO.FileMode.Create)
        Dim xmlout As XmlTextWriter = _
            New XmlTextWriter(strout, System.Text.Encoding.Unicode)
        _ds.WriteXml(xmlout)
        xmlout.Close()

    End Sub

    Public Shared ReadOnly Property Dados() As DataTable
        Get
            ' Index 0 is the Contatos table from Estrutura, the first table added in
            ' carregarDados.
            Return _ds.Tables(0)
        End Get
    End Property


    Public Shared Function ExibirPessoa(ByVal Nome As String) As DataRow
        ' Quotes are doubled so that a name such as O'Neil becomes 'O''Neil' inside the filter.
        ' Only the first match is returned.
        Dim results As DataRow() = _
            _ds.Tables(0).Select("Nome='" & Replace(Nome, "'", "''") & "'")

        If results.Length > 0 Then
            Return results(0)
        Else
            Return Nothing
        End If
    End Function

    Private Shared Function Estrutura() As DataTable
        Dim dtAg As New DataTable("Contatos")
        Dim dtCol As DataColumn

        ' Detalha as COLUNAS da tabela de dados
        dtCol = New DataColumn("Nome", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        dtCol = New DataColumn("Endereco", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        dtCol = New DataColumn("Cidade", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        dtCol = New DataColumn("Estado", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        dtCol = New DataColumn("CodPostal", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        dtCol = New DataColumn("Telefone", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        dtCol = New DataColumn("EMail", System.Type.GetType("System.String"))
        dtAg.Columns.Add(dtCol)

        Return dtAg
    End Function

    ''' <summary>
    ''' Returns False when the name already exists or when adding or saving throws. The other
    ''' columns get empty strings rather than DBNull.
    ''' </summary>
    Public Shared Function NovoReg(ByVal Nome As String) As Boolean
        If IsNothing(ExibirPessoa(Nome)) Then
            Try
                Dim dtAg As DataTable = _ds.Tables(0)
                Dim nvLinha As DataRow = dtAg.NewRow

                nvLinha.Item("Nome") = Nome
                nvLinha.Item("Endereco") = String.Empty
                nvLinha.Item("Cidade") = String.Empty
                nvLinha.Item("Estado") = String.Empty
                nvLinha.Item("CodPostal") = String.Empty
                nvLinha.Item("Telefone") = String.Empty
                nvLinha.Item("EMail") = String.Empty

                dtAg.Rows.Add(nvLinha)

                SalvarDados()
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    Public Shared Function ExcluirReg(ByVal Nome As String) As Boolean
        Dim Linha As DataRow = ExibirPessoa(Nome)

        If Not IsNothing(Linha) Then
            Try
                ' The row is only marked deleted. Select skips deleted rows, so later lookups no
                ' longer find it.
                Linha.Delete()
                SalvarDados()
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' dados(0) is the name, used only as the key and never changed. Indexes 1 to 6 follow the
    ''' column order from Estrutura.
    ''' </summary>
    Public Shared Function ModificarReg(ByVal dados() As String) As Boolean
        Dim Linha As DataRow = ExibirPessoa(dados(0))

        If Not IsNothing(Linha) Then
            Try
                Linha.BeginEdit()
                Linha.Item("Endereco") = dados(1)
                Linha.Item("Cidade") = dados(2)
                Linha.Item("Estado") = dados(3)
                Linha.Item("CodPostal") = dados(4)
                Linha.Item("Telefone") = dados(5)
                Linha.Item("EMail") = dados(6)
                Linha.EndEdit()

                SalvarDados()
                Return True
            Catch
                Return False
            End Try
        Else
            Return False
        End If
    End Function

End Class
