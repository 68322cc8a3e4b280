Imports Mivorio.Empresarial.Utilitarios.Enums

Namespace Global.Mivorio.Empresarial.Entities

    ''' <summary>What the SPED export screen asks of the user.</summary>
    Public Class ParametroPesquisa
        ''' <summary>The start date's year, e.g. "2024".</summary>
        Public Property VersaoLayout As String
        ''' <summary>
        ''' DataInicio and DataFinal bound the participant change-log query and the K movement
        ''' count. Both reach SQL as yyyy-MM-dd text, so only the date part is used and any time of
        ''' day is dropped.
        ''' </summary>
        Public Property DataInicio As Date
        Public Property DataFinal As Date
        ''' <summary>0 for the original file, 1 for a replacement.</summary>
        Public Property Finalidade As Integer
        ''' <summary>
        ''' CodigoFilial is used with CodigoEmpresa to find the branch's SPED configuration row.
        ''' When no row matches, the activity type read from it is 0.
        ''' </summary>
        Public Property CodigoFilial As Integer
        Public Property CodigoEmpresa As Integer
        ''' <summary>
        ''' DataInventario is Nothing when no inventory date was chosen. Only a set value adds
        ''' inventory property owners to the participant list.
        ''' </summary>
        Public Property DataInventario As Date?
    End Class

    ''' <summary>
    ''' Holds one row of the participant change-log query, whose column aliases the property names
    ''' follow. ValorAnterior, ValorAtual and DataLog each hold the MAX for their partner and field,
    ''' so they may come from different log entries.
    ''' </summary>
    Public Class ParticipanteBloco175Log
        ''' <summary>
        ''' The 0150 loop picks a participant's entries by comparing this value with CD_ENTIDADE,
        ''' just after writing that participant's line.
        ''' </summary>
        Public Property CdEntidade As Long
        ''' <summary>
        ''' The query limits this to eight screen fields of TBL_ENTIDADES, such as txt_Endereco.
        ''' </summary>
        Public Property NomeCampo As String
        Public Property ValorAnterior As String
        Public Property ValorAtual As String
        Public Property DataLog As Date
    End Class

    Public Class ProdutoLog
        Public Property CodigoProduto As Long
        Public Property NomeCampoAlterado As String
        Public Property ValorAnterior As String
        Public Property DataLog As Date
    End Class

    Public Class ProdutoBloco210
        Public Property CD_MATERIAL As Long
        Public Property CodigoProduto As Long
        Public Property CodigoIdentificacao As String
        Public Property Quantidade As Decimal
        Public Property PorcentagemPerda As Decimal
    End Class

    Public Class ProdutoBloco220
        Public Property CD_MATERIAL As Long
        Public Property CodigoProduto As Long
        Public Property UnidadeConversao As String
        Public Property FatorConversao As Decimal
        Public Property CodigoBarra As String
    End Class

    Public Class ProdutosBlocoK
        Public Property CD_MATERIAL As Long
        Public Property DS_CODIGO_NFCE As String
        Public Property DS_MATERIAL As String
        Public Property DS_MATERIAL_NF As String
        Public Property CD_IDENTIFICACAO As String
        Public Property CD_CODBARRA As String
        Public Property DS_UNIDADE_ABREVIATURA As String
        Public Property CD_TIPO_ITEM As String
        Public Property CD_NCM As String
        Public Property CD_EX As String
        Public Property CD_GENERO As String
        ''' <summary>
        ''' Nullable, so a product with no rate stays Nothing instead of reading as 0.
        ''' </summary>
        Public Property AL_ICMS_DENTRO_UF As Decimal?
        Public Property CD_CEST As String
    End Class

    Public Class ConfiguracaoEmpresaSped
        Public Property Gerar1601 As Boolean
    End Class

    Public Class Entidade
        Public Property Codigo As Integer
        Public Property Nome As String
        Public Property NumeroCPFCNPJ As String
        Public Property InscricaoEstadual As String
        Public Property Endereco As String
        Public Property NumeroEndereco As String
        Public Property DescricaoComplemento As String
        Public Property Bairro As String
    End Class

    Public Class Pais
        Public Property CodigoBacen As Integer
    End Class

    Public Class Cidade
        Public Property CodigoRais As String
    End Class

    ''' <summary>A billing invoice with its customer, the customer's city and country.</summary>
    Public Class NotaFiscal
        Public Property CodigoEmpresa As Integer
        Public Property CodigoFilial As Integer
        Public Property Status As Faturamento.EStatusLancamento
        Public Property Entidade As Entidade
        Public Property Pais As Pais
        Public Property Cidade As Cidade
    End Class

End Namespace

Namespace Global.Mivorio.Empresarial.Utilitarios.Enums.Faturamento
    ''' <summary>
    ''' Members carry the explicit values 1 to 3, so a numeric 0 matches no member.
    ''' </summary>
    Public Enum EStatusLancamento
        Aberta = 1
        Baixada = 2
        Cancelada = 3
    End Enum
End Namespace
