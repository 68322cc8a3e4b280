Imports System.Reflection

''' <summary>
''' The IBPT import through its screen, as Sub Main joins it: the path set as the "..." dialog sets
''' it, Executar pressed, the message boxes answered. SC has two active branches (1 and 2) and an
''' inactive one (3); PR only an inactive one (4).
''' </summary>
<Collection("Banco")>
Public Class IbptTests
    Implements IDisposable
    ''' <summary>
    ''' Arquivo puts this header first in every file, and the import skips it.
    ''' </summary>
    Private Const Cabecalho = "codigo;ex;tipo;descricao;nacionalfederal;importadosfederal;estadual;municipal;vigenciainicio;vigenciafim;chave;versao;fonte"
    ''' <summary>
    ''' A type 0 (NCM) line; its rates are stored with four decimals, e.g. 4.20 as 4.2000.
    ''' </summary>
    Private Const Cavalos = "01012100;;0;Cavalos reprodutores;4.20;12.45;17.00;0.00;01/01/2024;31/03/2024;A1B2C3;24.1.A;IBPT/empresometro.com.br"
    ''' <summary>
    ''' Each test instance gets its own folder, created here and removed in Dispose.
    ''' </summary>
    Private ReadOnly _pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "ibpt-" & Guid.NewGuid.ToString("N"))).FullName
    ''' <summary>
    ''' Importar copies these three fields from the screen and its Caixas before both are disposed,
    ''' so tests can check them afterwards.
    ''' </summary>
    Private _mensagens As List(Of String)
    Private _esperas As List(Of Boolean)
    Private _foco As String

    ''' <summary>
    ''' The inserts link each branch to an entity, the entity to a city and the city to a state,
    ''' giving SC and PR their branches.
    ''' </summary>
    Public Sub New()
        Banco.Executar("DELETE FROM TBL_MATERIAIS_NCM", "DELETE FROM TBL_MATERIAIS_NCM_ESTADO", "DELETE FROM TBL_MATERIAIS_NBS", "DELETE FROM TBL_MATERIAIS_NBS_ESTADO",
                       "DELETE FROM TBL_EMPRESAS_FILIAIS", "DELETE FROM TBL_ENTIDADES", "DELETE FROM TBL_ENDERECO_CIDADES", "DELETE FROM TBL_ENDERECO_ESTADOS",
                       "INSERT INTO TBL_ENDERECO_ESTADOS (CD_ESTADO, DS_UF) VALUES (1, 'SC'), (2, 'PR')",
                       "INSERT INTO TBL_ENDERECO_CIDADES (CD_CIDADE, DS_CIDADE, CD_ESTADO) VALUES (1, 'Blumenau', 1), (2, 'Joinville', 1), (3, 'Curitiba', 2)",
                       "INSERT INTO TBL_ENTIDADES (CD_ENTIDADE, DS_ENTIDADE, CD_CIDADE) VALUES (1, 'Matriz', 1), (2, 'Loja', 2), (3, 'Fechada', 1), (4, 'Curitiba', 3)",
                       "INSERT INTO TBL_EMPRESAS_FILIAIS (CD_EMPRESA, CD_FILIAL, CD_ENTIDADE, X_ATIVA) VALUES (1, 1, 1, 1), (1, 2, 2, 1), (1, 3, 3, 0), (1, 4, 4, 0)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_pasta, True)
    End Sub

    ''' <summary>
    ''' Tests choose the file name because the screen checks it: the TabelaIBPTax name carries the
    ''' UF and version.
    ''' </summary>
    Private Function Arquivo(nome As String, ParamArray linhas As String()) As FileInfo
        File.WriteAllLines(Path.Combine(_pasta, nome), {Cabecalho}.Concat(linhas))
        Return New FileInfo(Path.Combine(_pasta, nome))
    End Function

    ''' <summary>Runs the screen on the path; gives the tree's lines, keeps the boxes' texts.</summary>
    Private Function Importar(caminho As FileSystemInfo) As String()
        ' Caixas is started before the click so that any box the import opens is noted and closed.
        Using tela As New frm_Importar_IBPT, caixas As New Caixas
            tela.Show()
            ' The private _path field is set by reflection in place of the "..." dialog; renaming
            ' that field breaks this line.
            GetType(frm_Importar_IBPT).GetField("_path", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(tela, caminho)
            tela.Controls.Find("txt_Caminho_Arquivo", True)(0).Text = caminho.FullName
            ' PerformClick runs the import synchronously, and the Caixas timer answers the boxes
            ' from within their modal loops.
            DirectCast(tela.Controls.Find("bar_Menu", True)(0), ToolStrip).Items("btn_Executar").PerformClick()
            _mensagens = caixas.Mensagens
            _esperas = caixas.Esperas
            _foco = tela.ActiveControl?.Name
            ' Only the top-level node texts of the result tree are returned.
            Return DirectCast(tela.Controls.Find("TreeView", True)(0), TreeView).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray
        End Using
    End Function

    ''' <summary>
    ''' The query runs as a derived table whose column L is joined in string order with spaces, e.g.
    ''' rows "2|a" and "1|b" give "1|b 2|a".
    ''' </summary>
    Private Shared Function Linhas(sql As String) As String
        Return CStr(Banco.Valor($"SELECT GROUP_CONCAT(L ORDER BY L SEPARATOR ' ') FROM ({sql}) X"))
    End Function

    <Fact>
    Public Sub Importa_pela_tela_um_NCM_novo_em_cada_filial_ativa_da_UF()
        Dim arquivo = Me.Arquivo("TabelaIBPTaxSC24.1.A.csv", Cavalos)
        Dim arvore = Importar(arquivo)

        Assert.Single(_mensagens, Function(m) m.EndsWith(": IMPORTAÇÃO REALIZADA COM SUCESSO!"))
        Assert.Matches("^Tempo decorrido: \d+ minutos? e \d+ segundos?$", arvore(1))
        Assert.Equal({"Informações Arquivo: " & arquivo.FullName, "Foram inseridos 1 novos registros.", "Foram atualizados 0 registros.",
                      "Estados atualizados: SC", "Operação Concluída com Sucesso."}, arvore.Where(Function(l, i) i <> 1))
        Assert.Equal("01012100|Cavalos reprodutores|0|1", Linhas("SELECT CONCAT_WS('|', NR_NCM, DS_NCM, X_NBS, CD_USUARIO) L FROM TBL_MATERIAIS_NCM"))
        ' Only the active SC branches 1 and 2 get a row, and the comparison yields 1 when the
        ' state row points at the master NCM.
        Assert.Equal("1|1|1|SC|01012100|0|4.2000|12.4500|17.0000|0.0000|2024-01-01|2024-03-31|A1B2C3|24.1.A|IBPT/empresometro.com.br " &
                     "1|2|1|SC|01012100|0|4.2000|12.4500|17.0000|0.0000|2024-01-01|2024-03-31|A1B2C3|24.1.A|IBPT/empresometro.com.br",
                     Linhas("SELECT CONCAT_WS('|', E.CD_EMPRESA, E.CD_FILIAL, E.CD_NCM = N.CD_NCM, DS_UF, E.NR_NCM, NR_EX, AL_NACIONAL_FEDERAL, AL_IMPORTADOS_FEDERAL, AL_ESTADUAL, AL_MUNICIPAL, DT_INICIO, DT_FIM, DS_CHAVE, DS_VERSAO, DS_FONTE) L " &
                            "FROM TBL_MATERIAIS_NCM_ESTADO E JOIN TBL_MATERIAIS_NCM N ON N.NR_NCM = E.NR_NCM"))
    End Sub

    <Fact>
    Public Sub Arquivo_mais_novo_atualiza_cada_filial_e_insere_so_na_que_falta()
        Importar(Arquivo("TabelaIBPTaxSC24.1.A.csv", "01012100;01;0;Cavalos;4.20;12.45;17.00;0.00;01/01/2024;31/03/2024;A1;24.1.A;IBPT", "101011100;;1;Servico;5.00;6.00;0.00;2.00;01/01/2024;31/03/2024;A1;24.1.A;IBPT"))
        ' Removing branch 2's state rows makes the second import update branch 1 but insert for
        ' branch 2.
        Banco.Executar("DELETE FROM TBL_MATERIAIS_NCM_ESTADO WHERE CD_FILIAL = 2", "DELETE FROM TBL_MATERIAIS_NBS_ESTADO WHERE CD_FILIAL = 2")

        Dim arvore = Importar(Arquivo("TabelaIBPTaxSC24.2.A.csv", "01012100;01;0;Cavalos;4.30;12.55;17.00;0.00;01/04/2024;30/06/2024;B2;24.2.A;IBPT", "101011100;;1;Servico;5.10;6.10;0.00;2.50;01/04/2024;30/06/2024;B2;24.2.A;IBPT"))

        ' Two inserts and two updates are expected: one NCM and one NBS on each side.
        Assert.Contains("Foram inseridos 2 novos registros.", arvore)
        Assert.Contains("Foram atualizados 2 registros.", arvore)
        ' The master tables keep one NCM and one NBS, with no duplicates from the newer file.
        Assert.Equal(2L, CLng(Banco.Valor("SELECT (SELECT COUNT(*) FROM TBL_MATERIAIS_NCM) + (SELECT COUNT(*) FROM TBL_MATERIAIS_NBS)")))
        Assert.Equal("1|1|4.3000|2024-04-01|2024-06-30|B2|24.2.A 2|1|4.3000|2024-04-01|2024-06-30|B2|24.2.A",
                     Linhas("SELECT CONCAT_WS('|', CD_FILIAL, NR_EX, AL_NACIONAL_FEDERAL, DT_INICIO, DT_FIM, DS_CHAVE, DS_VERSAO) L FROM TBL_MATERIAIS_NCM_ESTADO"))
        ' An empty ex field is stored as 0.
        Assert.Equal("1|0|2.5000|B2|24.2.A 2|0|2.5000|B2|24.2.A",
                     Linhas("SELECT CONCAT_WS('|', CD_FILIAL, NR_EX, AL_MUNICIPAL, DS_CHAVE, DS_VERSAO) L FROM TBL_MATERIAIS_NBS_ESTADO"))
    End Sub

    <Fact>
    Public Sub O_tipo_da_linha_escolhe_a_tabela_NCM_ou_NBS()
        ' The same code appears as type 0 and as type 1, so only the type decides the table.
        Importar(Arquivo("TabelaIBPTaxSC24.1.A.csv", Cavalos, "01012100;;1;Servico de cavalos;5.00;6.00;0.00;2.00;01/01/2024;31/03/2024;C3;24.1.A;IBPT"))

        Assert.Equal("01012100|Cavalos reprodutores", Linhas("SELECT CONCAT_WS('|', NR_NCM, DS_NCM) L FROM TBL_MATERIAIS_NCM"))
        Assert.Equal("01012100|Servico de cavalos", Linhas("SELECT CONCAT_WS('|', NR_NBS, DS_NBS) L FROM TBL_MATERIAIS_NBS"))
        ' Each master table holds one row, so the cross join compares every state row with that
        ' row.
        Assert.Equal("1|1|17.0000 2|1|17.0000", Linhas("SELECT CONCAT_WS('|', E.CD_FILIAL, E.CD_NCM = N.CD_NCM, AL_ESTADUAL) L FROM TBL_MATERIAIS_NCM_ESTADO E, TBL_MATERIAIS_NCM N"))
        Assert.Equal("1|1|0.0000|C3 2|1|0.0000|C3", Linhas("SELECT CONCAT_WS('|', E.CD_FILIAL, E.CD_NBS = N.CD_NBS, AL_ESTADUAL, DS_CHAVE) L FROM TBL_MATERIAIS_NBS_ESTADO E, TBL_MATERIAIS_NBS N"))
    End Sub

    <Fact>
    Public Sub Nome_fora_da_regra_recusa_com_Arquivo_nao_existe_e_nada_grava()
        ' The file exists, but a name unlike TabelaIBPTax is refused anyway.
        Dim arvore = Importar(Arquivo("tabela.csv", Cavalos))

        Assert.Single(_mensagens, Function(m) m.EndsWith(": Arquivo não existe! Favor informe o caminho correto e tente novamente."))
        Assert.Equal("txt_Caminho_Arquivo", _foco)
        Assert.Empty(arvore)
        Assert.Equal(0L, CLng(Banco.Valor("SELECT COUNT(*) FROM TBL_MATERIAIS_NCM")))
    End Sub

    <Fact>
    Public Sub Cabecalho_e_tipo_diferente_de_0_ou_1_sao_pulados()
        ' A type 2 line and a repeated header line in the data are both skipped.
        Dim arvore = Importar(Arquivo("TabelaIBPTaxSC24.1.A.csv", "0101;;2;Servico da LC 116;5.00;6.00;0.00;2.00;01/01/2024;31/03/2024;D4;24.1.A;IBPT", Cabecalho, Cavalos))

        Assert.Contains("Foram inseridos 1 novos registros.", arvore)
        Assert.Equal("01012100", Linhas("SELECT NR_NCM L FROM TBL_MATERIAIS_NCM UNION ALL SELECT NR_NBS FROM TBL_MATERIAIS_NBS"))
    End Sub

    <Fact>
    Public Sub UF_sem_filial_ativa_nada_grava_e_ainda_e_listada()
        ' The PR branch is inactive, so nothing is written, yet PR is still reported.
        Dim arvore = Importar(Arquivo("TabelaIBPTaxPR24.1.A.csv", Cavalos))

        Assert.Contains("Estados atualizados: PR", arvore)
        Assert.Contains("Foram inseridos 0 novos registros.", arvore)
        Assert.Equal(0L, CLng(Banco.Valor("SELECT (SELECT COUNT(*) FROM TBL_MATERIAIS_NCM) + (SELECT COUNT(*) FROM TBL_MATERIAIS_NCM_ESTADO)")))
    End Sub

    <Fact>
    Public Sub Linha_com_menos_de_tres_campos_mostra_o_erro_e_encerra_a_espera()
        ' The second line has fewer than three fields, which makes the import fail.
        Dim arvore = Importar(Arquivo("TabelaIBPTaxSC24.1.A.csv", Cavalos, "01012900;"))

        Assert.Single(_mensagens, Function(m) m.StartsWith("Erro - frm_Importar_IBPT: ") AndAlso m.EndsWith("Natureza do Evento: Importar_Arquivo_IBPT"))
        ' The wait cursor was on while the error box stood open, and after the import it is off
        ' again.
        Assert.Equal({True}, _esperas)
        Assert.False(Application.UseWaitCursor)
        Assert.Equal(1, arvore.Length)
        ' The two state rows written for the first line remain after the failure.
        Assert.Equal(2L, CLng(Banco.Valor("SELECT COUNT(*) FROM TBL_MATERIAIS_NCM_ESTADO")))
    End Sub
End Class
