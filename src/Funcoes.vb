Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports ADODB

Namespace Global.Mivorio.Empresarial.Utilitarios

    Public Module Funcoes

        ''' <summary>
        ''' Opens the recordset with the SQL on its own connection, or on CnBanco when it has none.
        ''' </summary>
        Public Sub Abrir_RecordSet(ByRef rs As Recordset, ByVal sql As String)
            If rs.State = ObjectStateEnum.adStateOpen Then rs.Close()
            If rs.ActiveConnection Is Nothing Then rs.ActiveConnection = CnBanco
            rs.Open(sql, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
        End Sub

        Public Function Busca_Count(ByVal view As String, ByVal filtro As String) As Long
            Return retornarValorConsulta(Of Long)(String.Format("SELECT COUNT(*) FROM DBO.{0} WHERE ({1})", view, filtro), 0, False)
        End Function

        ''' <summary>
        ''' Takes accents off ("Ação" gives "Acao") and drops every character that is not a letter,
        ''' a digit, a space or one of . , - / ( ).
        ''' </summary>
        Public Function RemoveAcentosECaracteresEspeciais(ByVal texto As String) As String
            If String.IsNullOrEmpty(texto) Then Return ""
            Dim semAcento As New StringBuilder
            For Each letra In texto.Normalize(NormalizationForm.FormD)
                If CharUnicodeInfo.GetUnicodeCategory(letra) <> UnicodeCategory.NonSpacingMark Then semAcento.Append(letra)
            Next
            Return Regex.Replace(semAcento.ToString.Normalize(NormalizationForm.FormC), "[^A-Za-z0-9 .,\-/()]", "")
        End Function

        ''' <summary>"31/01/2024" gives "2024-01-31".</summary>
        Public Function FormartarDataUniversal(ByVal data As String) As String
            Return Date.ParseExact(data, "dd/MM/yyyy", CultureInfo.InvariantCulture).ToString("yyyy-MM-dd")
        End Function

        ''' <summary>
        ''' The first value of the query, or the default when it returns no row or NULL. With
        ''' exibirErro an error is shown to the user and the default returned; without, it is thrown.
        ''' </summary>
        Public Function retornarValorConsulta(Of T)(ByVal sql As String, ByVal padrao As T, ByVal exibirErro As Boolean) As T
            Try
                Dim rs As New Recordset With {.ActiveConnection = CnBanco, .CursorLocation = CursorLocationEnum.adUseClient}
                rs.Open(sql)
                If rs.EOF OrElse IsDBNull(rs.Fields(0).Value) Then Return padrao
                Return CType(Convert.ChangeType(rs.Fields(0).Value, GetType(T)), T)
            Catch ex As Exception When exibirErro
                Trata_Erros(ex.Message, "retornarValorConsulta")
                Return padrao
            End Try
        End Function

        Public Sub Trata_Erros(ByVal mensagem As String, ByVal formulario As String)
            MessageBox.Show(mensagem, "Erro - " & formulario, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Sub

        ''' <summary>Enter moves the focus to the next control, as Tab does.</summary>
        Public Sub Enter_Tab(ByVal formulario As Form, ByVal e As KeyPressEventArgs)
            If e.KeyChar = ChrW(Keys.Enter) Then
                e.Handled = True
                formulario.SelectNextControl(formulario.ActiveControl, True, True, True, True)
            End If
        End Sub

        Public Sub Carrega_Configuracoes_Formulario(ByVal formulario As Form)
            Variaveis.ErrorProvider.ContainerControl = formulario
        End Sub

        Public Sub Verifica_DateFormat()
            Ds_Dateformat = If(retornarValorConsulta(Of Integer)("SELECT ISDATE('31/12/2000')", 0, False) = 1, "dmy", "mdy")
        End Sub

        ''' <summary>
        ''' Every control under pai, listed whole before the ErrorProvider is asked about any: under
        ''' Mono ErrorProvider.GetError puts a hidden ErrorWindow beside each control it is asked
        ''' about, so a lazy walk would reach the windows it adds and never end. Those windows are
        ''' left out.
        ''' </summary>
        Private Function Controles(ByVal pai As Control) As List(Of Control)
            Return pai.Controls.Cast(Of Control).Where(Function(c) c.GetType.Name <> "ErrorWindow").SelectMany(Function(c) {c}.Concat(Controles(c))).ToList
        End Function

        Public Function Verifica_ErrorProvider(ByVal formulario As Form, ByVal ep As ErrorProvider) As Boolean
            Return Controles(formulario).Any(Function(c) ep.GetError(c) <> "")
        End Function

        Public Sub Seta_Foco_Erro(ByVal ep As ErrorProvider, ByVal formulario As Form)
            Dim controle = Controles(formulario).FirstOrDefault(Function(c) ep.GetError(c) <> "")
            If controle IsNot Nothing Then controle.Focus()
        End Sub

        Public Sub Loading_Inicia()
            Application.UseWaitCursor = True
            Cursor.Current = Cursors.WaitCursor
        End Sub

        Public Sub Loading_Fim()
            Application.UseWaitCursor = False
            Cursor.Current = Cursors.Default
        End Sub

        ''' <summary>The key's name as SendKeys writes it between braces, e.g. Escape gives "ESC".</summary>
        Public Function Busca_Descricao_Tecla(ByVal tecla As Keys) As String
            Select Case tecla
                Case Keys.Escape : Return "ESC"
                Case Keys.Enter : Return "ENTER"
                Case Keys.Back : Return "BACKSPACE"
                Case Keys.Delete : Return "DELETE"
                Case Keys.Insert : Return "INSERT"
                Case Keys.PageUp : Return "PGUP"
                Case Keys.PageDown : Return "PGDN"
                Case Else : Return tecla.ToString.ToUpper
            End Select
        End Function

        ''' <summary>That column of the table's first row under the condition, or the default.</summary>
        Public Function Busca_Campo_Tabela(ByVal formulario As String, ByVal campo As String, ByVal tabela As String, ByVal condicao As String, ByVal padrao As String) As String
            Try
                Return retornarValorConsulta(Of String)(String.Format("SELECT {0} FROM DBO.{1} WHERE {2}", campo, tabela, condicao), padrao, False)
            Catch ex As Exception
                Throw New Exception(ex.Message & " (" & formulario & ")", ex)
            End Try
        End Function

    End Module

End Namespace
