Imports System.Configuration
Imports System.IO
Imports ADODB
Imports Mivorio.Empresarial.Entities

''' <summary>
''' Starts the program as the ERP does after its login. The login is a sign-in service that is not
''' part of this program: the settings Codigo_Usuario, Codigo_Empresa, Codigo_Filial and X_PDV stand
''' in for it.
''' </summary>
Public Module Programa

    Public Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        Iniciar()
        If args.Length > 0 AndAlso args(0) = "bloco0" Then
            ExportarBloco0(args)
        Else
            Application.Run(New frm_Importar_IBPT)
        End If
    End Sub

    Public Sub Iniciar()
        Dim configuracao = ConfigurationManager.AppSettings
        CnBanco = New Connection With {.CursorLocation = CursorLocationEnum.adUseClient}
        CnBanco.Open(configuracao("ConexaoBanco"))
        Codigo_Usuario = CInt(configuracao("Codigo_Usuario"))
        Codigo_Empresa = CInt(configuracao("Codigo_Empresa"))
        Codigo_Filial = CInt(configuracao("Codigo_Filial"))
        X_PDV = CBool(configuracao("X_PDV"))
        st_Status = New ToolStripStatusLabel("Pronto.")
        ' Blank placeholders for the menu images; the screens use indexes up to 20.
        img_Menus = New ImageList
        For i = 0 To 20
            Dim imagem As New Bitmap(16, 16)
            Graphics.FromImage(imagem).Clear(Color.White)
            img_Menus.Images.Add(imagem)
        Next
        Variaveis.ErrorProvider = New ErrorProvider
        Cd_Sair = Keys.Escape
    End Sub

    ''' <summary>
    ''' What the SPED export screen does for Bloco 0: bloco0 EMPRESA FILIAL INICIO FIM ARQUIVO
    ''' [INVENTARIO [FINALIDADE [CODIGO_IDENTIFICACAO]]], dates as dd/MM/yyyy; "-" leaves the
    ''' inventory date out.
    ''' </summary>
    Public Sub ExportarBloco0(ByVal args As String())
        Dim inicio, fim, inventario As Date
        If args.Length < 6 OrElse Not IsNumeric(args(1)) OrElse Not IsNumeric(args(2)) OrElse Not Date.TryParse(args(3), inicio) OrElse Not Date.TryParse(args(4), fim) OrElse
                (args.Length > 6 AndAlso args(6) <> "-" AndAlso Not Date.TryParse(args(6), inventario)) Then
            MsgBox("Parâmetros inválidos. Use: bloco0 EMPRESA FILIAL INICIO FIM ARQUIVO [INVENTARIO [FINALIDADE [CODIGO_IDENTIFICACAO]]], com datas dd/mm/aaaa.", vbExclamation, My.Application.Info.Title)
            Exit Sub
        End If
        Dim parametros As New ParametroPesquisa With {.CodigoEmpresa = CInt(args(1)), .CodigoFilial = CInt(args(2)), .DataInicio = inicio, .DataFinal = fim,
            .VersaoLayout = CStr(inicio.Year), .Finalidade = If(args.Length > 7, CInt(args(7)), 0)}
        If args.Length > 6 AndAlso args(6) <> "-" Then parametros.DataInventario = inventario

        Dim configuracoes As Recordset = New Command With {.ActiveConnection = CnBanco,
            .CommandText = "SELECT * FROM DBO.TBL_EMPRESAS_FILIAIS_CONFIGURACOES_SPED WHERE CD_EMPRESA = ? AND CD_FILIAL = ?"}.Execute(Parameters:={parametros.CodigoEmpresa, parametros.CodigoFilial})
        Dim progresso As New ToolStripProgressBar
        Dim situacao As New ToolStripStatusLabel
        Dim entidade As String = ""
        Try
            Dim texto = New GeracaoBloco0(parametros, progresso, situacao, configuracoes).GerarBloco0(args.Length > 8 AndAlso CBool(args(8)), entidade)
            File.WriteAllText(args(5), texto, Text.Encoding.GetEncoding("ISO-8859-1"))
        Catch ex As Exception
            Trata_Erros(ex.Message, "ExportarBloco0")
        End Try
    End Sub

End Module
