' Stand-in for COM ADO's Connection over SQL Server: opens a MariaDB session through MySqlConnector
' and hands it each statement after the T-SQL rewrites of TSql.
Imports MySqlConnector

Public Class Connection
    Friend Conexao As MySqlConnection
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(Conexao IsNot Nothing AndAlso Conexao.State = Data.ConnectionState.Open, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property

    ''' <summary>
    ''' Takes an ADO connection string (Provider=…;Data Source=…;Initial Catalog=…;User ID=…;Password=…).
    ''' The provider is SQL Server's, so it is dropped; the rest is passed on.
    ''' </summary>
    Public Sub Open(ConnectionString As String)
        Dim partes As New List(Of String)
        For Each parte In ConnectionString.Split(";"c)
            If parte.Trim <> "" AndAlso Not parte.Trim.StartsWith("Provider", StringComparison.OrdinalIgnoreCase) Then partes.Add(parte)
        Next
        Conexao = New MySqlConnection(String.Join(";", partes))
        Conexao.Open()
        ' String literals read as SQL Server reads them: a backslash is a plain character.
        Using comando As New MySqlCommand("SET SESSION sql_mode = CONCAT(@@sql_mode, ',NO_BACKSLASH_ESCAPES')", Conexao)
            comando.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Execute(CommandText As String) As Recordset
        Dim rs As New Recordset With {.CursorLocation = CursorLocation}
        rs.Open(CommandText, Me)
        Return rs
    End Function

    Public Sub Close()
        Conexao.Close()
    End Sub
End Class
