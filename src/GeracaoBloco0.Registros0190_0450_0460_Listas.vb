Imports System.Text
Imports System.Text.RegularExpressions
Imports ADODB

Partial Public Class GeracaoBloco0

    ''' <summary>The units that the file's 0200 and 0220 lines name.</summary>
    Private ReadOnly UnidadesArquivo As New HashSet(Of String)

    ''' <summary>Notes a unit that a 0200 or 0220 line names, so that 0190 lists it, and returns it.</summary>
    Private Function RegistrarUnidade0190(unidade As String) As String
        UnidadesArquivo.Add(unidade)
        Return unidade
    End Function

    ''' <summary>
    ''' 0190: one line per unit that the 0200 and 0220 lines name. They are written first, so the
    ''' 0190 lines go in at the position taken before them.
    ''' </summary>
    Private Sub GerarRegistros0190(posicao As Integer)
        StatusBar.Text = "Aguarde... Pesquisando Unidades de Medida."
        Application.DoEvents()
        If UnidadesArquivo.Count = 0 Then Return
        Dim unidades = UnidadesArquivo.ToArray
        Dim sql = String.Format("SELECT DS_UNIDADE_ABREVIATURA, DS_UNIDADE FROM DBO.TBL_MATERIAIS_UNIDADES WHERE DS_UNIDADE_ABREVIATURA IN ({0}) ORDER BY DS_UNIDADE_ABREVIATURA", String.Join(", ", unidades.Select(Function(u) "?")))
        TbExportarUnidades = RepositorioBaseEmpresarial.ObterInstancia.Consultar(sql, unidades)
        Dim linhas As New StringBuilder
        While Not TbExportarUnidades.EOF
            linhas.Append("|0190|")
            linhas.Append(Trim(Regex.Replace(TbExportarUnidades.Fields("DS_UNIDADE_ABREVIATURA").Value, " +", " ")))
            linhas.Append("|")
            linhas.Append(RemoveAcentosECaracteresEspeciais(TbExportarUnidades.Fields("DS_UNIDADE").Value))
            linhas.Append("|")
            linhas.AppendLine()
            _TotalLinhasRegistro0190 += 1
            TbExportarUnidades.MoveNext()
        End While
        TbExportarUnidades.Close()
        TextSped.Insert(posicao, linhas.ToString)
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

    ''' <summary>The unit conversions of the items that the given query lists.</summary>
    Private Function RetornarListaProdutosBloco220(sqlItens As String) As List(Of ProdutoBloco220)
        Return RepositorioBaseEmpresarial.ObterInstancia.BuscarTodosPorQuery(Of ProdutoBloco220)(
            "SELECT CD_MATERIAL, CD_MATERIAL AS CodigoProduto, DS_UNIDADE AS UnidadeConversao, NR_FATOR_CONVERSAO AS FatorConversao, DS_CODIGO_BARRAS AS CodigoBarra " &
            String.Format("FROM DBO.TBL_UNIDADE_TRIBUTAVEL WHERE CD_MATERIAL IN (SELECT CD_MATERIAL FROM ({0}) ITENS) ORDER BY CD_MATERIAL, DS_UNIDADE", sqlItens))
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
