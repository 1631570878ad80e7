' The page's database helper: one connection to tpsms (connection string "tpsms" in Web.config),
' on which every statement runs, so that what runs inside a transaction joins it.
Public Class cCommon

    Public Conn As New MySqlClient.MySqlConnection(ConfigurationManager.ConnectionStrings("tpsms").ConnectionString)

    Private Function newCommand(ByVal sql As String, ByVal params As Hashtable) As MySqlClient.MySqlCommand
        Dim cmd As New MySqlClient.MySqlCommand(sql, Conn)
        For Each param As DictionaryEntry In params
            cmd.Parameters.AddWithValue(param.Key, param.Value)
        Next
        Return cmd
    End Function

    Public Sub execReader(ByVal sql As String, ByVal params As Hashtable, ByVal dt As DataTable)
        ' The adapter opens a closed connection and closes it again; an open one it leaves open.
        Dim adapter As New MySqlClient.MySqlDataAdapter(newCommand(sql, params))
        adapter.Fill(dt)
    End Sub

    Public Function execNonQuery(ByVal sql As String, ByVal params As Hashtable) As Integer
        Dim wasClosed As Boolean = Conn.State = ConnectionState.Closed
        If wasClosed Then Conn.Open()
        Try
            Return newCommand(sql, params).ExecuteNonQuery()
        Finally
            If wasClosed Then Conn.Close()
        End Try
    End Function

    Public Function getNow() As DateTime
        Dim dt As New DataTable
        execReader("SELECT NOW()", New Hashtable, dt)
        Return dt.Rows(0)(0)
    End Function

End Class
