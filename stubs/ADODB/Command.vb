' Stand-in for COM ADO's Command: runs CommandText with its "?" placeholders bound, in order, to
' the values given to Execute.
Public Class Command
    Public Property ActiveConnection As Connection
    Public Property CommandText As String

    Public Function Execute(Optional ByRef RecordsAffected As Object = Nothing, Optional Parameters As Object() = Nothing) As Recordset
        Dim rs As New Recordset With {.CursorLocation = ActiveConnection.CursorLocation}
        rs.Open(CommandText, ActiveConnection, Parametros:=Parameters)
        Return rs
    End Function
End Class
