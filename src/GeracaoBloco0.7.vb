Imports System.Text
Imports System.Text.RegularExpressions
Imports ADODB

Partial Public Class GeracaoBloco0

    ''' <summary>
    ''' The item sources of the period, the same views the 0200 query reads: documents, purchases
    ''' and point of sale, plus the production views when Bloco K is on.
    ''' </summary>
    Private Function SqlItensPeriodo(colunas As String, filtro As String, blocoK As Boolean, pdv As Boolean) As String
        Dim fontes As New List(Of String) From {"NOTAS_FATURAMENTO_ITENS", "PDV_ITENS", "PDV_ITENS_MODELO_65"}
        If Not pdv Then fontes.AddRange({"NOTAS_FATURAMENTO_1105", "OUTRAS_NOTAS_1105", "NOTAS_EMITIDAS_ITENS", "NOTAS_COMPRAS_ENTRADAS_ITENS"})
        If blocoK AndAlso Not pdv Then fontes.AddRange({"ORDEM_PRODUCAO_REG0200", "K230_REG0200", "K235_REG0200", "K250_REG0200", "K255_REG0200"})
        Return String.Join(" UNION ", fontes.Select(Function(f) String.Format("SELECT {0} FROM DBO.SEL_EXPORTA_SPED_FISCAL_{1} WHERE ({2})", colunas, f, filtro)))
    End Function

    ''' <summary>
    ''' 0190: one line per unit that the period's items or their 0220 conversions use, and, with an
    ''' inventory date, the units of the branch's stock.
    ''' </summary>
    Private Sub GerarRegistros0190()
        StatusBar.Text = "Aguarde... Pesquisando Unidades de Medida."
        Application.DoEvents()
        Dim itens = SqlItensPeriodo("CD_MATERIAL, DS_UNIDADE_ABREVIATURA", Filtro, TbConfiguracoes.Fields("X_BLOCO_K").Value, Variaveis.X_PDV)
        Dim sql As New StringBuilder
        sql.AppendLine("SELECT UNIDADES.DS_UNIDADE_ABREVIATURA, UNIDADES.DS_UNIDADE FROM DBO.TBL_MATERIAIS_UNIDADES UNIDADES WHERE UNIDADES.DS_UNIDADE_ABREVIATURA IN (")
        sql.AppendLine(String.Format("SELECT ITENS.DS_UNIDADE_ABREVIATURA FROM ({0}) ITENS UNION ", itens))
        sql.Append(String.Format("SELECT CONVERSOES.DS_UNIDADE FROM DBO.TBL_UNIDADE_TRIBUTAVEL CONVERSOES INNER JOIN ({0}) ITENS ON ITENS.CD_MATERIAL = CONVERSOES.CD_MATERIAL", itens))
        If ParametroPesquisa.DataInventario.HasValue Then
            sql.AppendLine(" UNION SELECT MATERIAIS.DS_UNIDADE_ABREVIATURA FROM DBO.TBL_MATERIAIS MATERIAIS INNER JOIN DBO.SEL_MATERIAIS_ESTOQUE_SPEDFISCAL ESTOQUE ON ESTOQUE.CD_MATERIAL = MATERIAIS.CD_MATERIAL")
            sql.Append(String.Format("WHERE ESTOQUE.CD_FILIAL = {0} AND ESTOQUE.CD_EMPRESA = {1}", ParametroPesquisa.CodigoFilial, ParametroPesquisa.CodigoEmpresa))
        End If
        sql.AppendLine(") ORDER BY UNIDADES.DS_UNIDADE_ABREVIATURA")
        TbExportarUnidades.ActiveConnection = CnBanco
        TbExportarUnidades.CursorLocation = CursorLocationEnum.adUseClient
        Abrir_RecordSet(TbExportarUnidades, sql.ToString)
        While Not TbExportarUnidades.EOF
            TextSped.Append("|0190|")
            TextSped.Append(Trim(Regex.Replace(TbExportarUnidades.Fields("DS_UNIDADE_ABREVIATURA").Value, " +", " ")))
            TextSped.Append("|")
            TextSped.Append(RemoveAcentosECaracteresEspeciais(TbExportarUnidades.Fields("DS_UNIDADE").Value))
            TextSped.Append("|")
            TextSped.AppendLine()
            _TotalLinhasRegistro0190 += 1
            TbExportarUnidades.MoveNext()
        End While
        TbExportarUnidades.Close()
    End Sub

    ''' <summary>0450: the complementary information texts of the period's documents.</summary>
    Private Sub GerarRegistros0450()
        _TotalLinhasRegistro0450 += GerarLinhasTexto(TbExportar0450, "0450", "CD_INFORMACAO", "DS_INFORMACAO", "SEL_EXPORTA_SPED_FISCAL_0450")
    End Sub

    ''' <summary>0460: the observation texts of the period's documents.</summary>
    Private Sub GerarRegistros0460()
        _TotalLinhasRegistro0460 += GerarLinhasTexto(TbExportarOBS, "0460", "CD_OBSERVACAO", "DS_OBSERVACAO", "SEL_EXPORTA_SPED_FISCAL_0460")
    End Sub

    Private Function GerarLinhasTexto(rs As Recordset, registro As String, codigo As String, texto As String, view As String) As Integer
        rs.ActiveConnection = CnBanco
        rs.CursorLocation = CursorLocationEnum.adUseClient
        Abrir_RecordSet(rs, String.Format("SELECT {0}, {1} FROM DBO.{2} WHERE ({3}) GROUP BY {0}, {1} ORDER BY {0}", codigo, texto, view, Filtro))
        Dim linhas As Integer = 0
        While Not rs.EOF
            TextSped.Append("|" & registro & "|")
            TextSped.Append(rs.Fields(codigo).Value)
            TextSped.Append("|")
            TextSped.Append(Trim(Regex.Replace(CStr(rs.Fields(texto).Value), " +", " ")).Replace("|", ""))
            TextSped.Append("|")
            TextSped.AppendLine()
            linhas += 1
            rs.MoveNext()
        End While
        Return linhas
    End Function

    Private Const SqlLogProduto As String = "SELECT CD_CHAVE_TABELA AS CodigoProduto, DS_CAMPO AS NomeCampoAlterado, DS_DADOS_ANTERIORES AS ValorAnterior, DT_LOG AS DataLog FROM DBO.TBL_LOG WHERE DS_TABELA = 'TBL_MATERIAIS' "

    ''' <summary>The period's changes to the products' sales description and barcode, oldest first.</summary>
    Private Function RetornarListaLog() As List(Of ProdutoLog)
        Return RepositorioBaseEmpresarial.ObterInstanciaLog.BuscarTodosPorQuery(Of ProdutoLog)(
            SqlLogProduto & "AND DS_CAMPO IN ('txt_Material_Venda', 'txt_CodBarras') AND DT_LOG >= ? AND DT_LOG < ? ORDER BY DT_LOG",
            ParametroPesquisa.DataInicio.Date, ParametroPesquisa.DataFinal.Date.AddDays(1))
    End Function

    ''' <summary>That product's latest change of that field.</summary>
    Private Function RetornarSqlPesquisaLogsFaltando(codigoProduto As Long, campo As String) As String
        Return SqlLogProduto.Replace("SELECT ", "SELECT TOP 1 ") & String.Format("AND CD_CHAVE_TABELA = {0} AND DS_CAMPO = '{1}' ORDER BY DT_LOG DESC", codigoProduto, Replace(campo, "'", "''"))
    End Function

    ''' <summary>The composition items of each product: component, quantity and loss.</summary>
    Private Function RetornarListaProdutosBloco210() As List(Of ProdutoBloco210)
        Return RepositorioBaseEmpresarial.ObterInstancia.BuscarTodosPorQuery(Of ProdutoBloco210)(
            "SELECT COMPOSICAO.CD_MATERIAL, COMPOSICAO.CD_MATERIAL_COMPONENTE AS CodigoProduto, COMPONENTE.CD_IDENTIFICACAO AS CodigoIdentificacao, " &
            "COMPOSICAO.NR_QUANTIDADE AS Quantidade, COMPOSICAO.NR_PERDA AS PorcentagemPerda FROM DBO.TBL_MATERIAIS_COMPOSICAO COMPOSICAO " &
            "INNER JOIN DBO.TBL_MATERIAIS COMPONENTE ON COMPONENTE.CD_MATERIAL = COMPOSICAO.CD_MATERIAL_COMPONENTE ORDER BY COMPOSICAO.CD_MATERIAL_COMPONENTE")
    End Function

    ''' <summary>The unit conversions of the items that the period's sources list.</summary>
    Private Function RetornarListaProdutosBloco220(filtro As String, blocoK As Boolean, pdv As Boolean) As List(Of ProdutoBloco220)
        Return RepositorioBaseEmpresarial.ObterInstancia.BuscarTodosPorQuery(Of ProdutoBloco220)(
            "SELECT CD_MATERIAL, CD_MATERIAL AS CodigoProduto, DS_UNIDADE AS UnidadeConversao, NR_FATOR_CONVERSAO AS FatorConversao, DS_CODIGO_BARRAS AS CodigoBarra " &
            String.Format("FROM DBO.TBL_UNIDADE_TRIBUTAVEL WHERE CD_MATERIAL IN (SELECT CD_MATERIAL FROM ({0}) ITENS) ORDER BY CD_MATERIAL, DS_UNIDADE", SqlItensPeriodo("CD_MATERIAL", filtro, blocoK, pdv)))
    End Function

    ''' <summary>
    ''' The inventory items with stock that the period query did not list, with the columns of the
    ''' H010 fallback query.
    ''' </summary>
    Private Function RetornarSqlPesquisaInventarioSemBlocoK(filtro As String, sqlPeriodo As String) As String
        Return "SELECT CD_MATERIAL, DS_MATERIAL, CD_IDENTIFICACAO, ISNULL(CD_CODBARRA,'') AS CD_CODBARRA, ISNULL(CD_IMPORTACAO,'') AS CD_IMPORTACAO, ISNULL(DS_UNIDADE_ABREVIATURA, '') AS DS_UNIDADE_ABREVIATURA, ISNULL(CD_TIPO_ITEM,'') AS CD_TIPO_ITEM, ISNULL(CD_NCM,'') AS CD_NCM, ISNULL(CD_EX,'') AS CD_EX, ISNULL(CD_GENERO,'') AS CD_GENERO, AL_ICMS_DENTRO_UF, ISNULL(CD_CEST,'') AS CD_CEST " &
            String.Format("FROM DBO.SEL_EXPORTA_SPED_FISCAL_H010 WHERE {0} AND (NR_ESTOQUE_POSICAO > 0) AND CD_MATERIAL NOT IN (SELECT PERIODO.CD_MATERIAL FROM ({1}) PERIODO)", filtro, sqlPeriodo)
    End Function

    ''' <summary>The items of the period's production orders, in the 13 columns of the 0200 query.</summary>
    Private Function ObterSQLRegistros0200OrdemProducao() As String
        Return String.Format("SELECT CD_MATERIAL, DS_MATERIAL, CD_IDENTIFICACAO, ISNULL(CD_CODBARRA,'') AS CD_CODBARRA, ISNULL(CD_IMPORTACAO,'') AS CD_IMPORTACAO, ISNULL(DS_UNIDADE_ABREVIATURA, '') AS DS_UNIDADE_ABREVIATURA, ISNULL(CD_TIPO_ITEM,'') AS CD_TIPO_ITEM, ISNULL(CD_NCM,'') AS CD_NCM, ISNULL(CD_EX,'') AS CD_EX, ISNULL(CD_GENERO,'') AS CD_GENERO, AL_ICMS_DENTRO_UF, CD_CEST, DS_MATERIAL_NF FROM DBO.SEL_EXPORTA_SPED_FISCAL_ORDEM_PRODUCAO_REG0200 WHERE ({0})", Filtro)
    End Function

    ''' <summary>Takes the characters that are neither letters nor digits off both ends: "-PARAFUSO M6." gives "PARAFUSO M6".</summary>
    Private Function RemoveCaracteresEspecieiasInicioFim(texto As String) As String
        Return Regex.Replace(If(texto, ""), "^[^\p{L}\p{N}]+|[^\p{L}\p{N}]+$", "")
    End Function

End Class
