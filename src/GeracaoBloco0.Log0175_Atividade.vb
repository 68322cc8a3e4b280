' Looks up change-log entries for participant records in the export period, closes open ADODB
' recordsets and reads the configured activity code for the company and branch.
' RetornarListaLogBloco175 hands the caller's participant subquery to RetornarSqlPesquisaBloco175
' and maps each returned row onto ParticipanteBloco175Log by the column aliases. Both queries read
' the period and the company/branch codes from ParametroPesquisa, so it must be filled in before
' either is called.
Imports ADODB
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Utilitarios
Imports System.Text
Imports Lancamento = Mivorio.Empresarial.Entities.Lancamento
Imports System.Data.SqlClient

Partial Public Class GeracaoBloco0

    Private Function RetornarListaLogBloco175(sqlPesquisaParticipantes As String) As List(Of ParticipanteBloco175Log)
        Return RepositorioBaseEmpresarial.ObterInstancia.BuscarTodosPorQuery(Of ParticipanteBloco175Log)(RetornarSqlPesquisaBloco175(sqlPesquisaParticipantes))
    End Function

    ''' <summary>
    ''' The participant subquery is embedded as a derived table, so it must expose a CD_ENTIDADE
    ''' column, which is used by the join and the GROUP BY.
    ''' </summary>
    Private Function RetornarSqlPesquisaBloco175(sqlPesquisaParticipantes As String) As String

        Dim sqlPesquisa As New StringBuilder

        sqlPesquisa.AppendLine("SELECT CD_CHAVE_TABELA as CdEntidade, ")
        sqlPesquisa.AppendLine("       DS_CAMPO as NomeCampo, ")
        ' Grouping gives one row per entity and field, and each value is the largest in its own
        ' column, not necessarily taken from the same log entry.
        sqlPesquisa.AppendLine("	   MAX(DS_DADOS_ANTERIORES) AS ValorAnterior, ")
        sqlPesquisa.AppendLine("	   MAX(DS_DADOS_ATUAIS) AS valorAtual, ")
        sqlPesquisa.AppendLine("	   MAX(DT_LOG) AS DataLog	   ")
        sqlPesquisa.AppendLine("FROM DBO.TBL_LOG ")
        sqlPesquisa.AppendLine(String.Format("inner join ({0}) cliente", sqlPesquisaParticipantes))
        sqlPesquisa.AppendLine("            on cliente.CD_ENTIDADE = CD_CHAVE_TABELA")
        sqlPesquisa.AppendLine("WHERE (DS_TABELA = 'TBL_ENTIDADES') AND ")
        sqlPesquisa.AppendLine("	  (DS_CAMPO = 'txt_Entidade' OR ")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_NrCNPJ' OR")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_IE' OR")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_Suframa' OR")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_Endereco' OR")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_Complemento' OR")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_Bairro' OR")
        sqlPesquisa.AppendLine("	   DS_CAMPO = 'txt_Numero') AND")
        ' ToShortDateString drops the time of day, so both bounds fall at midnight. Style 102
        ' reads the string as yyyy.mm.dd, and BETWEEN includes both ends.
        sqlPesquisa.AppendLine(String.Format("	   (DT_LOG BETWEEN CONVERT(DATETIME, '{0}', 102) AND CONVERT(DATETIME, '{1}', 102))", Funcoes.FormartarDataUniversal(ParametroPesquisa.DataInicio.ToShortDateString), Funcoes.FormartarDataUniversal(ParametroPesquisa.DataFinal.ToShortDateString)))
        sqlPesquisa.AppendLine("GROUP BY CD_CHAVE_TABELA,DS_CAMPO ,CD_ENTIDADE")
        sqlPesquisa.AppendLine("ORDER BY CD_CHAVE_TABELA")

        Return sqlPesquisa.ToString

    End Function

    ''' <summary>
    ''' Each recordset is closed only if its state is open, because ADODB raises an error when Close
    ''' is called on a recordset that is already closed.
    ''' </summary>
    Private Sub FecharConexoes()

        If TbExportarProdutos.State = ObjectStateEnum.adStateOpen Then
            TbExportarProdutos.Close()
        End If

        If TbExportarNaturezas.State = ObjectStateEnum.adStateOpen Then
            TbExportarNaturezas.Close()
        End If

        If TbExportar0450.State = ObjectStateEnum.adStateOpen Then
            TbExportar0450.Close()
        End If

        If TbExportarOBS.State = ObjectStateEnum.adStateOpen Then
            TbExportarOBS.Close()
        End If

    End Sub

    ''' <summary>
    ''' Reads CD_ATIVIDADE from the SPED configuration for the branch being exported.
    ''' </summary>
    Private Function ObterTipoAtividade() As Integer

        Dim sql As New StringBuilder
        sql.AppendLine("SELECT CD_ATIVIDADE ")
        sql.AppendLine("FROM TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED ")

        ' Uses the company and branch being exported.
        sql.AppendLine(String.Format("WHERE CD_EMPRESA = {0} AND CD_FILIAL = {1}", ParametroPesquisa.CodigoEmpresa, ParametroPesquisa.CodigoFilial))

        Return Funcoes.retornarValorConsulta(Of Integer)(sql.ToString(), 0, False)

    End Function

End Class
