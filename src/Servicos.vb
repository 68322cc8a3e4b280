Imports Mivorio.Empresarial.BD
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Repositorio
Imports Ninject

Namespace Global.Mivorio.Empresarial.BD
    ''' <summary>The database the services read, through the repository.</summary>
    Public Class BancoContexto
        ''' <summary>
        ''' Every context built this way hands out the one shared repository, so every service runs
        ''' its queries on the session connection CnBanco.
        ''' </summary>
        Public ReadOnly Property Repositorio As RepositorioBaseEmpresarial = RepositorioBaseEmpresarial.ObterInstancia
    End Class
End Namespace

Namespace Global.Mivorio.Empresarial.Negocios
    Public Module IoC
        Public ReadOnly Property Kernel As IKernel = New StandardKernel()
    End Module
End Namespace

Namespace Global.Mivorio.Empresarial.Negocios.Cadastros
    Public Class BuscaFilialServico
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        Public Function BuscarConfiguracaoEmpresaSped(codigoFilial As Integer, codigoEmpresa As Integer) As ConfiguracaoEmpresaSped
            ' Placeholders bind in order, so codigoFilial fills CD_FILIAL and codigoEmpresa fills
            ' CD_EMPRESA. The alias Gerar1601 is matched to the property by name, ignoring case,
            ' and a NULL column leaves that property at its default. With no matching row the
            ' repository gives Nothing, and a new default ConfiguracaoEmpresaSped is returned
            ' instead, so callers never get Nothing.
            Return If(_contexto.Repositorio.BuscarPorQuery(Of ConfiguracaoEmpresaSped)(
                "SELECT X_GERAR_1601 AS Gerar1601 FROM DBO.TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED WHERE CD_FILIAL = ? AND CD_EMPRESA = ?", codigoFilial, codigoEmpresa),
                New ConfiguracaoEmpresaSped)
        End Function
    End Class
End Namespace

Namespace Global.Mivorio.Empresarial.Repositorio.Faturamentos
    Public Class FaturamentoServicoBusca
        Private ReadOnly _contexto As BancoContexto

        Public Sub New(contexto As BancoContexto)
            _contexto = contexto
        End Sub

        ''' <summary>The billing invoices settled within the period, whole days included.</summary>
        Public Function ObterNotaFiscalPeriodoBaixadas(dataInicio As Date, dataFinal As Date) As List(Of NotaFiscal)
            ' The repository fills each quoted alias with a dot into a nested object:
            ' "Entidade.Nome" creates the invoice's Entidade if it is Nothing and sets its Nome,
            ' and Pais and Cidade work the same way, so each must be a property of NotaFiscal. The
            ' range is half-open on whole days: 01/03 to 31/03 binds 01/03 00:00 and 01/04 00:00,
            ' which takes every settlement on 31/03 at any hour. The inner joins drop invoices
            ' whose entity has no city, state or country row.
            Return _contexto.Repositorio.BuscarTodosPorQuery(Of NotaFiscal)(
                "SELECT F.CD_EMPRESA AS CodigoEmpresa, F.CD_FILIAL AS CodigoFilial, F.CD_STATUS AS Status, " &
                "E.CD_ENTIDADE AS ""Entidade.Codigo"", E.DS_ENTIDADE AS ""Entidade.Nome"", E.NR_CPFCNPJ AS ""Entidade.NumeroCPFCNPJ"", " &
                "E.NR_IE AS ""Entidade.InscricaoEstadual"", E.DS_ENDERECO AS ""Entidade.Endereco"", E.NR_NUMERO AS ""Entidade.NumeroEndereco"", " &
                "E.DS_COMPLEMENTO AS ""Entidade.DescricaoComplemento"", E.DS_BAIRRO AS ""Entidade.Bairro"", " &
                "P.CD_PAIS_BACEN AS ""Pais.CodigoBacen"", C.CD_RAIS AS ""Cidade.CodigoRais"" " &
                "FROM DBO.TBL_FATURAMENTO F " &
                "INNER JOIN DBO.TBL_ENTIDADES E ON E.CD_ENTIDADE = F.CD_ENTIDADE " &
                "INNER JOIN DBO.TBL_ENDERECO_CIDADES C ON C.CD_CIDADE = E.CD_CIDADE " &
                "INNER JOIN DBO.TBL_ENDERECO_ESTADOS UF ON UF.CD_ESTADO = C.CD_ESTADO " &
                "INNER JOIN DBO.TBL_ENDERECO_PAIS P ON P.CD_PAIS = UF.CD_PAIS " &
                "WHERE F.DT_BAIXA >= ? AND F.DT_BAIXA < ? ORDER BY E.CD_ENTIDADE",
                dataInicio.Date, dataFinal.Date.AddDays(1))
        End Function
    End Class
End Namespace

Namespace Global.Mivorio.Empresarial.Negocios.Exportacoes.Sped
    ''' <summary>Record 0002: the industrial establishment's classification.</summary>
    Public Class Bloco0Servico
        Private ReadOnly _repositorio As RepositorioBaseEmpresarial
        Private ReadOnly _codigoFilial As Integer
        Private ReadOnly _codigoEmpresa As Integer

        ''' <summary>
        ''' Counts the 0002 records produced. Each call to GerarRegistro002 adds one, and nothing
        ''' here resets it.
        ''' </summary>
        Public Property TotalRegistro0002 As Integer

        Public Sub New(repositorio As RepositorioBaseEmpresarial, codigoFilial As Integer, codigoEmpresa As Integer)
            _repositorio = repositorio
            _codigoFilial = codigoFilial
            _codigoEmpresa = codigoEmpresa
        End Sub

        ''' <summary>"|0002|CLAS_ESTAB_IND|", without the line break.</summary>
        Public Function GerarRegistro002() As String
            ' String is a simple type, so the first column is taken. With no row or a NULL code
            ' this is Nothing, and the concatenation then gives "|0002||", which is still counted.
            Dim classificacao = _repositorio.BuscarPorQuery(Of String)(
                "SELECT CD_CLAS_ESTAB_IND FROM DBO.TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED WHERE CD_FILIAL = ? AND CD_EMPRESA = ?", _codigoFilial, _codigoEmpresa)
            TotalRegistro0002 += 1
            Return "|0002|" & classificacao & "|"
        End Function
    End Class
End Namespace
