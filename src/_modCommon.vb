' Builds a SQL Server connection string from fixed server, catalog and login values, and loads
' every row of t_Customize into a DataTable. fc_dbSelect_Customize uses the caller's connection
' when one is passed, and otherwise opens its own from that string and closes it afterwards. Any
' exception makes it return Nothing rather than a table.
Module _modCommon

    Public g_dtCustomize As DataTable

    ''' <summary>
    ''' Members take consecutive Byte values from 0, so CusValue is 3.
    ''' </summary>
    Public Enum emCustomizeKT As Byte
        CUS_PK = 0
        CusItem
        CusName
        CusValue
    End Enum

    Public Function fc_DBConn_KTCloudOKOCS() As String
        Dim l_strDBServer As String = ""
        Dim l_strDBName As String = ""
        Dim l_strDBID As String = ""
        Dim l_strDBPw As String = ""

        l_strDBServer = "db.example"
        l_strDBName = "okocs"
        l_strDBID = "<DB_USER_ID>"
        l_strDBPw = fc_DBConn_KTCloudOKOCS_GetPass()

        ' The ",51021" after the server name is the SQL Server syntax for an explicit port, and
        ' Connection Timeout is in seconds.
        Return "Persist Security Info=False; " & _
                "Server=" & l_strDBServer & ",51021; " & _
                "Initial Catalog=" & l_strDBName & "; " & _
                "User ID=" & l_strDBID & "; " & _
                "Password=" & l_strDBPw & "; " & _
                "Connection Timeout=15; "

    End Function

    Private Function fc_DBConn_KTCloudOKOCS_GetPass() As String
        ' The password is the two parts joined in order, Sub1 then Sub2.
        Return fc_DBConn_KTCloudOKOCS_GetPassSub1() & fc_DBConn_KTCloudOKOCS_GetPassSub2()
    End Function
    Private Function fc_DBConn_KTCloudOKOCS_GetPassSub1() As String
        Return "<DB_PASSWORD_PART1>"
    End Function
    Private Function fc_DBConn_KTCloudOKOCS_GetPassSub2() As String
        Return "<DB_PASSWORD_PART2>"
    End Function
    ''' <summary>
    ''' A passed-in connection must already be open, since ExecuteReader needs one.
    ''' </summary>
    Public Function fc_dbSelect_Customize(Optional ByRef sqlConn As SqlClient.SqlConnection = Nothing) As DataTable

        Dim dt As New DataTable

        Dim l_bConnOpen As Boolean = False
        Dim sqlCmd As SqlClient.SqlCommand = Nothing
        Dim sqlReader As SqlClient.SqlDataReader = Nothing
        Dim l_strSQL As String = ""

        Try
            '커넥션 생성
            If sqlConn Is Nothing Then
                sqlConn = New SqlClient.SqlConnection(fc_DBConn_KTCloudOKOCS)
                sqlConn.Open()
                l_bConnOpen = True
            End If

            sqlCmd = New SqlClient.SqlCommand
            sqlCmd.Connection = sqlConn

            l_strSQL = "SELECT * FROM t_Customize "


            sqlCmd.CommandText = l_strSQL
            sqlReader = sqlCmd.ExecuteReader()
            ' With no rows, Load is skipped, so an empty table with no columns is returned, not
            ' Nothing.
            If sqlReader.HasRows Then
                dt.Load(sqlReader)
            End If
            sqlReader.Close()

        Catch ex As Exception
            ' Callers must tell this failure result apart from an empty table.
            dt = Nothing
        Finally
            If Not sqlReader Is Nothing Then
                sqlReader.Close()
                sqlReader = Nothing
            End If
            If Not sqlCmd Is Nothing Then
                sqlCmd = Nothing
            End If

            '커넥션 Open -> Close
            If l_bConnOpen = True Then
                ' Only a connection opened by this call is closed, and the ByRef argument is reset
                ' to Nothing; a borrowed connection stays open.
                If Not sqlConn Is Nothing Then
                    If sqlConn.State = ConnectionState.Open Then
                        sqlConn.Close()
                    End If
                    sqlConn = Nothing
                End If
            End If
        End Try

        Return dt
    End Function

End Module
