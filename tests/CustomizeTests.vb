' Each test starts the SQL Server stand-in on port 51021 as it needs it; Dispose stops it.
Public Class CustomizeTests
    Implements IDisposable

    Private m_prcServer As Process

    Private Sub sb_StartServer(Optional p_strFiles As String = "t_Customize.sql rows.sql")
        m_prcServer = Process.Start(New ProcessStartInfo("dotnet", "SqlServerStandIn.dll 51021 " & p_strFiles) With {.RedirectStandardOutput = True})
        m_prcServer.StandardOutput.ReadLine()
    End Sub

    <Fact>
    Sub OwnConnection_ReturnsEveryRow_AndClosesIt()
        sb_StartServer()
        Dim l_conn As SqlClient.SqlConnection = Nothing
        Dim l_dt As DataTable = fc_dbSelect_Customize(l_conn)
        Assert.Equal(2, l_dt.Rows.Count)
        Assert.Equal(Of Object)("Blue", l_dt.Rows(0)(emCustomizeKT.CusValue))
        Assert.Null(l_conn)
    End Sub

    <Fact>
    Sub BorrowedConnection_StaysOpen()
        sb_StartServer()
        Dim l_conn As New SqlClient.SqlConnection(fc_DBConn_KTCloudOKOCS())
        l_conn.Open()
        Assert.Equal(2, fc_dbSelect_Customize(l_conn).Rows.Count)
        Assert.Equal(ConnectionState.Open, l_conn.State)
    End Sub

    <Fact>
    Sub NoRows_GivesEmptyTable()
        sb_StartServer("t_Customize.sql")
        Assert.Equal(0, fc_dbSelect_Customize().Columns.Count)
    End Sub

    <Fact>
    Sub ClosedConnectionOrNoServer_GivesNothing()
        Assert.Null(fc_dbSelect_Customize(New SqlClient.SqlConnection(fc_DBConn_KTCloudOKOCS())))
        Assert.Null(fc_dbSelect_Customize())
    End Sub

    <Fact>
    Sub Main_WritesEachRow()
        sb_StartServer()
        Dim l_sw As New IO.StringWriter
        Console.SetOut(l_sw)
        _modMain.Main()
        Assert.Contains("Color" & vbTab & "Background" & vbTab & "Blue", l_sw.ToString())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_prcServer?.Kill()
        m_prcServer?.WaitForExit()
        SqlClient.SqlConnection.ClearAllPools()
    End Sub

End Class
