Imports ADODB

Namespace Global.Mivorio.Empresarial

    ''' <summary>
    ''' The session's shared state, given by the start as the ERP's login gives it.
    ''' </summary>
    Public Module Variaveis
        Public CnBanco As Connection
        Public X_PDV As Boolean
        Public Codigo_Usuario As Integer
        Public Codigo_Empresa As Integer
        Public Codigo_Filial As Integer
        Public st_Status As ToolStripStatusLabel
        Public img_Menus As ImageList
        Public Cd_Sair As Keys
        Public ErrorProvider As ErrorProvider
        ''' <summary>The server's date order, "dmy" when it reads 31/12/2000 as a date.</summary>
        Public Ds_Dateformat As String = ""
        Public Codigo_Pesquisado As String = ""
    End Module

End Namespace
