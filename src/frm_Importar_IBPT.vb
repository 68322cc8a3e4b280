' Imports the IBPT tax tables from semicolon-separated CSV files into per-branch NBS and NCM rate
' tables. The user picks either one file or a folder of files, and that choice is stored in _path.
' The execute button checks the choice again and then calls Importar_Arquivo_IBPT. For each file,
' that method reads the state code from the file name and finds the active branches located in
' that state. For each CSV line it updates the rows those branches already have and inserts rows
' for the branches that have none, creating the master NBS or NCM record first when the code is
' new. A summary is shown in the tree view when the import ends.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Text
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO
Imports ADODB
Imports Mivorio.Empresarial
Imports Mivorio.Empresarial.Utilitarios

Public Class frm_Importar_IBPT

    ''' <summary>
    ''' Declared without a type, so it holds an Object: a FileInfo after a valid file is picked, a
    ''' DirectoryInfo after a valid folder is picked, or Nothing. Later code reads .Name and GetType
    ''' on it through late binding, so any other kind of value would fail when the import starts.
    ''' </summary>
    Private _path

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal. For example,
    ''' D'Oeste becomes D''Oeste. Every CSV text that goes into the concatenated SQL in this form
    ''' passes through here.
    ''' </summary>
    Private Shared Function Texto_Sql(ByVal valor As String) As String
        Return Replace(valor, "'", "''")
    End Function

    ''' <summary>
    ''' Accepts a single file only when its name starts with tabelaibptax, ignoring case, and its
    ''' name without the extension has at least 13 characters, which leaves at least one character
    ''' after the 12-character prefix. For example, TabelaIBPTaxSC17.1.A.csv passes, because
    ''' TabelaIBPTaxSC17.1.A has 20 characters.
    ''' </summary>
    Private Sub btn_PesqArquivo_Click(sender As Object, e As EventArgs) Handles btn_PesqArquivo.Click
        Try
            Dim _File = New OpenFileDialog
            _File.Title = "Selecione o Documento"
            _File.InitialDirectory = "C:\"
            _File.Filter = "Documento (*.CSV) |*.csv"

            If _File.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fi As New FileInfo(_File.FileName)

                '
                ' Teste de arquivo do IBPT
                '
                txt_Caminho_Arquivo.Text = fi.FullName
                ' The path box is filled before the test. On rejection both the box and _path are
                ' cleared, so the execute button cannot run on a name that was rejected.
                If fi.Name.ToLower.StartsWith("tabelaibptax") AndAlso Not Path.GetFileNameWithoutExtension(fi.Name).Length < 13 Then
                    _path = fi
                Else
                    MessageBox.Show("Nome de arquivo inválido. O nome do arquivo deve iniciar com: TabelaIBPTax, seguido da UF, como por exemplo: TabelaIBPTaxSC17.1.A.csv", "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txt_Caminho_Arquivo.Text = String.Empty
                    _path = Nothing
                End If
            End If
        Catch ex As Exception
            Call Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod.Name, Me.Name)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Folder variant of the file picker. The folder is accepted when at least one file in it
    ''' passes the same name test used for single files. Files that fail the test stay in the folder
    ''' but are filtered out again when the import builds its file list.
    ''' </summary>
    Private Sub btnPesquisarDiretorio_Click(sender As Object, e As EventArgs) Handles btnPesquisarDiretorio.Click
        Try
            Dim _File = New FolderBrowserDialog
            If _File.ShowDialog = Windows.Forms.DialogResult.OK Then
                Dim fi As New DirectoryInfo(_File.SelectedPath)

                '
                ' Teste de arquivos do IBPT
                '
                txt_Caminho_Arquivo.Text = fi.FullName
                ' GetFiles lists only the top level of the folder, so files in subfolders are
                ' never considered.
                If fi.GetFiles.Any(Function(f) f.Name.ToLower.StartsWith("tabelaibptax") AndAlso Not Path.GetFileNameWithoutExtension(f.Name).Length < 13) Then
                    _path = fi
                Else
                    MessageBox.Show("Nenhum arquivo válido encontrado no diretório selecionado. Os nomes dos arquivos devem iniciar com: TabelaIBPTax, seguido da UF, como por exemplo: TabelaIBPTaxSC17.1.A.csv", "Atenção", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    txt_Caminho_Arquivo.Text = String.Empty
                    _path = Nothing
                End If
            End If
        Catch ex As Exception
            Call Trata_Erros($"{ex.Message}{vbNewLine}Natureza do Evento: btnPesquisarDiretorio_Click", Me.Name)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Closes the form when the configured exit key arrives without Shift. e.Shift is a Boolean,
    ''' and comparing it with 0 tests for False.
    ''' </summary>
    Private Sub frm_Importar_Dados_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        Try
            ' The comparison uses And rather than AndAlso, so both sides are always evaluated.
            ' Both are plain comparisons, so the result is the same.
            If e.KeyCode = Variaveis.Cd_Sair And e.Shift = 0 Then
                e.Handled = False
                Me.Close()
            End If
        Catch ex As Exception
            Call Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod.Name, Me.Name)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Every key press on the form goes to Enter_Tab together with the event arguments. Any
    ''' exception is reported through Trata_Erros with the name of this handler.
    ''' </summary>
    Private Sub frm_Importar_Pedido_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        Try
            Call Enter_Tab(Me, e)
        Catch ex As Exception
            Call Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod.Name, Me.Name)
            Exit Sub
        End Try
    End Sub
    ''' <summary>
    ''' Runs in this order: assign the toolbar images, apply the form settings, then check the date
    ''' format. All three happen at load, before the user can start an import.
    ''' </summary>
    Private Sub frm_Importar_Pedido_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            Call Carrega_Imagens()
            Call Carrega_Configuracoes_Formulario(Me)
            Call Verifica_DateFormat()
        Catch ex As Exception
            Call Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod.Name, Me.Name)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Takes the toolbar images from the shared image list by fixed position. If a position does
    ''' not exist, the exception is shown through MsgBox with Err.Description and is not passed to
    ''' Trata_Erros.
    ''' </summary>
    Private Sub Carrega_Imagens()
        Try
            bar_Menu.ImageList = Variaveis.img_Menus
            btn_Ajuda.Image = Variaveis.img_Menus.Images(7)
            btn_Executar.Image = Variaveis.img_Menus.Images(20)
            btn_Sair.Image = Variaveis.img_Menus.Images(9)

        Catch
            MsgBox(Err.Description, vbOKOnly)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the previous summary and then repeats the validation done by the pickers. This means
    ''' a folder whose valid files were removed after it was selected is refused here, before any
    ''' database work begins.
    ''' </summary>
    Private Sub btn_Executar_Click(sender As Object, e As EventArgs) Handles btn_Executar.Click
        TreeView.Nodes.Clear()
        ' OrElse short-circuits, so GetType is never called on Nothing. The FileInfo branch checks
        ' the name rule again, and the DirectoryInfo branch lists the folder again and requires at
        ' least one matching file.
        If _path Is Nothing OrElse
                (_path.GetType() = GetType(FileInfo) AndAlso
                Not (_path.Name.ToLower.StartsWith("tabelaibptax") AndAlso
                Not Path.GetFileNameWithoutExtension(_path.Name).Length < 13)) OrElse
                (_path.GetType() = GetType(DirectoryInfo) AndAlso
                Not DirectCast(_path, DirectoryInfo).GetFiles.Any(Function(f) f.Name.ToLower.StartsWith("tabelaibptax") AndAlso
                                                                  Not Path.GetFileNameWithoutExtension(f.Name).Length < 13)) Then

            MsgBox("Arquivo não existe! Favor informe o caminho correto e tente novamente.", vbExclamation, My.Application.Info.Title)
            txt_Caminho_Arquivo.Focus()
            Exit Sub
        End If

        Call Importar_Arquivo_IBPT()
    End Sub

    ''' <summary>
    ''' Does not close the form directly. It sends the configured exit key to the active window,
    ''' which reaches the KeyDown handler above. That handler then closes the form, so the button
    ''' and the key share one exit path.
    ''' </summary>
    Private Sub btn_Sair_Click(sender As Object, e As EventArgs) Handles btn_Sair.Click
        Try
            ' The key description returned by Busca_Descricao_Tecla is wrapped in braces, which is
            ' how SendKeys expects a named key.
            SendKeys.Send("{" & Busca_Descricao_Tecla(Variaveis.Cd_Sair) & "}")
        Catch ex As Exception
            Call Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod.Name, Me.Name)
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' The import works in three levels: it loops over the selected files, then over the lines of
    ''' each file, then over the branches of that file's state. Each line is handled by the value in
    ''' its third field. A value of 1 means NBS and a value of 0 means NCM; any other value, such as
    ''' a header line, is skipped but still advances the progress bar. The field positions used
    ''' below are: 0 the code, 1 the EX number, 3 the description, 4 to 7 the four rates, 8 and 9
    ''' the start and end dates, and 10 to 12 the key, version and source.
    ''' </summary>
    Private Sub Importar_Arquivo_IBPT()
        ' If any control still has a pending ErrorProvider message, focus moves to the first such
        ' control and nothing is imported.
        If Verifica_ErrorProvider(Me, Variaveis.ErrorProvider) Then
            MsgBox("Existem campos que ainda não foram validados. Favor Corrigir!", vbExclamation, My.Application.Info.Title)
            Call Seta_Foco_Erro(Variaveis.ErrorProvider, Me)
            Exit Sub
        End If

        Dim dados() As String
        Dim Comando As String = ""

        ' The insert and update counters grow by one per CSV line, however many branch rows that
        ' line wrote. They are summed across all files for the final summary.
        Dim registrosCadastrados As Long = 0
        Dim registrosAtualizados As Long = 0
        ' These three recordsets are reused for every line and closed before each reopen. They all
        ' share CnBanco and use client-side cursors, so ADO fills RecordCount and the existence
        ' checks below can rely on it.
        Dim rsNBS = New Recordset
        Dim rsEstadual = New Recordset
        Dim rsNCM = New Recordset

        Dim dtInicio As String = ""
        Dim dtFim As String = ""

        With rsNBS
            .ActiveConnection = CnBanco
            .CursorLocation = CursorLocationEnum.adUseClient
        End With
        With rsEstadual
            .ActiveConnection = CnBanco
            .CursorLocation = CursorLocationEnum.adUseClient
        End With
        With rsNCM
            .ActiveConnection = CnBanco
            .CursorLocation = CursorLocationEnum.adUseClient
        End With
        ' Any exception in the loops below ends the whole import in the single Catch. Files and
        ' lines already processed keep the changes that were executed up to that point.
        Try
            Call Loading_Inicia()
            Dim noPrincipal As TreeNode = TreeView.Nodes.Add("Informações Arquivo: " & txt_Caminho_Arquivo.Text)
            TreeView.SelectedNode = noPrincipal

            ' Collects the state code of every file taken from the selection, including files that
            ' are later skipped because the state has no active branch. The summary lists all of
            ' them.
            Dim estados As New List(Of String)

            Dim cronometro As New Stopwatch
            cronometro.Start()

            ' Builds the list of files to process. A single file was already validated by the
            ' picker and the execute button. A folder is filtered again with the same name rule,
            ' so only matching files are read.
            Dim paths As New List(Of FileInfo)
            If _path.GetType = GetType(FileInfo) Then
                paths.Add(_path)
            Else
                For Each arquivoDiretorio In DirectCast(_path, DirectoryInfo).GetFiles()
                    If arquivoDiretorio.Name.ToLower.StartsWith("tabelaibptax") AndAlso Not Path.GetFileNameWithoutExtension(arquivoDiretorio.Name).Length < 13 Then
                        paths.Add(arquivoDiretorio)
                    End If
                Next
            End If

            For Each arquivo As FileInfo In paths
                ' The state code is the two characters right after the 12-character prefix,
                ' converted to upper case. For example, TabelaIBPTaxSC17.1.A.csv gives SC.
                Dim uf As String = arquivo.Name.Substring(12, 2).ToUpper
                estados.Add(uf)

                ' Application.DoEvents lets the label repaint, because the whole import runs on
                ' the UI thread.
                lblUF.Text = uf
                Application.DoEvents()

                '
                ' Busca as empresas por estado para importar os registros
                '
                Dim empresasPorEstado As New Recordset
                ' Selects the active branches, where X_ATIVA = 1, whose entity's city belongs to
                ' this state. Only these branches receive rows from this file.
                With empresasPorEstado
                    .ActiveConnection = CnBanco
                    .CursorLocation = CursorLocationEnum.adUseClient
                    .Open(String.Format(
                        "SELECT FILIAIS.CD_EMPRESA, FILIAIS.CD_FILIAL " &
                              "FROM dbo.TBL_EMPRESAS_FILIAIS FILIAIS " &
                        "INNER JOIN dbo.TBL_ENTIDADES ENTIDADES ON ENTIDADES.CD_ENTIDADE = FILIAIS.CD_ENTIDADE " &
                        "INNER JOIN dbo.TBL_ENDERECO_CIDADES CIDADES ON CIDADES.CD_CIDADE = ENTIDADES.CD_CIDADE " &
                        "INNER JOIN dbo.TBL_ENDERECO_ESTADOS ESTADOS ON ESTADOS.CD_ESTADO = CIDADES.CD_ESTADO " &
                        "WHERE FILIAIS.X_ATIVA = 1 AND ESTADOS.DS_UF = '{0}'", Texto_Sql(uf)), , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                    '
                    ' Se não encontrou filiais no estado posulado, não importa os registros.
                    '
                    If .RecordCount <= 0 Then Continue For
                End With

                '
                ' Carrega as empresas/filiais em um dicionário.
                '
                Dim empresasFiliais As New Dictionary(Of Integer, Integer)
                ' Maps CD_FILIAL to CD_EMPRESA. Dictionary.Add throws if the query returns the
                ' same branch code twice, and the outer Catch then stops the whole import.
                While Not empresasPorEstado.EOF
                    Dim cdEmpresa As Integer = CInt(empresasPorEstado.Fields("CD_EMPRESA").Value)
                    Dim cdFilial As Integer = CInt(empresasPorEstado.Fields("CD_FILIAL").Value)
                    empresasFiliais.Add(cdFilial, cdEmpresa)
                    empresasPorEstado.MoveNext()
                End While

                '
                ' Importa a tabela de IBPT separado por estado
                '
                Dim linhasCSV() As String = File.ReadAllLines(arquivo.FullName, Encoding.GetEncoding("ISO-8859-1"))
                ' The bar's maximum is set to the file's line count. Each line adds one at the end
                ' of the loop, whether it was handled or skipped, so the bar fills completely for
                ' each file.
                ProgressBar.Value = 0
                ProgressBar.Maximum = linhasCSV.Length

                '
                ' Gerando um dicionário com as empresas e filiais que
                ' necessitam de atualização.
                '
                For Each line As String In linhasCSV
                    ' A fresh copy of the branch map is made for every line. Branches removed from
                    ' the copy after an update are therefore removed only for that line, and the
                    ' next line starts again from all branches of the state.
                    Dim empresasFiliaisClone As New Dictionary(Of Integer, Integer)
                    For Each kv As KeyValuePair(Of Integer, Integer) In empresasFiliais
                        empresasFiliaisClone.Add(kv.Key, kv.Value)
                    Next

                    ' Split on semicolons with no quote handling. A line with fewer than three
                    ' fields, such as an empty line, makes dados(2) throw, and the outer Catch
                    ' ends the import.
                    dados = Split(line, ";")

                    '
                    ' Trata a linha conforme o código retornado no CSV.
                    '
                    Select Case dados(2)
                        ' NBS line. If the NBS code already exists in the master table, the
                        ' branches that already have a row for this code, state and EX are
                        ' updated, and the other branches get new rows. If the code is new, the
                        ' master record is created first and every branch of the state gets a new
                        ' row.
                        Case "1"
                            '
                            ' Trata o código para NBS.
                            '
                            With rsNBS
                                ' The recordset is reused for every line, so it must be closed
                                ' before it can be opened with a new query.
                                If .State = ObjectStateEnum.adStateOpen Then .Close()
                                Comando = "SELECT * FROM DBO.TBL_MATERIAIS_NBS WHERE NR_NBS = '" &
                                    Texto_Sql(Trim(dados(0))) & "'"
                                .Open(Comando, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                                Comando = ""
                                ' RecordCount greater than zero means the NBS code already exists.
                                ' The UPDATE and INSERT below take CD_NBS from the current row of
                                ' this recordset.
                                If .RecordCount > 0 Then
                                    Variaveis.st_Status.Text = $"Aguarde... Gravando NBS - {Trim(dados(0))}"
                                    '
                                    ' Atualiza o código já existente.
                                    '
                                    If rsEstadual.State = ObjectStateEnum.adStateOpen Then rsEstadual.Close()
                                    ' The EX value is the trimmed second field when IsNumeric
                                    ' accepts it, and 0 otherwise. For example, an empty field
                                    ' gives 0 and 01 stays 01. The IN list contains every branch
                                    ' of the state, so only rows belonging to this state's active
                                    ' branches are found.
                                    Comando = String.Format(
                                        "SELECT DISTINCT CD_EMPRESA, CD_FILIAL " &
                                          "FROM DBO.TBL_MATERIAIS_NBS_ESTADO " &
                                         "WHERE NR_NBS = '{0}' " &
                                           "AND DS_UF = '{1}' " &
                                           "AND NR_EX = '{2}' " &
                                           "AND CD_FILIAL IN ({3})",
                                        Texto_Sql(Trim(dados(0))), Texto_Sql(uf), IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0), String.Join(",", empresasFiliaisClone.Keys))
                                    rsEstadual.Open(Comando, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                                    ' The key is CD_FILIAL. When several rows share a branch code,
                                    ' only the first CD_EMPRESA read is kept, and the ContainsKey
                                    ' test stops Add from throwing.
                                    Dim filiaisExistentes As New Dictionary(Of Integer, Integer)
                                    While Not rsEstadual.EOF
                                        If Not filiaisExistentes.ContainsKey(CInt(rsEstadual.Fields("CD_FILIAL").Value)) Then
                                            filiaisExistentes.Add(CInt(rsEstadual.Fields("CD_FILIAL").Value), CInt(rsEstadual.Fields("CD_EMPRESA").Value))
                                        End If
                                        rsEstadual.MoveNext()
                                    End While
                                    ' When Ds_Dateformat is dmy, the date texts from the CSV are
                                    ' stored exactly as they appear. Otherwise CDate parses them
                                    ' using the current culture and they are rewritten as
                                    ' yyyyMMdd. For example, a text that CDate reads as 1 July
                                    ' 2017 becomes 20170701. A text CDate cannot parse throws and
                                    ' ends the import.
                                    If Ds_Dateformat = "dmy" Then
                                        dtInicio = Trim(dados(8))
                                        dtFim = Trim(dados(9))
                                    Else
                                        dtInicio = CDate(Trim(dados(8))).ToString("yyyyMMdd")
                                        dtFim = CDate(Trim(dados(9))).ToString("yyyyMMdd")
                                    End If
                                    '
                                    ' Atualiza o código já existente.
                                    '
                                    If filiaisExistentes.Count > 0 Then
                                        ' One UPDATE rewrites the rates, validity dates and source
                                        ' fields for all existing branches at once. The branches
                                        ' are matched by code, state, EX and the CD_FILIAL list
                                        ' collected above.
                                        Dim updateNBSEstadual As New StringBuilder
                                        updateNBSEstadual.Append("UPDATE TBL_MATERIAIS_NBS_ESTADO SET ")
                                        updateNBSEstadual.Append($"CD_NBS = {rsNBS.Fields("CD_NBS").Value}, ")
                                        updateNBSEstadual.Append($"AL_NACIONAL_FEDERAL = '{Texto_Sql(Trim(dados(4)))}', ")
                                        updateNBSEstadual.Append($"AL_IMPORTADOS_FEDERAL = '{Texto_Sql(Trim(dados(5)))}', ")
                                        updateNBSEstadual.Append($"AL_ESTADUAL = '{Texto_Sql(Trim(dados(6)))}', ")
                                        updateNBSEstadual.Append($"AL_MUNICIPAL = '{Texto_Sql(Trim(dados(7)))}', ")
                                        updateNBSEstadual.Append($"DT_INICIO = '{Texto_Sql(Trim(dtInicio))}', ")
                                        updateNBSEstadual.Append($"DT_FIM = '{Texto_Sql(Trim(dtFim))}', ")
                                        updateNBSEstadual.Append($"DS_CHAVE = '{Texto_Sql(Trim(dados(10)))}', ")
                                        updateNBSEstadual.Append($"DS_VERSAO = '{Texto_Sql(Trim(dados(11)))}', ")
                                        updateNBSEstadual.Append($"DS_FONTE = '{Texto_Sql(Trim(dados(12)))}' ")
                                        updateNBSEstadual.Append($"WHERE NR_NBS = '{Texto_Sql(Trim(dados(0)))}' " &
                                                                 $"AND DS_UF = '{Texto_Sql(uf)}' " &
                                                                 $"AND NR_EX = {IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0)} " &
                                                                 $"AND CD_FILIAL IN ({String.Join(",", filiaisExistentes.Keys)})")

                                        CnBanco.Execute(updateNBSEstadual.ToString)
                                        ' One update counts as one record however many branches it
                                        ' touched. Right after this, the updated branches are
                                        ' removed from the copy by CD_FILIAL, the key the update
                                        ' used, so a branch stored under a different CD_EMPRESA
                                        ' receives no insert as well.
                                        registrosAtualizados += 1
                                        '
                                        ' remove as empresas que necessitam de atualização
                                        ' para que o programa insira o registro faltante na
                                        ' próxima inserção
                                        '
                                        empresasFiliaisClone = empresasFiliaisClone.Where(Function(f) Not filiaisExistentes.ContainsKey(f.Key)).ToDictionary(Function(f) f.Key, Function(v) v.Value)

                                    End If
                                    '
                                    ' Insere um registro que não existe no banco de dados.
                                    '
                                    If empresasFiliaisClone.Count > 0 Then
                                        ' Builds one value tuple per remaining branch, in the same
                                        ' order as the INSERT column list: company, branch,
                                        ' CD_NBS, state, code, the four rates, the dates, key,
                                        ' version, source and EX. For example, the map {3→1, 5→1}
                                        ' produces (1, 3, …),(1, 5, …).
                                        Dim values As New List(Of String)
                                        For Each kv As KeyValuePair(Of Integer, Integer) In empresasFiliaisClone
                                            values.Add($"({kv.Value}, {kv.Key}, {rsNBS.Fields("CD_NBS").Value}, '{Texto_Sql(uf)}', '{Texto_Sql(Trim(dados(0)))}', '{Texto_Sql(Trim(dados(4)))}', '{Texto_Sql(Trim(dados(5)))}', '{Texto_Sql(Trim(dados(6)))}', '{Texto_Sql(Trim(dados(7)))}', '{Texto_Sql(Trim(dtInicio))}' , '{Texto_Sql(Trim(dtFim))}', '{Texto_Sql(Trim(dados(10)))}', '{Texto_Sql(Trim(dados(11)))}', '{Texto_Sql(Trim(dados(12)))}', {IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0)})")
                                        Next

                                        CnBanco.Execute(String.Format("INSERT INTO dbo.TBL_MATERIAIS_NBS_ESTADO (CD_EMPRESA,CD_FILIAL,CD_NBS,DS_UF,NR_NBS,AL_NACIONAL_FEDERAL,AL_IMPORTADOS_FEDERAL,AL_ESTADUAL,AL_MUNICIPAL,DT_INICIO,DT_FIM,DS_CHAVE,DS_VERSAO,DS_FONTE,NR_EX) VALUES {0}", String.Join(",", values)))
                                        ' One multi-row INSERT counts as one inserted record,
                                        ' however many tuples it contained.
                                        registrosCadastrados += 1
                                    End If

                                Else
                                    '
                                    ' Insere um registro que não existe no banco de dados.
                                    '
                                    CnBanco.Execute("INSERT INTO dbo.TBL_MATERIAIS_NBS (NR_NBS," &
                                                    "                    DS_NBS," &
                                                    "                    CD_CAPITULO," &
                                                    "                    DS_ALIQUOTA," &
                                                    "                    DT_CADASTRO," &
                                                    "                    DT_ATUALIZACAO," &
                                                    "                    NR_ALIQUOTA_TRIBUTOS_NF," &
                                                    "                    NR_ALIQUOTA_TRIBUTOS_NF_IMPORTACAO," &
                                                    "                    CD_USUARIO," &
                                                    "                    CD_USUARIOAT)" &
                                                    $"VALUES                           ('{Texto_Sql(Trim(dados(0)))}', " &
                                                    $"                                  '{Texto_Sql(Trim(dados(3)))}', " &
                                                    $"                                  NULL, " &
                                                    $"                                  '', " &
                                                    $"                                  GETDATE(), " &
                                                    $"                                  GETDATE(), " &
                                                    $"                                  0, " &
                                                    $"                                  0, " &
                                                    $"                                  {Codigo_Usuario}, " &
                                                    $"                                  {Codigo_Usuario})")
                                    ' The new master record was inserted just before this, so
                                    ' CD_NBS is looked up again by its code. That value goes into
                                    ' every state row below, which is why this lookup must follow
                                    ' the master INSERT.
                                    Codigo_Pesquisado = Busca_Campo_Tabela(Me.Name, "CD_NBS", "TBL_MATERIAIS_NBS", "NR_NBS = '" & Texto_Sql(Trim(dados(0))) & "'", "")
                                    If Ds_Dateformat = "dmy" Then
                                        dtInicio = Trim(dados(8))
                                        dtFim = Trim(dados(9))
                                    Else
                                        dtInicio = CDate(Trim(dados(8))).ToString("yyyyMMdd")
                                        dtFim = CDate(Trim(dados(9))).ToString("yyyyMMdd")
                                    End If
                                    ' A new code has no state rows yet, so every branch in the
                                    ' copy gets a tuple. These tuples use the same column order as
                                    ' the insert for an existing code.
                                    Dim values As New List(Of String)
                                    For Each kv As KeyValuePair(Of Integer, Integer) In empresasFiliaisClone
                                        values.Add($"({kv.Value}, {kv.Key}, {Codigo_Pesquisado}, '{Texto_Sql(uf)}', '{Texto_Sql(Trim(dados(0)))}', '{Texto_Sql(Trim(dados(4)))}', '{Texto_Sql(Trim(dados(5)))}', '{Texto_Sql(Trim(dados(6)))}', '{Texto_Sql(Trim(dados(7)))}', '{Texto_Sql(Trim(dtInicio))}' , '{Texto_Sql(Trim(dtFim))}', '{Texto_Sql(Trim(dados(10)))}', '{Texto_Sql(Trim(dados(11)))}', '{Texto_Sql(Trim(dados(12)))}', {IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0)})")
                                    Next
                                    '
                                    ' Insere um registro que não existe no banco de dados.
                                    '
                                    CnBanco.Execute(String.Format("INSERT INTO dbo.TBL_MATERIAIS_NBS_ESTADO (CD_EMPRESA,CD_FILIAL,CD_NBS,DS_UF,NR_NBS,AL_NACIONAL_FEDERAL,AL_IMPORTADOS_FEDERAL,AL_ESTADUAL,AL_MUNICIPAL,DT_INICIO,DT_FIM,DS_CHAVE,DS_VERSAO,DS_FONTE,NR_EX) VALUES {0}", String.Join(",", values)))
                                    registrosCadastrados += 1
                                End If
                            End With

                        ' NCM line. It follows the same update-then-insert path as NBS, but uses
                        ' the NCM tables and their CD_NCM key.
                        Case "0"
                            '
                            ' Trata o código para NCM
                            '
                            With rsNCM
                                If .State = ObjectStateEnum.adStateOpen Then .Close()
                                ' Only CD_NCM is selected, which is the one column read from this
                                ' recordset later on.
                                Comando = "SELECT CD_NCM FROM DBO.TBL_MATERIAIS_NCM WHERE NR_NCM = '" &
                                    Texto_Sql(Trim(dados(0))) & "'"
                                .Open(Comando, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                                Comando = ""
                                If .RecordCount > 0 Then
                                    Variaveis.st_Status.Text = $"Aguarde... Gravando NCM - {Trim(dados(0))}"
                                    '
                                    ' Atualiza o código já existente.
                                    '
                                    If rsEstadual.State = ObjectStateEnum.adStateOpen Then rsEstadual.Close()
                                    ' As in the NBS path, the existing state rows for this code,
                                    ' state and EX are searched only among the state's active
                                    ' branches.
                                    Comando = String.Format(
                                        "SELECT DISTINCT CD_EMPRESA, CD_FILIAL " &
                                          "FROM DBO.TBL_MATERIAIS_NCM_ESTADO " &
                                         "WHERE NR_NCM = '{0}' " &
                                           "AND DS_UF = '{1}' " &
                                           "AND NR_EX = '{2}' " &
                                           "AND CD_FILIAL IN ({3})",
                                        Texto_Sql(Trim(dados(0))), Texto_Sql(uf), IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0), String.Join(",", empresasFiliaisClone.Keys))
                                    rsEstadual.Open(Comando, , CursorTypeEnum.adOpenDynamic, LockTypeEnum.adLockPessimistic)
                                    Dim filiaisExistentes As New Dictionary(Of Integer, Integer)
                                    While Not rsEstadual.EOF
                                        If Not filiaisExistentes.ContainsKey(CInt(rsEstadual.Fields("CD_FILIAL").Value)) Then
                                            filiaisExistentes.Add(CInt(rsEstadual.Fields("CD_FILIAL").Value), CInt(rsEstadual.Fields("CD_EMPRESA").Value))
                                        End If
                                        rsEstadual.MoveNext()
                                    End While
                                    If Ds_Dateformat = "dmy" Then
                                        dtInicio = Trim(dados(8))
                                        dtFim = Trim(dados(9))
                                    Else
                                        dtInicio = CDate(Trim(dados(8))).ToString("yyyyMMdd")
                                        dtFim = CDate(Trim(dados(9))).ToString("yyyyMMdd")
                                    End If
                                    '
                                    ' Atualiza o código já existente.
                                    '
                                    If filiaisExistentes.Count > 0 Then
                                        ' Updates in one statement the existing NCM rows of the
                                        ' branches found above. The rows are matched by code,
                                        ' state, EX and branch list.
                                        Dim updateNCMEstadual As New StringBuilder
                                        updateNCMEstadual.Append("UPDATE TBL_MATERIAIS_NCM_ESTADO SET ")
                                        updateNCMEstadual.Append($"CD_NCM = {rsNCM.Fields("CD_NCM").Value}, ")
                                        updateNCMEstadual.Append($"AL_NACIONAL_FEDERAL = '{Texto_Sql(Trim(dados(4)))}', ")
                                        updateNCMEstadual.Append($"AL_IMPORTADOS_FEDERAL = '{Texto_Sql(Trim(dados(5)))}', ")
                                        updateNCMEstadual.Append($"AL_ESTADUAL = '{Texto_Sql(Trim(dados(6)))}', ")
                                        updateNCMEstadual.Append($"AL_MUNICIPAL = '{Texto_Sql(Trim(dados(7)))}', ")
                                        updateNCMEstadual.Append($"DT_INICIO = '{Texto_Sql(Trim(dtInicio))}', ")
                                        updateNCMEstadual.Append($"DT_FIM = '{Texto_Sql(Trim(dtFim))}', ")
                                        updateNCMEstadual.Append($"DS_CHAVE = '{Texto_Sql(Trim(dados(10)))}', ")
                                        updateNCMEstadual.Append($"DS_VERSAO = '{Texto_Sql(Trim(dados(11)))}', ")
                                        updateNCMEstadual.Append($"DS_FONTE = '{Texto_Sql(Trim(dados(12)))}' ")
                                        updateNCMEstadual.Append($"WHERE NR_NCM = '{Texto_Sql(Trim(dados(0)))}' " &
                                                                 $"AND DS_UF = '{Texto_Sql(uf)}' " &
                                                                 $"AND NR_EX = {IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0)} " &
                                                                 $"AND CD_FILIAL IN ({String.Join(",", filiaisExistentes.Keys)})")

                                        CnBanco.Execute(updateNCMEstadual.ToString)
                                        ' One update counts as one record however many branches it
                                        ' touched. Right after this, the updated branches are
                                        ' removed from the copy by CD_FILIAL, the key the update
                                        ' used, so a branch stored under a different CD_EMPRESA
                                        ' receives no insert as well.
                                        registrosAtualizados += 1
                                        '
                                        ' remove as empresas que necessitam de atualização
                                        ' para que o programa insira o registro faltante na
                                        ' próxima inserção
                                        '
                                        empresasFiliaisClone = empresasFiliaisClone.Where(Function(f) Not filiaisExistentes.ContainsKey(f.Key)).ToDictionary(Function(f) f.Key, Function(v) v.Value)

                                    End If
                                    '
                                    ' Insere um registro que não existe no banco de dados.
                                    '
                                    If empresasFiliaisClone.Count > 0 Then
                                        ' Remaining branches, meaning those with no row for this
                                        ' code, state and EX, each get one tuple in a single
                                        ' multi-row INSERT.
                                        Dim values As New List(Of String)
                                        For Each kv As KeyValuePair(Of Integer, Integer) In empresasFiliaisClone
                                            values.Add($"({kv.Value}, {kv.Key}, {rsNCM.Fields("CD_NCM").Value}, '{Texto_Sql(uf)}', '{Texto_Sql(Trim(dados(0)))}', '{Texto_Sql(Trim(dados(4)))}', '{Texto_Sql(Trim(dados(5)))}', '{Texto_Sql(Trim(dados(6)))}', '{Texto_Sql(Trim(dados(7)))}', '{Texto_Sql(Trim(dtInicio))}' , '{Texto_Sql(Trim(dtFim))}', '{Texto_Sql(Trim(dados(10)))}', '{Texto_Sql(Trim(dados(11)))}', '{Texto_Sql(Trim(dados(12)))}', {IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0)})")
                                        Next

                                        CnBanco.Execute(String.Format("INSERT INTO dbo.TBL_MATERIAIS_NCM_ESTADO (CD_EMPRESA,CD_FILIAL,CD_NCM,DS_UF,NR_NCM,AL_NACIONAL_FEDERAL,AL_IMPORTADOS_FEDERAL,AL_ESTADUAL,AL_MUNICIPAL,DT_INICIO,DT_FIM,DS_CHAVE,DS_VERSAO,DS_FONTE,NR_EX) VALUES {0}", String.Join(",", values)))
                                        registrosCadastrados += 1
                                    End If

                                Else
                                    '
                                    ' Insere um registro que não existe no banco de dados.
                                    '
                                    CnBanco.Execute("INSERT INTO dbo.TBL_MATERIAIS_NCM (NR_NCM," &
                                                    "                    DS_NCM," &
                                                    "                    CD_CAPITULO, " &
                                                    " DS_ALIQUOTA, " &
                                                    " DT_CADASTRO, " &
                                                    " DT_ATUALIZACAO, " &
                                                    " NR_ALIQUOTA_TRIBUTOS_NF," &
                                                    " NR_ALIQUOTA_TRIBUTOS_NF_IMPORTACAO," &
                                                    " X_NBS," &
                                                    " CD_USUARIO," &
                                                    " CD_USUARIOAT)" &
                                                    $"VALUES                           ('{Texto_Sql(Trim(dados(0)))}', " &
                                                    $"                                  '{Texto_Sql(Trim(dados(3)))}', " &
                                                    $"                                  NULL, " &
                                                    $"                                  '', " &
                                                    $"                                  GETDATE(), " &
                                                    $"                                  GETDATE(), " &
                                                    $"                                  0, " &
                                                    $"                                  0, " &
                                                    $"                                  0, " &
                                                    $"                                  {Codigo_Usuario}, " &
                                                    $"                                  {Codigo_Usuario})")
                                    ' The new CD_NCM is read back by code after the master INSERT,
                                    ' which also set X_NBS to 0, so that the state rows below can
                                    ' reference it.
                                    Codigo_Pesquisado = Busca_Campo_Tabela(Me.Name, "CD_NCM", "TBL_MATERIAIS_NCM", "NR_NCM = '" & Texto_Sql(Trim(dados(0))) & "'", "")
                                    If Ds_Dateformat = "dmy" Then
                                        dtInicio = Trim(dados(8))
                                        dtFim = Trim(dados(9))
                                    Else
                                        dtInicio = CDate(Trim(dados(8))).ToString("yyyyMMdd")
                                        dtFim = CDate(Trim(dados(9))).ToString("yyyyMMdd")
                                    End If
                                    ' Every branch of the state receives a row for the newly
                                    ' created NCM code.
                                    Dim values As New List(Of String)
                                    For Each kv As KeyValuePair(Of Integer, Integer) In empresasFiliaisClone
                                        values.Add($"({kv.Value}, {kv.Key}, {Codigo_Pesquisado}, '{Texto_Sql(uf)}', '{Texto_Sql(Trim(dados(0)))}', '{Texto_Sql(Trim(dados(4)))}', '{Texto_Sql(Trim(dados(5)))}', '{Texto_Sql(Trim(dados(6)))}', '{Texto_Sql(Trim(dados(7)))}', '{Texto_Sql(Trim(dtInicio))}' , '{Texto_Sql(Trim(dtFim))}', '{Texto_Sql(Trim(dados(10)))}', '{Texto_Sql(Trim(dados(11)))}', '{Texto_Sql(Trim(dados(12)))}', {IIf(IsNumeric(Trim(dados(1))), Trim(dados(1)), 0)})")
                                    Next
                                    '
                                    ' Insere um registro que não existe no banco de dados.
                                    '
                                    CnBanco.Execute(String.Format("INSERT INTO dbo.TBL_MATERIAIS_NCM_ESTADO (CD_EMPRESA,CD_FILIAL,CD_NCM,DS_UF,NR_NCM,AL_NACIONAL_FEDERAL,AL_IMPORTADOS_FEDERAL,AL_ESTADUAL,AL_MUNICIPAL,DT_INICIO,DT_FIM,DS_CHAVE,DS_VERSAO,DS_FONTE,NR_EX) VALUES {0}", String.Join(",", values)))
                                    registrosCadastrados += 1
                                End If
                            End With
                    End Select
                    ' Runs for every line, including lines whose third field is neither 0 nor 1,
                    ' so the bar reaches its maximum exactly.
                    ProgressBar.Value += 1
                Next line
            Next

            ' Minutes and Seconds are the components of the elapsed TimeSpan, not totals, and
            ' hours are not shown. For example, 125 seconds appears as 2 minutos e 5 segundos. The
            ' plural s is added from 2 upward.
            cronometro.Stop()
            TreeView.Nodes.Add($"Tempo decorrido: {cronometro.Elapsed.Minutes} minuto{IIf(cronometro.Elapsed.Minutes >= 2, "s", "")} e {cronometro.Elapsed.Seconds} segundo{IIf(cronometro.Elapsed.Seconds >= 2, "s", "")}")
            noPrincipal = TreeView.Nodes.Add($"Foram inseridos {registrosCadastrados} novos registros.")
            noPrincipal = TreeView.Nodes.Add($"Foram atualizados {registrosAtualizados} registros.")
            noPrincipal = TreeView.Nodes.Add($"Estados atualizados: {String.Join(",", estados)}")
            noPrincipal = TreeView.Nodes.Add("Operação Concluída com Sucesso.")

            ' Loading_Fim runs on the success path here and again in the Catch, so the loading
            ' indicator is closed whether or not the import fails.
            Call Loading_Fim()
            MsgBox("IMPORTAÇÃO REALIZADA COM SUCESSO!", vbInformation, My.Application.Info.Title)
            Variaveis.st_Status.Text = "Pronto."
            Application.DoEvents()
        Catch ex As Exception
            ' Reports the error together with this method's name. Loading_Fim is then called and
            ' the method exits, and no summary is written.
            Call Trata_Erros(ex.Message & vbNewLine & "Natureza do Evento: " & MethodBase.GetCurrentMethod.Name, Me.Name)
            Call Loading_Fim()
            Exit Sub
        End Try

    End Sub
End Class
