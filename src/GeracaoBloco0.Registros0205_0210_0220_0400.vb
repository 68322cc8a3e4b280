' Builds the pipe-delimited lines of the SPED Block 0 records 0205, 0210, 0220 and 0400 as part of
' the GeracaoBloco0 partial class. Record 0205 comes from a product's change logs, after
' RetornaLogsAnteriores fills in the paired description or barcode log from the log repository.
' Records 0210 and 0220 come from item lists, and 0220 also passes each unit through
' RegistrarUnidade0190. The 0205, 0210 and 0220 builders return strings for the caller to place,
' while GerarRegistros0400 reads a recordset and appends straight into the shared TextSped. Every
' builder except GerarLinhasBloco205Auxiliar adds the lines it emits to a shared per-record
' counter field.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.VisualBasic.ApplicationServices
Imports TalneTix.BD.Repositorio
Imports TalneTix.Entities.Entities
Imports TalneTix.DBO
Imports System.Windows.Forms

Partial Public Class GeracaoBloco0

    ''' <summary>
    ''' Acts only when the list holds exactly one log, so a single-field change is completed with
    ''' its companion field; lists of zero or several logs come back untouched. Any log found is
    ''' added to the list passed in, which is also the list returned.
    ''' </summary>
    Private Function RetornaLogsAnteriores(ByRef logAlteracao As List(Of ProdutoLog)) As List(Of ProdutoLog)
        ' Log repository instance, separate from the ObterInstancia repository used for barcode
        ' lookups in GerarLinhasBloco220.
        Dim Repositorio = RepositorioBaseEmpresarial.ObterInstanciaLog

        ' With a single entry, one of the two fields is known to be present, so at most one query
        ' runs.
        If logAlteracao.Count = 1 Then
            'Valida descrição produtos venda
            If logAlteracao.Where(Function(x) x.NomeCampoAlterado = "txt_Material_Venda").Count = 0 Then
                ' The single log is not a description change, so the matching description log for
                ' the same product is fetched; a Nothing result leaves the list as it was.
                Dim log As ProdutoLog = Repositorio.BuscarPorQuery(Of ProdutoLog)(RetornarSqlPesquisaLogsFaltando(logAlteracao.First.CodigoProduto, "txt_Material_Venda"))
                If Not IsNothing(log) Then logAlteracao.Add(log)
            Else
                'Valida código de barras
                If logAlteracao.Where(Function(x) x.NomeCampoAlterado = "txt_CodBarras").Count = 0 Then
                    ' Reached only when the single log is the description change, so the product's
                    ' barcode log is fetched instead.
                    Dim log As ProdutoLog = Repositorio.BuscarPorQuery(Of ProdutoLog)(RetornarSqlPesquisaLogsFaltando(logAlteracao.First.CodigoProduto, "txt_CodBarras"))
                    If Not IsNothing(log) Then logAlteracao.Add(log)
                End If
            End If


        End If
        Return logAlteracao
    End Function

    ''' <summary>
    ''' Collapses the whole log list into at most one 0205 line, or returns an empty string for an
    ''' empty list.
    ''' </summary>
    Private Function GerarLinhasBloco205(ByRef logAlteracao As List(Of ProdutoLog), gerarBlocoAuxiliar As Boolean) As String
        If logAlteracao.Count > 0 Then

            ' Must run before the fields are read, so a change to only one field still yields both
            ' the description and the GTIN; the ByRef parameter also hands the completed list back
            ' to the caller.
            logAlteracao = RetornaLogsAnteriores(logAlteracao)

            Dim _builderLoop = New StringBuilder()

            ' Uses the previous value (ValorAnterior) of the first description log in list order,
            ' trimmed; with no description log the field stays empty.
            Dim descricaoComplementar = If(logAlteracao.Where(Function(x) x.NomeCampoAlterado = "txt_Material_Venda").Count <= 0, "", Trim(logAlteracao.Where(Function(x) x.NomeCampoAlterado = "txt_Material_Venda").Select(Function(x) x.ValorAnterior).First()))

            _builderLoop.Append("|") ' Separador
            _builderLoop.Append("0205") ' Codigo Registro 1
            _builderLoop.Append("|") ' Separador 2
            _builderLoop.Append(descricaoComplementar) ' Descrição complementar
            _builderLoop.Append("|") 'Separador 4
            ' Both period dates come from the first log in the list, written as two-digit day,
            ' two-digit month and four-digit year with no separators.
            _builderLoop.Append(Format(logAlteracao.First().DataLog, "ddMMyyyy")) ' Data Inicio
            _builderLoop.Append("|") 'Separador 4
            _builderLoop.Append(Format(logAlteracao.First().DataLog, "ddMMyyyy")) ' Data Final
            _builderLoop.Append("|") 'Separador 4
            ' Same rule as the description: the previous barcode value of the first barcode log,
            ' trimmed, or an empty field.
            _builderLoop.Append(If(logAlteracao.Where(Function(x) x.NomeCampoAlterado = "txt_CodBarras").Count <= 0, "", Trim(logAlteracao.Where(Function(x) x.NomeCampoAlterado = "txt_CodBarras").Select(Function(x) x.ValorAnterior).First()))) 'Gtin
            _builderLoop.Append("|") 'Separador 6
            ' A description log with previous value " ABC " and no barcode log gives
            ' "|0205|ABC|<date>|<date>||" followed by a line break.
            _builderLoop.AppendLine()


            ' Counted once per non-empty line; the empty-list path leaves the counter unchanged.
            Me._TotalLinhasRegistro0205 += 1
            GerarLinhasBloco205 = _builderLoop.ToString
        Else
            GerarLinhasBloco205 = ""
        End If
    End Function

    ''' <summary>
    ''' Writes a 0205 line from one log whose previous value is the GTIN; it updates no line
    ''' counter.
    ''' </summary>
    Private Function GerarLinhasBloco205Auxiliar(ByRef logAlteracao As ProdutoLog)
        Dim Builder = New StringBuilder
        Builder.Append("|") ' Separador
        Builder.Append("0205") ' Codigo Registro
        Builder.Append("|") ' Separador
        ' Two separators in a row leave the description field empty.
        Builder.Append("|") ' Separador
        Builder.Append(Format(logAlteracao.DataLog, "ddMMyyyy")) ' Data Inicio
        Builder.Append("|") ' Separador
        Builder.Append(Format(logAlteracao.DataLog, "ddMMyyyy")) ' Data Final
        Builder.Append("|") ' Separador
        Builder.Append(Trim(logAlteracao.ValorAnterior)) ' Gtin
        Builder.Append("|") ' Separador
        Builder.AppendLine()
        GerarLinhasBloco205Auxiliar = Builder.ToString
    End Function

    ''' <summary>
    ''' Emits one 0220 line per item; the counter is raised by the list size before the loop, since
    ''' every item yields exactly one line.
    ''' </summary>
    Private Function GerarLinhasBloco220(ByRef produtos As List(Of ProdutoBloco220), versaoLayout As String)
        Dim Builder = New StringBuilder


        Me._TotalLinhasRegistro0220 += produtos.Count

        For Each produto In produtos
            Builder.Append("|") ' Separador

            Builder.Append("0220") ' Codigo Registro

            Builder.Append("|") ' Separador 1

            ' Runs of spaces become one and the ends are trimmed before registration, so "CX  12 "
            ' is passed as "CX 12"; the value RegistrarUnidade0190 returns is what gets written.
            Builder.Append(RegistrarUnidade0190(Trim(Regex.Replace(produto.UnidadeConversao, " +", " ")))) ' Unidade de conversão

            Builder.Append("|") ' Separador 2

            ' With "." as group separator and "," as decimal mark, 1234.5 formats as
            ' "1.234,500000" and loses its dots to become "1234,500000".
            Builder.Append(Replace(Format(produto.FatorConversao, "#,######0.000000"), ".", "")) ' Fator de conversão

            Builder.Append("|") ' Separador 3

            ' The barcode field exists only from layout "016" on; the comparison is between
            ' strings, so it works for zero-padded three-digit codes ("015" fails, "016" and "017"
            ' pass).
            If versaoLayout >= "016" Then

                ' A 13-character barcode is replaced by DS_CODIGO_BARRAS from
                ' TBL_UNIDADE_TRIBUTAVEL for the product, costing one query per such item; any
                ' other length, empty included, is written as it is.
                If Len(produto.CodigoBarra) = 13 Then

                    Dim sql = New StringBuilder

                    sql.AppendLine("SELECT DS_CODIGO_BARRAS FROM DBO.TBL_UNIDADE_TRIBUTAVEL ")
                    sql.AppendLine($"WHERE DBO.TBL_UNIDADE_TRIBUTAVEL.CD_MATERIAL = {produto.CodigoProduto} ")
                    Dim codigoDeBarras = RepositorioBaseEmpresarial.ObterInstancia.BuscarPorQuery(sql.ToString)

                    ' No row found leaves the barcode field empty while keeping the separator.
                    If codigoDeBarras IsNot Nothing Then
                        Builder.Append(codigoDeBarras.DS_CODIGO_BARRAS) 'código de barra
                    Else
                        Builder.Append("")
                    End If
                Else
                    Builder.Append(produto.CodigoBarra) 'código de barra
                End If

                Builder.Append("|") ' Separador 4
            End If

            Builder.AppendLine()
        Next

        Return Builder.ToString
    End Function

    ''' <summary>
    ''' Emits one 0210 composition line per item, with the flag choosing CodigoIdentificacao or
    ''' CodigoProduto as the item code.
    ''' </summary>
    Private Function GerarLinhasBloco210(ByRef produtos As List(Of ProdutoBloco210), utilizarCodigoIdentificacao As Boolean)

        Dim Builder = New StringBuilder

        Me._TotalLinhasRegistro0210 += produtos.Count

        For Each produto In produtos
            Builder.Append("|") ' Separador

            Builder.Append("0210") ' Codigo Registro

            Builder.Append("|") ' Separador 1

            Builder.Append(If(utilizarCodigoIdentificacao, produto.CodigoIdentificacao, produto.CodigoProduto)) ' Codigo do Item de Composição

            Builder.Append("|") ' Separador 2

            ' The quantity is converted to Double and given six decimals with dots stripped, so
            ' 2.5 becomes "2,500000" under "," as the decimal mark.
            Builder.Append(Replace(Format(CType(produto.Quantidade, Double), "#,###0.000000"), ".", "")) ' Quantidade de Item de Composição

            Builder.Append("|") ' Separador 3

            ' Losses get three decimals by the same rule, so 1.25 becomes "1,250".
            Builder.Append(Replace(Format(produto.PorcentagemPerda, "#,###0.000"), ".", "")) ' Perdas

            Builder.Append("|") ' Separador 4

            Builder.AppendLine()

        Next

        Return Builder.ToString
    End Function

    ''' <summary>
    ''' Writes one 0400 line per distinct nature key into TextSped, showing progress on ProgressBar
    ''' and counting lines in TotalLinhasRegistro0400.
    ''' </summary>
    Private Sub GerarRegistros0400()
        TbExportarNaturezas.ActiveConnection = CnBanco
        ' A client-side cursor makes ADO's RecordCount reliable, which the row check and the
        ' progress bar maximum below depend on.
        TbExportarNaturezas.CursorLocation = ADODB.CursorLocationEnum.adUseClient

        Dim SQL As String = ""

        ' Without X_PDV, the query unions four sources; the X_C170_MODELO_55 setting decides
        ' whether the C170 service source is included and whether CD_SINTEGRA 55 stays in the
        ' billing and issued-note sources.
        If X_PDV = False Then
            If TbConfiguracoes.Fields("X_C170_MODELO_55").Value Then
                ' Every SELECT embeds the same Filtro and drops CD_SINTEGRA 8, 57 and 21; UNION
                ' removes duplicate rows across sources, and the final ORDER BY sorts the combined
                ' result by DS_CFOP, which the run detection in the loop below relies on.
                SQL = "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_ITENS " &
                                  "     WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) UNION " &
                              "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_SERVICOS_C170 " &
                                  "     WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) UNION " &
                              "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_COMPRAS_ENTRADAS_ITENS " &
                                  "WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) UNION " &
                              "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_EMITIDAS_ITENS " &
                                  "        WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) " &
                              "GROUP BY DS_CFOP, " &
                                        "DS_NATUREZA, " &
                                        "DS_EXTENSAO_CONTABIL, " &
                                        "DS_EXTENSAO_CONTABIL_AVISTA, " &
                                        "DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                        "CD_TIPO_PAGAMENTO " &
                               "ORDER BY DS_CFOP"
            Else
                ' Same union without the C170 service source, with CD_SINTEGRA 55 also excluded
                ' from the billing and issued-note sources.
                SQL = "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_ITENS " &
                                  "     WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 55) AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) UNION " &
                              "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_COMPRAS_ENTRADAS_ITENS " &
                                  "WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) UNION " &
                              "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                      "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                      "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                      "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                      "CD_TIPO_PAGAMENTO " &
                              "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_EMITIDAS_ITENS " &
                                  "        WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 55) AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) " &
                              "GROUP BY DS_CFOP, " &
                                        "DS_NATUREZA, " &
                                        "DS_EXTENSAO_CONTABIL, " &
                                        "DS_EXTENSAO_CONTABIL_AVISTA, " &
                                        "DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                        "CD_TIPO_PAGAMENTO " &
                               "ORDER BY DS_CFOP"
            End If
        Else
            ' With X_PDV only billing sources are read: billing items plus C170 services when the
            ' model 55 setting is on.
            If TbConfiguracoes.Fields("X_C170_MODELO_55").Value Then
                SQL = "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                    "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                    "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                    "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                    "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                    "CD_TIPO_PAGAMENTO " &
                             "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_ITENS " &
                                 "WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) UNION " &
                             "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                    "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                    "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                    "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                    "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                    "CD_TIPO_PAGAMENTO " &
                             "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_SERVICOS_C170 " &
                                 "     WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) " &
                             "GROUP BY DS_CFOP, " &
                                       "DS_NATUREZA, " &
                                       "DS_EXTENSAO_CONTABIL, " &
                                       "DS_EXTENSAO_CONTABIL_AVISTA, " &
                                       "DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                       "CD_TIPO_PAGAMENTO " &
                              "ORDER BY DS_CFOP"
            Else
                ' Billing items alone, also excluding CD_SINTEGRA 55.
                SQL = "SELECT DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                    "ISNULL(DS_CFOP,'') AS DS_CFOP, " &
                                    "ISNULL(DS_NATUREZA,'') AS DS_NATUREZA, " &
                                    "ISNULL(DS_EXTENSAO_CONTABIL,'') AS DS_EXTENSAO_CONTABIL, " &
                                    "ISNULL(DS_EXTENSAO_CONTABIL_AVISTA,'') AS DS_EXTENSAO_CONTABIL_AVISTA, " &
                                    "CD_TIPO_PAGAMENTO " &
                             "FROM DBO.SEL_EXPORTA_SPED_FISCAL_NOTAS_FATURAMENTO_ITENS " &
                                 "WHERE (" & Filtro & ") AND (CD_SINTEGRA <> 55) AND (CD_SINTEGRA <> 8) AND (CD_SINTEGRA <> 57) AND (CD_SINTEGRA <> 21) " &
                             "GROUP BY DS_CFOP, " &
                                       "DS_NATUREZA, " &
                                       "DS_EXTENSAO_CONTABIL, " &
                                       "DS_EXTENSAO_CONTABIL_AVISTA, " &
                                       "DS_EXTENSAO_CONTABIL_FR_PGTO, " &
                                       "CD_TIPO_PAGAMENTO " &
                              "ORDER BY DS_CFOP"
            End If
        End If

        ' Holds the key of the last line written; starting empty means a first row whose key is
        ' also empty writes nothing.
        Dim Natureza As String = ""
        Funcoes.Abrir_RecordSet(TbExportarNaturezas, SQL)

        ' An empty result leaves the progress bar hidden and writes no 0400 line.
        If TbExportarNaturezas.RecordCount > 0 Then
            ProgressBar.Visible = True
            ProgressBar.Value = 0
            ProgressBar.Maximum = TbExportarNaturezas.RecordCount

            Dim Dado As String = String.Empty

            While Not TbExportarNaturezas.EOF
                ' The key starts as the CFOP without dots, so "5.102" becomes "5102".
                Dado = Trim(Replace(TbExportarNaturezas.Fields("DS_CFOP").Value, ".", ""))

                ' With X_C170_EXTENSAO_CTB the key gets a suffix: DS_EXTENSAO_CONTABIL_FR_PGTO
                ' when not null, otherwise chosen by CD_TIPO_PAGAMENTO, where 0 takes the cash
                ' extension, 1 or 2 take DS_EXTENSAO_CONTABIL, and any other value adds nothing.
                ' For example, "5102" with suffix "01" gives "510201".
                If TbConfiguracoes.Fields("X_C170_EXTENSAO_CTB").Value Then
                    If Not IsDBNull(TbExportarNaturezas.Fields("DS_EXTENSAO_CONTABIL_FR_PGTO").Value) Then
                        Dado = Dado & TbExportarNaturezas.Fields("DS_EXTENSAO_CONTABIL_FR_PGTO").Value
                    Else
                        Select Case TbExportarNaturezas.Fields("CD_TIPO_PAGAMENTO").Value
                            Case 0
                                Dado = Dado & TbExportarNaturezas.Fields("DS_EXTENSAO_CONTABIL_AVISTA").Value
                            Case 1
                                Dado = Dado & TbExportarNaturezas.Fields("DS_EXTENSAO_CONTABIL").Value
                            Case 2
                                Dado = Dado & TbExportarNaturezas.Fields("DS_EXTENSAO_CONTABIL").Value
                        End Select
                    End If
                End If

                ' Compared only with the previous row's key, so a line is written at the start of
                ' each run of equal keys, and DS_NATUREZA comes from the first row of that run.
                If Not Natureza = Dado Then
                    TextSped.Append("|") ' Separador 1 
                    TextSped.Append("0400") ' Codigo Registro
                    TextSped.Append("|") ' Separador 1
                    Natureza = Dado
                    ' Spaces are removed only in the written code; the comparison above uses the
                    ' key with its spaces kept.
                    TextSped.Append(Trim(Replace(Dado, " ", "")))
                    TextSped.Append("|") ' Separador 3
                    TextSped.Append(TbExportarNaturezas.Fields("DS_NATUREZA").Value)
                    TextSped.Append("|") ' Separador 4
                    TextSped.AppendLine()
                    TotalLinhasRegistro0400 += 1
                End If
                Dado = String.Empty
                ' Steps once per record, so the bar reaches its RecordCount maximum when the loop
                ' ends.
                ProgressBar.Value += 1
                TbExportarNaturezas.MoveNext()

            End While
        End If

    End Sub

End Class
