' Stand-in for COM ADO's Recordset: the rows are read whole on Open, so RecordCount is real.
' NULL reads as DBNull.Value.
Imports MySqlConnector

Public Class Recordset
    Public Property ActiveConnection As Connection
    Public Property CursorLocation As CursorLocationEnum = CursorLocationEnum.adUseServer
    Private _linhas As New List(Of Object())
    Private _posicao As Integer
    Private _aberto As Boolean
    Public ReadOnly Property Fields As New Fields(Me)

    ''' <summary>
    ''' CursorType, LockType and Options are ignored in this stub and every row is read at once,
    ''' unlike ADO, which opens the cursor they ask for.
    ''' </summary>
    Public Sub Open(Source As String, Optional ActiveConnection As Object = Nothing, Optional CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified,
                    Optional LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional Options As Integer = -1, Optional Parametros As Object() = Nothing)
        If _aberto Then Throw New InvalidOperationException("Operation is not allowed when the object is open.")
        If ActiveConnection IsNot Nothing Then Me.ActiveConnection = ActiveConnection
        _linhas.Clear()
        Fields.Nomes.Clear()
        Using comando As New MySqlCommand(TSql.Traduzir(Source), Me.ActiveConnection.Conexao)
            For Each parametro In If(Parametros, New Object() {})
                comando.Parameters.Add(New MySqlParameter With {.Value = If(parametro, DBNull.Value)})
            Next
            Using leitor = comando.ExecuteReader()
                For i = 0 To leitor.FieldCount - 1
                    Fields.Nomes.Add(leitor.GetName(i))
                Next
                While leitor.Read()
                    Dim valores(leitor.FieldCount - 1) As Object
                    leitor.GetValues(valores)
                    _linhas.Add(valores)
                End While
            End Using
        End Using
        _posicao = 0
        _aberto = True
    End Sub

    Public ReadOnly Property State As ObjectStateEnum
        Get
            Return If(_aberto, ObjectStateEnum.adStateOpen, ObjectStateEnum.adStateClosed)
        End Get
    End Property

    Public ReadOnly Property RecordCount As Integer
        Get
            ' A server-side recordset gives -1 here whatever its cursor type, unlike ADO, where a
            ' static or keyset server cursor reports the real count.
            Return If(CursorLocation = CursorLocationEnum.adUseClient, _linhas.Count, -1)
        End Get
    End Property

    Public ReadOnly Property EOF As Boolean
        Get
            Return _posicao >= _linhas.Count
        End Get
    End Property

    Public Sub MoveNext()
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        _posicao += 1
    End Sub

    Public Sub Close()
        If Not _aberto Then Throw New InvalidOperationException("Operation is not allowed when the object is closed.")
        _aberto = False
        _linhas.Clear()
    End Sub

    Friend Function Valor(indice As Integer) As Object
        If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
        Return _linhas(_posicao)(indice)
    End Function
End Class

Public Class Fields
    Private ReadOnly _recordset As Recordset
    Friend ReadOnly Nomes As New List(Of String)

    Friend Sub New(recordset As Recordset)
        _recordset = recordset
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return Nomes.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(Index As Object) As Field
        Get
            Dim i As Integer = If(TypeOf Index Is String, Nomes.FindIndex(Function(n) String.Equals(n, Index, StringComparison.OrdinalIgnoreCase)), CInt(Index))
            If i < 0 OrElse i >= Nomes.Count Then Throw New IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & Index)
            Return New Field(Nomes(i), Function() _recordset.Valor(i))
        End Get
    End Property
End Class

Public Class Field
    Public ReadOnly Property Name As String
    Private ReadOnly _valor As Func(Of Object)

    Friend Sub New(nome As String, valor As Func(Of Object))
        Name = nome
        _valor = valor
    End Sub

    Public ReadOnly Property Value As Object
        Get
            Return _valor()
        End Get
    End Property
End Class
