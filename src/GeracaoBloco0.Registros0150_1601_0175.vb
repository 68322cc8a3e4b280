' Builds SPED text records into the shared TextSped buffer: 0150 participant lines for customers
' of settled invoices, and 0175 lines for logged changes to participant fields. Both writers read
' ParametroPesquisa (company, branch, period), append pipe-delimited fields in a fixed order, end
' each record with a line break and bump their own line counter, which the class keeps next to
' TextSped. The 0150 writer runs only when the branch's SPED configuration enables Gerar1601. A
' separate helper returns SQL text that lists recipients of service transport documents, with a
' caller-supplied WHERE filter.
Imports System.Text
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports Microsoft.VisualBasic.ApplicationServices
Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.Utilitarios.Enums
Imports Mivorio.Empresarial.Integracao.Tributario.Utilitarios
Imports Mivorio.Empresarial.BD.Tabelas.ContasAPagar
Imports Ninject

Partial Public Class GeracaoBloco0


    ''' <summary>
    ''' Writes one 0150 line per distinct participant among the period's invoices, or nothing when
    ''' Gerar1601 is off.
    ''' </summary>
    Private Sub GerarBloco16010150()

        ' Each service gets its own BancoContexto resolved from the IoC kernel.
        Dim _configuracao = (New Mivorio.Empresarial.Negocios.Cadastros.BuscaFilialServico(Mivorio.Empresarial.Negocios.IoC.Kernel.Get(Of BancoContexto)()).BuscarConfiguracaoEmpresaSped(ParametroPesquisa.CodigoFilial, ParametroPesquisa.CodigoEmpresa))

        If _configuracao.Gerar1601 Then

            ' The company, branch and Baixada status checks run in memory, after the whole
            ' period's result is fetched.
            Dim _listaNotas = (New Mivorio.Empresarial.Repositorio.Faturamentos.FaturamentoServicoBusca(Mivorio.Empresarial.Negocios.IoC.Kernel.Get(Of BancoContexto)()).ObterNotaFiscalPeriodoBaixadas(ParametroPesquisa.DataInicio, ParametroPesquisa.DataFinal)).Where(Function(x) x.CodigoEmpresa = ParametroPesquisa.CodigoEmpresa AndAlso x.CodigoFilial = ParametroPesquisa.CodigoFilial AndAlso x.Status = Faturamento.EStatusLancamento.Baixada).ToList

            ' Grouping by entity code collapses several invoices of one customer into one line,
            ' and every field is read from the group's first invoice, which always exists.
            For Each _itens In _listaNotas.GroupBy(Function(x) x.Entidade.Codigo)
                TextSped.Append("|")
                TextSped.Append("0150")
                TextSped.Append("|")
                ' Stripping punctuation turns "12.345.678/0001-90" into 14 digits; the stripped
                ' document also fills the first field.
                Dim _documento As String = _itens(0).Entidade.NumeroCPFCNPJ.Replace(".", "").Replace("/", "").Replace("-", "")
                TextSped.Append(_documento)
                TextSped.Append("|")
                TextSped.Append(Funcoes.RemoveAcentosECaracteresEspeciais(_itens(0).Entidade.Nome).Replace("|", ""))
                TextSped.Append("|")
                ' A country code of zero or less leaves the field empty.
                If _itens(0).Pais.CodigoBacen > 0 Then
                    TextSped.Append(_itens(0).Pais.CodigoBacen)
                End If
                TextSped.Append("|")
                ' More than 11 digits is a CNPJ and fills the CNPJ field; a CPF fills the CPF field.
                TextSped.Append(If(Len(_documento) > 11, _documento, ""))
                TextSped.Append("|")
                ' Documents of 11 or fewer digits go here, so exactly one of the two document
                ' fields is filled.
                TextSped.Append(If(Len(_documento) > 11, "", _documento))
                TextSped.Append("|")
                ' An exemption text of "ISENTO" (after trimming) leaves the field empty; any other
                ' value is written without its punctuation.
                If _itens(0).Entidade.InscricaoEstadual.Trim <> "ISENTO" Then
                    TextSped.Append(_itens(0).Entidade.InscricaoEstadual.Replace(".", "").Replace("-", "").Replace("/", ""))
                End If
                TextSped.Append("|")
                TextSped.Append(_itens(0).Cidade.CodigoRais)
                TextSped.Append("|")
                'Suframa
                TextSped.Append("|")
                ' Pipes are removed before truncating to 60 characters, since a pipe inside a
                ' value would shift every later field.
                TextSped.Append(Left(Funcoes.RemoveAcentosECaracteresEspeciais(_itens(0).Entidade.Endereco.Replace("|", "")), 60))
                TextSped.Append("|")
                TextSped.Append(_itens(0).Entidade.NumeroEndereco)
                TextSped.Append("|")
                ' The first check keeps Trim from running on Nothing; whitespace-only complements
                ' are left out.
                If Not String.IsNullOrEmpty(_itens(0).Entidade.DescricaoComplemento) AndAlso Not String.IsNullOrEmpty(_itens(0).Entidade.DescricaoComplemento.Trim()) Then
                    TextSped.Append(Left(Funcoes.RemoveAcentosECaracteresEspeciais(_itens(0).Entidade.DescricaoComplemento.Replace("|", "")), 60))
                End If
                TextSped.Append("|")
                TextSped.Append(Left(Funcoes.RemoveAcentosECaracteresEspeciais(_itens(0).Entidade.Bairro.Replace("|", "")), 60))
                TextSped.Append("|")
                TextSped.AppendLine()
                ' Counts written 0150 lines for the caller.
                _TotalLinhasRegistro0150 += 1
            Next

        End If

    End Sub

    ''' <summary>
    ''' The filter's bare CD_FILIAL and CD_EMPRESA are qualified with the freight OS table, so
    ''' "CD_FILIAL = 1" becomes "TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_FILIAL = 1".
    ''' </summary>
    Private Function GerarConsultaCteOs150(filtro As String) As String

        Dim _ComandoSQL As New StringBuilder

        _ComandoSQL.AppendLine("SELECT TBL_ENTIDADES.CD_ENTIDADE, TBL_ENTIDADES.DS_ENTIDADE, TBL_ENDERECO_PAIS.CD_PAIS_BACEN, TBL_ENTIDADES.NR_CPFCNPJ, TBL_ENTIDADES.NR_IE, ")
        _ComandoSQL.AppendLine("TBL_ENTIDADES.NR_IE_PRODUTOR_RURAL, TBL_ENDERECO_CIDADES.CD_RAIS, TBL_ENTIDADES.NR_IE_SUFRAMA, TBL_ENTIDADES.DS_ENDERECO, TBL_ENTIDADES.NR_NUMERO,")
        _ComandoSQL.AppendLine("TBL_ENTIDADES.DS_COMPLEMENTO, TBL_ENTIDADES.DS_BAIRRO")

        _ComandoSQL.AppendLine("FROM TBL_EMPRESAS_FILIAIS_SERIE_NOTAS WITH (NOLOCK) INNER JOIN ")
        _ComandoSQL.AppendLine("TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS WITH (NOLOCK) ON")
        _ComandoSQL.AppendLine("TBL_EMPRESAS_FILIAIS_SERIE_NOTAS.CD_SERIE = TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_SERIE_NF LEFT OUTER JOIN")

        ' The entity, city, state and country joins form one nested group, and the ON on the
        ' following lines left-joins that group to the recipient, so documents without a match
        ' still yield rows with null entity columns.
        _ComandoSQL.AppendLine("TBL_ENTIDADES WITH (NOLOCK) INNER JOIN")
        _ComandoSQL.AppendLine("TBL_ENDERECO_CIDADES WITH (NOLOCK) ON TBL_ENTIDADES.CD_CIDADE = TBL_ENDERECO_CIDADES.CD_CIDADE INNER JOIN")
        _ComandoSQL.AppendLine("TBL_ENDERECO_ESTADOS WITH (NOLOCK) ON TBL_ENDERECO_CIDADES.CD_ESTADO = TBL_ENDERECO_ESTADOS.CD_ESTADO INNER JOIN")
        _ComandoSQL.AppendLine("TBL_ENDERECO_PAIS WITH (NOLOCK) ON TBL_ENDERECO_ESTADOS.CD_PAIS = TBL_ENDERECO_PAIS.CD_PAIS ON")
        _ComandoSQL.AppendLine("TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_DESTINATARIO = TBL_ENTIDADES.CD_ENTIDADE")
        _ComandoSQL.AppendLine(String.Format("WHERE {0}", filtro.Replace("CD_FILIAL", "TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_FILIAL").Replace("CD_EMPRESA", "TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_EMPRESA")))

        ' Status, emission date, company and branch are grouped too, so HAVING can test status; a
        ' recipient appears once per distinct combination, not once overall.
        _ComandoSQL.AppendLine("GROUP BY TBL_ENTIDADES.CD_ENTIDADE, TBL_ENTIDADES.DS_ENTIDADE, TBL_ENDERECO_PAIS.CD_PAIS_BACEN, TBL_ENTIDADES.NR_CPFCNPJ,")
        _ComandoSQL.AppendLine("TBL_ENTIDADES.NR_IE, TBL_ENDERECO_CIDADES.CD_RAIS, TBL_ENTIDADES.NR_IE_SUFRAMA, TBL_ENTIDADES.DS_ENDERECO,")
        _ComandoSQL.AppendLine("TBL_ENTIDADES.NR_NUMERO, TBL_ENTIDADES.DS_COMPLEMENTO, TBL_ENTIDADES.DS_BAIRRO,")
        _ComandoSQL.AppendLine("TBL_EMPRESAS_FILIAIS_SERIE_NOTAS.CD_SINTEGRA, TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_STATUS,")
        _ComandoSQL.AppendLine("TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.DT_EMISSAO, TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_EMPRESA,")
        _ComandoSQL.AppendLine("TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_FILIAL, TBL_ENTIDADES.NR_IE_PRODUTOR_RURAL")

        ' Only rows whose status is 2 survive.
        _ComandoSQL.AppendLine("HAVING (TBL_TRANSPORTES_CONHECIMENTO_FRETE_OS.CD_STATUS = 2)")

        Return _ComandoSQL.ToString

    End Function

    ''' <summary>
    ''' Writes one 0175 line per log entry, in list order.
    ''' </summary>
    Private Sub GerarRegistros0175(logs As List(Of ParticipanteBloco175Log))
        For Each _log In logs
            ' Changes whose old exemption value is exactly "ISENTO" are skipped and not counted.
            If _log.NomeCampo = "txt_IE" AndAlso _log.ValorAnterior = "ISENTO" Then
                Continue For
            Else
                TextSped.Append("|")
                TextSped.Append("0175")
                TextSped.Append("|")
                ' The date is written as day, month and four-digit year with no separators.
                TextSped.Append(Format(_log.DataLog, "ddMMyyyy")) 'DATA DA ALTERAÇÃO.
                TextSped.Append("|")
                ' A field name not listed here writes an empty code between the pipes.
                Select Case _log.NomeCampo
                    Case "txt_Entidade"
                        TextSped.Append("03")
                    Case "COD_PAIS"
                        TextSped.Append("04")
                    Case "txt_NrCNPJ"
                        ' This overwrites ValorAnterior on the caller's log object, not a copy.
                        _log.ValorAnterior = _log.ValorAnterior.Replace(".", "").Replace("-", "").Replace("/", "")
                        ' The new value's digit count picks the code: "123.456.789-01" has 11
                        ' digits and gives 06, while 14 CNPJ digits give 05.
                        TextSped.Append(If(Len(_log.ValorAtual?.Replace(".", "").Replace("-", "").Replace("/", "")) > 11, "05", "06"))
                    Case "txt_IE"
                        _log.ValorAnterior = _log.ValorAnterior.Replace(".", "").Replace("-", "").Replace("/", "")
                        TextSped.Append("07")
                    Case "COD_MUN"
                        TextSped.Append("08")
                    Case "txt_Suframa"
                        TextSped.Append("09")
                    Case "txt_Endereco"
                        TextSped.Append("10")
                    Case "txt_Numero"
                        TextSped.Append("11")
                    Case "txt_Complemento"
                        TextSped.Append("12")
                    Case "txt_Bairro"
                        TextSped.Append("13")
                End Select
                TextSped.Append("|")

                ' The old value is cut to its first 100 characters, then trimmed; a blank one is
                ' written as the fixed text.
                If Trim(_log.ValorAnterior) <> "" Then
                    TextSped.Append(Trim(Mid(_log.ValorAnterior, 1, 100)))
                Else
                    TextSped.Append("SEM INFORMACAO ANTERIOR")
                End If
                TextSped.Append("|")
                TextSped.AppendLine()
                ' Counts written 0175 lines for the caller.
                _TotalLinhasRegistro0175 += 1
            End If
        Next
    End Sub

End Class
