' Builds the pipe-delimited Block 0 text of a SPED tax file from one company configuration
' recordset and a set of search parameters. GerarBloco0 is the entry point: it maps the layout
' year to a three-digit version code and strips punctuation from the tax IDs. It then calls the
' record generators in a fixed order, each appending lines to the shared TextSped builder and
' incrementing its own line counter. The period filters are stored in fields before the 0150 and
' later generators run. BlocoEncerramento must come last, because it writes the sum of all
' counters as the closing 0990 line.
Imports System.Text
Imports System.Text.RegularExpressions
Imports ADODB
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Exportacoes.Sped
Imports Mivorio.Empresarial.Repositorio

Partial Public Class GeracaoBloco0
    Dim ProgressBar As Windows.Forms.ToolStripProgressBar
    ''' <summary>
    ''' Shared output buffer: every generator appends to it, and GerarBloco0 returns its full
    ''' contents.
    ''' </summary>
    Dim TextSped As New Text.StringBuilder
    Dim ParametroPesquisa As ParametroPesquisa
    Dim StatusBar As Windows.Forms.ToolStripStatusLabel
    Dim TbExportarUnidades As Recordset = New Recordset
    Dim TbExportarParticipantes As Recordset = New Recordset
    Dim TbConfiguracoes As Recordset
    Dim TbExportarProdutos As Recordset = New Recordset
    Dim TbExportarNaturezas As Recordset = New Recordset
    Dim TbExportar0450 As Recordset = New Recordset
    Dim TbExportarOBS As Recordset = New Recordset
    ''' <summary>
    ''' Loaded once in the constructor from the company row that matches
    ''' ParametroPesquisa.CodigoEmpresa.
    ''' </summary>
    Dim CodigoProdutoNFe = 0

    ''' <summary>
    ''' These three filters stay empty until GerarBloco0 sets them just before
    ''' GerarRegistros0150_0175, so the generators after that point depend on that order.
    ''' </summary>
    Dim Filtro = ""
    Dim FiltroPDV = ""
    Dim FiltroK = ""

    ''' <summary>
    ''' Each counter holds the number of lines written for one record type; generators bump the
    ''' backing fields directly because the setters are private.
    ''' </summary>
    Private _TotalLinhasRegistro0000 As Integer = 0
    Public Property TotalLinhasRegistro0000() As Integer
        Get
            Return Me._TotalLinhasRegistro0000
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0000 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0001 As Integer = 0
    Public Property TotalLinhasRegistro0001() As Integer
        Get
            Return Me._TotalLinhasRegistro0001
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0001 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0002 As Integer = 0
    Public Property TotalLinhasRegistro0002() As Integer
        Get
            Return Me._TotalLinhasRegistro0002
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0002 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0005 As Integer = 0
    Public Property TotalLinhasRegistro0005() As Integer
        Get
            Return Me._TotalLinhasRegistro0005
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0005 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0100 As Integer = 0
    Public Property TotalLinhasRegistro0100() As Integer
        Get
            Return Me._TotalLinhasRegistro0100
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0100 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0150 As Integer = 0
    Public Property TotalLinhasRegistro0150() As Integer
        Get
            Return Me._TotalLinhasRegistro0150
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0150 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0175 As Integer = 0
    Public Property TotalLinhasRegistro0175() As Integer
        Get
            Return Me._TotalLinhasRegistro0175
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0175 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0190 As Integer = 0
    Public Property TotalLinhasRegistro0190() As Integer
        Get
            Return Me._TotalLinhasRegistro0190
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0190 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0195 As Integer = 0
    Public Property TotalLinhasRegistro0195() As Integer
        Get
            Return Me._TotalLinhasRegistro0195
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0195 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0200 As Integer = 0
    Public Property TotalLinhasRegistro0200() As Integer
        Get
            Return Me._TotalLinhasRegistro0200
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0200 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0205 As Integer = 0
    Public Property TotalLinhasRegistro0205() As Integer
        Get
            Return Me._TotalLinhasRegistro0205
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0205 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0210 As Integer = 0
    Public Property TotalLinhasRegistro0210() As Integer
        Get
            Return Me._TotalLinhasRegistro0210
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0210 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0220 As Integer = 0
    Public Property TotalLinhasRegistro0220() As Integer
        Get
            Return Me._TotalLinhasRegistro0220
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0220 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0400 As Integer = 0
    Public Property TotalLinhasRegistro0400() As Integer
        Get
            Return Me._TotalLinhasRegistro0400
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0400 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0450 As Integer = 0
    Public Property TotalLinhasRegistro0450() As Integer
        Get
            Return Me._TotalLinhasRegistro0450
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0450 = value
        End Set
    End Property

    Private _TotalLinhasRegistro0460 As Integer = 0
    Public Property TotalLinhasRegistro0460() As Integer
        Get
            Return Me._TotalLinhasRegistro0460
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0460 = value
        End Set
    End Property

    Private _TotalRegistros As Integer = 0
    ''' <summary>
    ''' The getter ignores _TotalRegistros and always recomputes the sum of every per-record
    ''' counter, including 0990.
    ''' </summary>
    Public Property TotalRegistros() As Integer
        Get
            Return TotalLinhasRegistro0000 + TotalLinhasRegistro0001 + TotalLinhasRegistro0002 + TotalLinhasRegistro0005 + TotalLinhasRegistro0100 + TotalLinhasRegistro0150 +
                TotalLinhasRegistro0175 + TotalLinhasRegistro0190 + TotalLinhasRegistro0195 + TotalLinhasRegistro0200 + TotalLinhasRegistro0205 + TotalLinhasRegistro0210 +
                TotalLinhasRegistro0220 + TotalLinhasRegistro0400 + TotalLinhasRegistro0450 + TotalLinhasRegistro0460 + TotalLinhasRegistro0990
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalRegistros = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 1 because the closing 0990 line counts itself and is never incremented. For
    ''' example, if 0000, 0001, 0005 and 0100 each write one line and nothing else runs,
    ''' TotalRegistros is 4 + 1 = 5.
    ''' </summary>
    Private _TotalLinhasRegistro0990 As Integer = 1
    Public Property TotalLinhasRegistro0990() As Integer
        Get
            Return Me._TotalLinhasRegistro0990
        End Get
        Private Set(ByVal value As Integer)
            Me._TotalLinhasRegistro0990 = value
        End Set
    End Property

    Public Sub New(ByVal parametros As ParametroPesquisa, ByVal progressBar As Windows.Forms.ToolStripProgressBar, ByVal statusBar As Windows.Forms.ToolStripStatusLabel,
                   ByVal tbConfiguracoes As Recordset)
        Me.ParametroPesquisa = parametros
        Me.ProgressBar = progressBar
        Me.StatusBar = statusBar
        ' Fields are read from the recordset's current row, so the caller must pass it positioned
        ' on the configuration record.
        Me.TbConfiguracoes = tbConfiguracoes
        ' Reads the company being exported, ParametroPesquisa.CodigoEmpresa.
        CodigoProdutoNFe = RepositorioBaseEmpresarial.ObterInstancia.BuscarPorQuery(Of Integer)(String.Format("SELECT NR_CODIGO_PRODUTO_NFE FROM DBO.TBL_EMPRESAS WHERE CD_EMPRESA = {0}", Me.ParametroPesquisa.CodigoEmpresa))
    End Sub

    ''' <summary>
    ''' Returns the Block 0 text; descricaoEntidade is passed by reference to
    ''' GerarRegistros0150_0175, which may change it.
    ''' </summary>
    Public Function GerarBloco0(ByVal utilizarCodigoIdentificacao As Boolean, ByRef descricaoEntidade As String) As String
        ' An empty configuration returns whatever the buffer holds before the Try, so
        ' FecharConexoes is not called on this path.
        If Me.TbConfiguracoes.RecordCount = 0 Then Return TextSped.ToString

        Try
            Me.ProgressBar.Visible = True
            Me.ProgressBar.Value = 0
            ' The bar's maximum is the configuration row count; in this class only
            ' GerarRegistro0000 advances it.
            Me.ProgressBar.Maximum = Me.TbConfiguracoes.RecordCount

            Dim versaoLayout As String = ""
            ' Each year maps to one version code, except 2012: a DataFinal in July or later gives
            ' "006", and an earlier month gives "005". A year not listed leaves versaoLayout
            ' empty, and 0000 and 0100 then receive an empty version.
            Select Case Me.ParametroPesquisa.VersaoLayout
                Case "2008"
                    versaoLayout = "001"
                Case "2009"
                    versaoLayout = "002"
                Case "2010"
                    versaoLayout = "003"
                Case "2011"
                    versaoLayout = "004"
                Case "2012"
                    If Me.ParametroPesquisa.DataFinal.Month >= 7 Then
                        versaoLayout = "006"
                    Else
                        versaoLayout = "005"
                    End If
                Case "2013"
                    versaoLayout = "007"

                Case "2014"
                    versaoLayout = "008"

                Case "2015"
                    versaoLayout = "009"

                Case "2016"
                    versaoLayout = "010"

                Case "2017"
                    versaoLayout = "011"

                Case "2018"
                    versaoLayout = "012"

                Case "2019"
                    versaoLayout = "013"

                Case "2020"
                    versaoLayout = "014"

                Case "2021"
                    versaoLayout = "015"

                Case "2022"
                    versaoLayout = "016"

                Case "2023"
                    versaoLayout = "017"

                Case "2024"
                    versaoLayout = "018"

                Case "2025"
                    versaoLayout = "019"

                Case "2026"
                    versaoLayout = "020"

            End Select

            ' Dots, hyphens and slashes are removed, so "12.345.678/0001-00" becomes
            ' "12345678000100". The same is done for the accountant's ID and the state
            ' registration.
            Dim cpfCnpj As String = Replace(Me.TbConfiguracoes.Fields("NR_CPFCNPJ").Value, ".", "")
            cpfCnpj = Replace(cpfCnpj, "-", "")
            cpfCnpj = Replace(cpfCnpj, "/", "")

            Dim cpfCnpjContabilista As String = Replace(Me.TbConfiguracoes.Fields("NR_CPFCNPJ_CONTADOR").Value, ".", "")
            cpfCnpjContabilista = Replace(cpfCnpjContabilista, "-", "")
            cpfCnpjContabilista = Replace(cpfCnpjContabilista, "/", "")

            Dim inscricaoEstadual As String = Replace(Me.TbConfiguracoes.Fields("NR_IE").Value, ".", "")
            inscricaoEstadual = Replace(inscricaoEstadual, "-", "")
            inscricaoEstadual = Replace(inscricaoEstadual, "/", "")

            GerarRegistro0000(versaoLayout, cpfCnpj, inscricaoEstadual)
            GerarRegistro0001()
            ' Record 0002 is written only when ObterTipoAtividade returns 0, so its counter stays
            ' 0 otherwise.
            If Me.ObterTipoAtividade = 0 Then GerarRegistro0002()
            GerarRegistro0005()
            GerarRegistro0100(versaoLayout, cpfCnpjContabilista, inscricaoEstadual)
            ' The final date is pushed to 23:59:59 so records from the whole last day fall inside
            ' the BETWEEN. Filtro converts DT_EMISSAO to DATE, while FiltroPDV compares the raw
            ' column. All values are inserted directly into the SQL text.
            Filtro = String.Format("(CD_FILIAL = {0} And CD_EMPRESA = {1}) AND (CONVERT(DATE, DT_EMISSAO, 102) BETWEEN CONVERT(DATETIME, '{2}', 102) AND CONVERT(DATETIME, '{3}', 102))", Me.ParametroPesquisa.CodigoFilial,
                                   Me.ParametroPesquisa.CodigoEmpresa, Format(Me.ParametroPesquisa.DataInicio, "yyyy-MM-dd"), Format(Me.ParametroPesquisa.DataFinal.AddHours(23).AddMinutes(59).AddSeconds(59), "yyyy-MM-dd HH:mm:ss"))

            FiltroPDV = String.Format("(CD_FILIAL = {0} AND CD_EMPRESA = {1}) AND (DT_EMISSAO BETWEEN CONVERT(DATETIME, '{2}', 102) AND CONVERT(DATETIME, '{3}', 102))", Me.ParametroPesquisa.CodigoFilial,
                                   Me.ParametroPesquisa.CodigoEmpresa, Format(Me.ParametroPesquisa.DataInicio, "yyyy-MM-dd"), Format(Me.ParametroPesquisa.DataFinal.AddHours(23).AddMinutes(59).AddSeconds(59), "yyyy-MM-dd HH:mm:ss"))
            ' FiltroK limits by branch and company only, with no date range.
            FiltroK = String.Format("(CD_FILIAL = {0} AND CD_EMPRESA = {1})", Me.ParametroPesquisa.CodigoFilial, Me.ParametroPesquisa.CodigoEmpresa)
            GerarRegistros0150_0175(descricaoEntidade)
            ' The buffer length is captured before the 0200 lines are appended and passed to
            ' GerarRegistros0190. That generator runs after 0200 but receives the offset where the
            ' 0200 output begins, so these three lines must keep their order.
            Dim inicio0190 As Integer = TextSped.Length
            GerarRegistros0200(versaoLayout, utilizarCodigoIdentificacao)
            GerarRegistros0190(inicio0190)
            GerarRegistros0400()
            GerarRegistros0450()
            GerarRegistros0460()
            BlocoEncerramento()

            Return TextSped.ToString
        Catch ex As Exception
            Throw New Exception(ex.Message)
        Finally
            ' Runs after both a successful build and a failure inside the Try.
            FecharConexoes()
        End Try
    End Function

    ''' <summary>
    ''' Writes "|0990|&lt;total&gt;|". It must be the last append, because TotalRegistros is read at
    ''' this moment and already includes this line's own count of 1.
    ''' </summary>
    Private Sub BlocoEncerramento()
        TextSped.Append("|")
        TextSped.Append("0990")

        TextSped.Append("|")
        TextSped.Append(TotalRegistros)

        TextSped.Append("|")
        TextSped.AppendLine()

    End Sub

    ''' <summary>
    ''' Same shape as Filtro, but the end date has no time part; the DATE conversion of DT_EMISSAO
    ''' still keeps the final day inside the range. AppendLine leaves a trailing line break in the
    ''' returned string.
    ''' </summary>
    Private Function ObterFiltro()
        Dim sbFiltro As New System.Text.StringBuilder
        sbFiltro.AppendLine(String.Format("(CD_FILIAL = {0} AND CD_EMPRESA = {1}) AND (CONVERT(DATE, DT_EMISSAO, 102) BETWEEN CONVERT(DATETIME, '{2}', 102) AND CONVERT(DATETIME, '{3}', 102))", Me.ParametroPesquisa.CodigoFilial,
                                                                   Me.ParametroPesquisa.CodigoEmpresa, Format(Me.ParametroPesquisa.DataInicio, "yyyy-MM-dd"), Format(Me.ParametroPesquisa.DataFinal, "yyyy-MM-dd")))

        Return sbFiltro.ToString
    End Function

    ''' <summary>
    ''' Matches FiltroK apart from the trailing line break added by AppendLine.
    ''' </summary>
    Private Function ObterFiltroK()
        Dim sbFiltro As New System.Text.StringBuilder
        sbFiltro.AppendLine(String.Format("(CD_FILIAL = {0} AND CD_EMPRESA = {1})", Me.ParametroPesquisa.CodigoFilial, Me.ParametroPesquisa.CodigoEmpresa))
        Return sbFiltro.ToString
    End Function

#Region "Registro 0000 - Abertura do Arquivo Digital e Identificação da Entidade"

    Public Sub GerarRegistro0000(ByVal versaoLayout As String, ByVal CpfCnpj As String, ByVal InscricaoEstadual As String)

        StatusBar.Text = "Gerando Dados da Empresa. Abertura do Arquivo Digital."
        ' DoEvents lets the status label repaint before the synchronous build continues.
        Windows.Forms.Application.DoEvents()

        TextSped.Append("|")
        TextSped.Append("0000")

        TextSped.Append("|")
        TextSped.Append(versaoLayout)

        TextSped.Append("|")
        ' The "d" format writes Finalidade as a decimal number.
        TextSped.Append(String.Format("{0:d}", Me.ParametroPesquisa.Finalidade))

        TextSped.Append("|")
        ' ToShortDateString follows the current culture, and only the slashes are removed. Under a
        ' day/month/year culture this yields ddMMyyyy; other cultures give a different field.
        TextSped.Append(Replace(Me.ParametroPesquisa.DataInicio.ToShortDateString, "/", ""))

        TextSped.Append("|")
        TextSped.Append(Replace(Me.ParametroPesquisa.DataFinal.ToShortDateString, "/", ""))

        TextSped.Append("|")
        ' Left truncates the entity name to at most 100 characters; shorter values pass unchanged.
        TextSped.Append(Left(Me.TbConfiguracoes.Fields("DS_ENTIDADE").Value, 100))

        TextSped.Append("|")
        TextSped.Append(CpfCnpj)

        ' This field is always written empty, but its delimiter keeps the following columns in
        ' place.
        TextSped.Append("|")
        TextSped.Append("")

        TextSped.Append("|")
        TextSped.Append(Left(Me.TbConfiguracoes.Fields("DS_UF").Value, 2))

        TextSped.Append("|")
        TextSped.Append(Left(InscricaoEstadual, 14))

        TextSped.Append("|")
        TextSped.Append(Me.TbConfiguracoes.Fields("CD_IBGE").Value)

        TextSped.Append("|")
        TextSped.Append(Me.TbConfiguracoes.Fields("NR_INSCMUNICIPAL").Value)

        TextSped.Append("|")
        ' A numeric SUFRAMA value is padded to nine digits, so 1234 becomes "000001234". A null or
        ' non-numeric value leaves the field empty.
        If IsNumeric(Me.TbConfiguracoes.Fields("NR_IE_SUFRAMA").Value) Then
            TextSped.Append(Format(CDbl(Me.TbConfiguracoes.Fields("NR_IE_SUFRAMA").Value), "000000000"))
        Else
            TextSped.Append("")
        End If

        TextSped.Append("|")
        TextSped.Append(Me.TbConfiguracoes.Fields("DS_PERFIL_SPED").Value)

        TextSped.Append("|")
        TextSped.Append(Me.TbConfiguracoes.Fields("CD_ATIVIDADE").Value)

        TextSped.Append("|")
        TextSped.AppendLine()

        ' One step of the progress bar per 0000 line; the counter records the single opening line.
        ProgressBar.Value = ProgressBar.Value + 1
        Me._TotalLinhasRegistro0000 += 1

    End Sub

    ''' <summary>
    ''' 0001 - ABERTURA DO BLOCO 0
    ''' </summary>
    Public Sub GerarRegistro0001()

        TextSped.Append("|")
        TextSped.Append("0001")

        TextSped.Append("|")
        ' The second field is fixed at "0" whatever the later records contain.
        TextSped.Append("0")

        TextSped.Append("|")
        TextSped.AppendLine()
        Me._TotalLinhasRegistro0001 += 1

    End Sub

    ''' <summary>
    ''' The 0002 text comes from Bloco0Servico for the same branch and company. Its own count is
    ''' added to the counter, so the counter may grow by more than one.
    ''' </summary>
    Public Sub GerarRegistro0002()

        Dim Bloco0Servico As New Bloco0Servico(RepositorioBaseEmpresarial.ObterInstancia, Me.ParametroPesquisa.CodigoFilial, Me.ParametroPesquisa.CodigoEmpresa)
        TextSped.Append(Bloco0Servico.GerarRegistro002())
        ' AppendLine ends the service's text with a line break, as the other records do.
        TextSped.AppendLine()
        Me._TotalLinhasRegistro0002 += Bloco0Servico.TotalRegistro0002

    End Sub

    Public Sub GerarRegistro0005()

        TextSped.Append("|")
        TextSped.Append("0005")

        TextSped.Append("|")
        TextSped.Append(Left(Me.TbConfiguracoes.Fields("DS_FANTASIA").Value, 60))

        TextSped.Append("|")
        ' Only hyphens are removed from the postal code; any other separator stays.
        TextSped.Append(Replace(Me.TbConfiguracoes.Fields("NR_CEP").Value, "-", ""))

        TextSped.Append("|")
        ' Runs of spaces collapse to one before trimming and truncating, so "Rua   A " becomes
        ' "Rua A", and the 60-character limit applies to the cleaned text.
        TextSped.Append(Left(Trim(System.Text.RegularExpressions.Regex.Replace(Me.TbConfiguracoes.Fields("DS_ENDERECO").Value, " +", " ")), 60))

        TextSped.Append("|")
        TextSped.Append(Me.TbConfiguracoes.Fields("NR_NUMERO").Value)


        TextSped.Append("|")
        ' A null complement leaves the field empty, but the pipe before it is still written so
        ' column positions stay fixed.
        If Not IsDBNull(Me.TbConfiguracoes.Fields("DS_COMPLEMENTO").Value) Then
            TextSped.Append(Left(Me.TbConfiguracoes.Fields("DS_COMPLEMENTO").Value, 60))
        End If

        TextSped.Append("|")
        TextSped.Append(Left(Me.TbConfiguracoes.Fields("DS_BAIRRO").Value, 60))

        TextSped.Append("|")
        If Not IsDBNull(Me.TbConfiguracoes.Fields("NR_TELEFONE").Value) Then
            ' Area code and number are joined without separators, so DDD "11" and "3333-4444" give
            ' "1133334444". The phone's null check covers only the number, not the area code.
            TextSped.Append(Me.TbConfiguracoes.Fields("NR_DDD").Value & Replace(Me.TbConfiguracoes.Fields("NR_TELEFONE").Value, "-", ""))
        End If

        TextSped.Append("|")
        ' Unlike the phone, the fax is also skipped when it contains only blanks.
        If Not IsDBNull(Me.TbConfiguracoes.Fields("NR_FAX").Value) AndAlso Not String.IsNullOrEmpty(Trim(Me.TbConfiguracoes.Fields("NR_FAX").Value)) Then
            TextSped.Append(Me.TbConfiguracoes.Fields("NR_DDD").Value & Replace(Me.TbConfiguracoes.Fields("NR_FAX").Value, "-", ""))
        End If

        TextSped.Append("|")
        If Not IsDBNull(Me.TbConfiguracoes.Fields("DS_EMAIL").Value) Then
            ' A null e-mail leaves the field empty; any other value is cut to 120 characters.
            TextSped.Append(Left(Me.TbConfiguracoes.Fields("DS_EMAIL").Value, 120))
        End If

        TextSped.Append("|")
        TextSped.AppendLine()

        Me._TotalLinhasRegistro0005 += 1

    End Sub


#End Region

End Class
