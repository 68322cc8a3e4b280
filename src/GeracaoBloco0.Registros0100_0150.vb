' Writes the accountant record 0100 and the participant records 0150 as pipe-delimited lines into
' the shared TextSped builder, reading the accountant from the TbConfiguracoes recordset and the
' participants from TbExportarParticipantes. GerarRegistros0150_0175 builds one SQL text from the
' participant sources and uses it twice: once to fetch the 0175 log entries and once to open the
' participant recordset. It then writes each participant's 0150 line followed at once by that
' participant's 0175 lines, and calls GerarBloco16010150 after the loop. Each written line bumps
' _TotalLinhasRegistro0100 or _TotalLinhasRegistro0150, and StatusBar and ProgressBar are updated
' along the way.
Imports Mivorio.Empresarial
Imports System.Text.RegularExpressions
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.IntegracaoTributario

Partial Public Class GeracaoBloco0


    ''' <summary>
    ''' Writes exactly one 0100 line per call and adds one to its counter. The document number is
    ''' written exactly as the caller passes it, while every other field comes from the
    ''' configuration recordset.
    ''' </summary>
    Public Sub GerarRegistro0100(versaoLayout As String, CpfCnpj As String, InscricaoEstadual As String)
        StatusBar.Text = "Gerando Dados do Contabilista. Abertura do Arquivo Digital."
        ' Lets the status text repaint before the string building starts.
        Application.DoEvents()

        TextSped.Append("|")
        TextSped.Append("0100")
        TextSped.Append("|")
        ' Fields read here without an IsDBNull check must hold a value. Only complement, fax and
        ' e-mail may be null, and each of those becomes an empty field.
        TextSped.Append(Left(TbConfiguracoes.Fields("DS_CONTADOR").Value, 60))
        TextSped.Append("|")
        TextSped.Append(CpfCnpj)
        TextSped.Append("|")
        TextSped.Append(TbConfiguracoes.Fields("NR_CRC_CONTADOR").Value)
        TextSped.Append("|")
        ' An empty value still gets its closing pipe, so every later field keeps its position in
        ' the line.
        TextSped.Append("")
        TextSped.Append("|")
        ' Strips the dash from the postal code, so "12345-678" is written as "12345678".
        TextSped.Append(Replace(TbConfiguracoes.Fields("NR_CEP_CONTADOR").Value, "-", ""))
        TextSped.Append("|")
        ' Collapses runs of spaces, trims, then cuts to 60 characters, so "Rua  das   Flores "
        ' becomes "Rua das Flores".
        TextSped.Append(Left(Trim(Regex.Replace(TbConfiguracoes.Fields("DS_ENDERECO_CONTADOR").Value, " +", " ")), 60))
        TextSped.Append("|")
        TextSped.Append(TbConfiguracoes.Fields("NR_NUMERO_CONTADOR").Value)
        TextSped.Append("|")

        If Not IsDBNull(TbConfiguracoes.Fields("DS_COMPLEMENTO_CONTADOR").Value) Then
            TextSped.Append(Left(TbConfiguracoes.Fields("DS_COMPLEMENTO_CONTADOR").Value, 60))
        End If
        TextSped.Append("|")
        TextSped.Append(Left(TbConfiguracoes.Fields("DS_BAIRRO_CONTADOR").Value, 60))
        TextSped.Append("|")

        ' Area code and number are joined with dashes removed, so DDD "11" and phone "3456-7890"
        ' give "1134567890". A blank phone leaves the field empty.
        If Trim(TbConfiguracoes.Fields("NR_TELEFONE_CONTADOR").Value) <> "" Then
            TextSped.Append(TbConfiguracoes.Fields("NR_DDD_CONTADOR").Value & (Replace(TbConfiguracoes.Fields("NR_TELEFONE_CONTADOR").Value, "-", "")))
        End If

        TextSped.Append("|")

        ' Fax is checked for null first and for blank second, and it reuses the phone's area code
        ' field.
        If Not IsDBNull(TbConfiguracoes.Fields("NR_FAX_CONTADOR").Value) Then
            If Trim(TbConfiguracoes.Fields("NR_FAX_CONTADOR").Value) <> "" Then
                TextSped.Append(TbConfiguracoes.Fields("NR_DDD_CONTADOR").Value & (Replace(TbConfiguracoes.Fields("NR_FAX_CONTADOR").Value, "-", "")))
            End If
        End If

        TextSped.Append("|")

        If Not IsDBNull(TbConfiguracoes.Fields("DS_EMAIL_CONTADOR").Value) Then
            ' E-mail is the only field here cut to 120 characters instead of 60.
            TextSped.Append(Left(TbConfiguracoes.Fields("DS_EMAIL_CONTADOR").Value, 120))
        End If
        TextSped.Append("|")
        TextSped.Append(TbConfiguracoes.Fields("CD_IBGE_CONTADOR").Value)
        TextSped.Append("|")
        ' The trailing pipe closes the last field before the line break ends the record.
        TextSped.AppendLine()

        _TotalLinhasRegistro0100 += 1
    End Sub

    ''' <summary>
    ''' On return, descricaoEntidade150 holds the code of the last participant written, as text. It
    ''' is left unchanged if no participant row is found.
    ''' </summary>
    Private Sub GerarRegistros0150_0175(ByRef descricaoEntidade150 As String)
        Dim DsEndereco As String
        Dim DsComplemento As String
        Dim DsBairro As String
        Dim dsEntidade As String

        ' A client-side cursor gives a real RecordCount, which the early exit and the progress bar
        ' maximum both depend on.
        TbExportarParticipantes.ActiveConnection = CnBanco
        TbExportarParticipantes.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        Dim sql As New Text.StringBuilder
        Dim lista175Log As List(Of ParticipanteBloco175Log)
        ' The normal path joins many participant sources with UNION, which drops rows whose twelve
        ' columns all match. Most sources are restricted by Filtro, and some by the user code.
        If Not X_PDV Then
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_1600 " & _
                                         "                                                WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_K " & _
                                         "                                     WHERE (CD_USUARIO = {0}) UNION", Codigo_Usuario))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_NOTAS_FATURAMENTO " & _
                                         "                     WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_NOTAS_COMPRAS_ENTRADAS " & _
                                         "                WHERE ({0}) AND (CD_STATUS = 2) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_NOTAS_FATURAMENTO_TRANSPORTADORES " & _
                                         "     WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_NOTAS_EMITIDAS_TRANSPORTADORES " & _
                                         "        WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_APONTAMENTOS_ESTOQUE " & _
                                         "                  WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_CONHECIMENTO_TRANSPORTE " & _
                                         "               WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_CONHECIMENTO_TRANSPORTE_EXPEDIDOR " & _
                                         "     WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_CONHECIMENTO_TRANSPORTE_RECEBEDOR " & _
                                         "     WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_CONHECIMENTO_TRANSPORTE_REMETENTE " & _
                                         "     WHERE ({0}) UNION", Filtro))
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_CONHECIMENTO_TRANSPORTE_OUTROS_TOMADOR" & _
                                         " WHERE ({0}) UNION", Filtro))
            ' The inventory ownership source is added only when an inventory date is set. It also
            ' ends in UNION, so the chain stays valid either way.
            If ParametroPesquisa.DataInventario IsNot Nothing Then
                sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_H010_ENTIDADE_PROPRIEDADE WHERE (CD_USUARIO = {0}) UNION", Codigo_Usuario))
            End If
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_NOTAS_EMITIDAS " & _
                                         "                              WHERE ({0}) " & _
                                         "GROUP BY CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO UNION", Filtro))
            ' Every segment before this one ends in UNION, so the text returned here must be a
            ' full SELECT that closes the statement.
            sql.AppendLine(GerarConsultaCteOs150(Filtro))
        Else
            ' The X_PDV path reads a single source with GROUP BY and no UNION chain.
            sql.AppendLine(String.Format("SELECT CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO FROM DBO.SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_NOTAS_FATURAMENTO " & _
                                           "                           WHERE ({0}) " & _
                                           "GROUP BY CD_ENTIDADE, DS_ENTIDADE, CD_PAIS_BACEN, NR_CPFCNPJ, NR_IE, NR_IE_PRODUTOR_RURAL, CD_RAIS, NR_IE_SUFRAMA, DS_ENDERECO, NR_NUMERO, DS_COMPLEMENTO, DS_BAIRRO", Filtro))

        End If

        ' The 0175 log entries are fetched once with the same query text and filtered per
        ' participant in memory inside the loop.
        lista175Log = RetornarListaLogBloco175(sql.ToString())

        ' Opens the participant recordset with the same SQL text, so it holds the same participant
        ' set the log entries were built from.
        Abrir_RecordSet(TbExportarParticipantes, sql.ToString())

        ' These four counts are used only in the early-exit test below. The K count is further
        ' limited to movement dates between the search start and end dates, formatted as
        ' yyyy-MM-dd.
        Dim QtdFiltroPDV As Long = Busca_Count("SEL_EXPORTA_SPED_FISCAL_PARTICIPANTES_VENDAS_PDV", FiltroPDV)
        Dim QtFiltroK As Long = Busca_Count("SEL_EXPORTA_SPED_FISCAL_K_REG0200", FiltroK & " AND (DT_MOVKARDEX BETWEEN " & "CONVERT(DATETIME, '" & Format(ParametroPesquisa.DataInicio, "yyyy-MM-dd") & "', 102) AND CONVERT(DATETIME, '" & Format(ParametroPesquisa.DataFinal, "yyyy-MM-dd") & "', 102))")
        Dim QtdFiltroInventario As Long = Busca_Count("SEL_EXPORTA_SPED_FISCAL_K250", Filtro)
        Dim QtdFiltroOrdemProducao As Long = Busca_Count("SEL_EXPORTA_SPED_FISCAL_K230", Filtro)

        ' Returns when there are no participants and every other count is zero. When only the
        ' participant count is zero, the next check still skips the loop, so no 0150 line is
        ' written and GerarBloco16010150 is not called.
        If TbExportarParticipantes.RecordCount = 0 And QtdFiltroPDV <= 0 And QtFiltroK <= 0 And QtdFiltroInventario <= 0 And QtdFiltroOrdemProducao <= 0 Then Exit Sub

        If TbExportarParticipantes.RecordCount > 0 Then

                    ProgressBar.Visible = True
                    ProgressBar.Value = 0
                    ' The bar maximum equals the row count, and each row adds one, so the bar is
                    ' full after the last row.
                    ProgressBar.Maximum = TbExportarParticipantes.RecordCount
                    Dim codigoEntidade As Long = 0
                    While Not TbExportarParticipantes.EOF

                        ' Kept in a local so the 0175 filter lambda below compares against the
                        ' current row's code.
                        codigoEntidade = TbExportarParticipantes.Fields("CD_ENTIDADE").Value

                        ' Removes dots, dashes and slashes, so "12.345.678/0001-99" becomes the
                        ' 14-character "12345678000199".
                        Dim CpfCnpj As String = Replace(TbExportarParticipantes.Fields("NR_CPFCNPJ").Value, ".", "")
                        CpfCnpj = Replace(CpfCnpj, "-", "")
                        CpfCnpj = Replace(CpfCnpj, "/", "")

                        Dim ie As String = Replace(TbExportarParticipantes.Fields("NR_IE").Value, ".", "")
                        ie = Replace(ie, "-", "")
                        ie = Replace(ie, "/", "")

                        'Registro  0150
                        If ie = "ISENTO" Then
                            If Not IsDBNull(TbExportarParticipantes.Fields("NR_IE_PRODUTOR_RURAL").Value) Then
                                Dim inscrEstadualProdutorRural As String = Replace(TbExportarParticipantes.Fields("NR_IE_PRODUTOR_RURAL").Value, ".", "")
                                inscrEstadualProdutorRural = Replace(inscrEstadualProdutorRural, "-", "")
                                inscrEstadualProdutorRural = Replace(inscrEstadualProdutorRural, "/", "")

                                If inscrEstadualProdutorRural = "ISENTO" Then
                                    ie = ""
                                Else
                                    ie = inscrEstadualProdutorRural
                                End If
                            Else
                                ie = ""
                            End If
                        End If


                        Dim Cnpj, Cpf As String
                        Cnpj = "" : Cpf = ""
                        ' Exactly 14 characters go to the CNPJ field. Any other length, such as an
                        ' 11-digit CPF or an empty value, goes to the CPF field, so at most one of
                        ' the two is filled.
                        If Len(CpfCnpj) = 14 Then
                            Cnpj = CpfCnpj
                            Cpf = String.Empty
                        Else
                            Cpf = CpfCnpj
                            Cnpj = String.Empty
                        End If


                        'Registro  0150
                        TextSped.Append("|")
                        TextSped.Append("0150")
                        TextSped.Append("|")
                        TextSped.Append(codigoEntidade)
                        TextSped.Append("|")

                        ' The name is space-collapsed, has pipes removed because the pipe is the
                        ' field separator, and passes through the accent and special-character
                        ' cleanup. Unlike the address, it is not truncated.
                        dsEntidade = Regex.Replace(TbExportarParticipantes.Fields("DS_ENTIDADE").Value, " +", " ")
                        dsEntidade = dsEntidade.Replace("|", "")
                        dsEntidade = RemoveAcentosECaracteresEspeciais(dsEntidade)
                        ' Overwritten on every row, so only the last participant's code survives
                        ' the loop.
                        descricaoEntidade150 = CStr(codigoEntidade)
                        TextSped.Append(dsEntidade)
                        TextSped.Append("|")
                        TextSped.Append(TbExportarParticipantes.Fields("CD_PAIS_BACEN").Value)
                        TextSped.Append("|")

                        ' A value of "0" is treated as missing and written as an empty field, and
                        ' the CPF check below does the same.
                        If Trim(Cnpj) = "" Then
                            TextSped.Append("")
                        Else
                            If Cnpj = "0" Then
                                TextSped.Append("")
                            Else
                                TextSped.Append(Cnpj)
                            End If
                        End If
                        TextSped.Append("|")

                        If Trim(Cpf) = "" Then
                            TextSped.Append("")
                        Else
                            If Cpf = "0" Then
                                TextSped.Append("")
                            Else
                                TextSped.Append(Cpf)
                            End If
                        End If

                        TextSped.Append("|")
                        TextSped.Append(Trim(ie))
                        TextSped.Append("|")
                        TextSped.Append(TbExportarParticipantes.Fields("CD_RAIS").Value)
                        TextSped.Append("|")

                        ' A numeric SUFRAMA value is zero-padded to nine digits, so 12345 becomes
                        ' "000012345". Null or non-numeric values give an empty field.
                        If IsNumeric(TbExportarParticipantes.Fields("NR_IE_SUFRAMA").Value) Then
                            TextSped.Append(Format(CDbl(TbExportarParticipantes.Fields("NR_IE_SUFRAMA").Value), "000000000"))
                        Else
                            TextSped.Append("")
                        End If

                        TextSped.Append("|")

                        ' The address gets the same cleanup as the name and is then cut to 60
                        ' characters.
                        DsEndereco = Regex.Replace(TbExportarParticipantes.Fields("DS_ENDERECO").Value, " +", " ")
                        DsEndereco = DsEndereco.Replace("|", "")
                        DsEndereco = RemoveAcentosECaracteresEspeciais(DsEndereco)
                        TextSped.Append(Left(DsEndereco, 60))
                        TextSped.Append("|")
                        TextSped.Append(TbExportarParticipantes.Fields("NR_NUMERO").Value)
                        TextSped.Append("|")

                        ' A null complement gives an empty field. Otherwise it is cleaned and cut
                        ' like the address.
                        If Not IsDBNull(TbExportarParticipantes.Fields("DS_COMPLEMENTO").Value) Then
                            DsComplemento = Regex.Replace(TbExportarParticipantes.Fields("DS_COMPLEMENTO").Value, " +", " ")
                            DsComplemento = DsComplemento.Replace("|", "")
                            DsComplemento = RemoveAcentosECaracteresEspeciais(DsComplemento)

                            TextSped.Append(Left(DsComplemento, 60))
                        End If

                        TextSped.Append("|")

                        ' The district gets the same cleanup and the same 60-character cut.
                        DsBairro = Regex.Replace(TbExportarParticipantes.Fields("DS_BAIRRO").Value, " +", " ")
                        DsBairro = DsBairro.Replace("|", "")
                        DsBairro = RemoveAcentosECaracteresEspeciais(DsBairro)
                        TextSped.Append(Left(DsBairro, 60))

                        TextSped.Append("|")
                        TextSped.AppendLine()

                        ' Writes this participant's 0175 lines directly under its 0150 line, so
                        ' each child record follows its parent.
                        GerarRegistros0175(lista175Log.FindAll(Function(p As ParticipanteBloco175Log) p.CdEntidade = codigoEntidade))

                        ProgressBar.Value += 1
                        ' Counts only 0150 lines. The 0175 lines written above are not added here.
                        _TotalLinhasRegistro0150 += 1
                        TbExportarParticipantes.MoveNext()
                    End While

                    ' Runs once, after every participant row has been written.
                    GerarBloco16010150()

        End If
    End Sub

End Class
