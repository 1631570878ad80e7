' cCommon as the page uses it: parameters by name, and statements inside a transaction on Conn.
Public Class CommonTests

    ''' <summary>
    ''' A GUID in the name keeps each run's row apart from rows left by earlier runs, so Single()
    ''' finds exactly the row this insert made.
    ''' </summary>
    <Fact>
    Public Sub ParameterisedInsertIsReadBack()
        Dim common As New cCommon, name As String = "common " & Guid.NewGuid().ToString()
        Dim ht As New Hashtable From {{"?ScheduleName", name}}
        ' execNonQuery opens the closed Conn itself and returns the affected-row count, 1 for this
        ' single insert.
        Assert.Equal(1, common.execNonQuery("insert into tpsms.schedule(ScheduleName)values(?ScheduleName)", ht))
        Dim dt As New DataTable
        common.execReader("SELECT id,ScheduleName FROM tpsms.schedule where ScheduleName=?ScheduleName", ht, dt)
        Assert.Equal(name, dt.Rows.Cast(Of DataRow).Single()("ScheduleName"))
        ' Each call closes a connection it opened itself, so the shared Conn ends closed after
        ' both.
        Assert.Equal(ConnectionState.Closed, common.Conn.State)
    End Sub

    <Fact>
    Public Sub RolledBackTransactionLeavesNoRow()
        Dim common As New cCommon, name As String = "common " & Guid.NewGuid().ToString()
        Dim ht As New Hashtable From {{"?ScheduleName", name}}
        ' Opening Conn before the transaction makes execNonQuery find it open, so it neither opens
        ' nor closes it and the insert runs inside trans.
        common.Conn.Open()
        Dim trans = common.Conn.BeginTransaction()
        common.execNonQuery("insert into tpsms.schedule(ScheduleName)values(?ScheduleName)", ht)
        Assert.Equal(ConnectionState.Open, common.Conn.State)
        trans.Rollback()
        common.Conn.Close()
        Dim dt As New DataTable
        ' The rollback leaves no row with the name, read back on the same Conn, which the adapter
        ' opens for this read.
        common.execReader("SELECT id FROM tpsms.schedule where ScheduleName=?ScheduleName", ht, dt)
        Assert.Equal(0, dt.Rows.Count)
    End Sub

End Class
