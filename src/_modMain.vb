Module _modMain

    Sub Main()
        g_dtCustomize = fc_dbSelect_Customize()

        If g_dtCustomize Is Nothing Then
            Console.WriteLine("t_Customize could not be read.")
            Return
        End If

        For Each l_dr As DataRow In g_dtCustomize.Rows
            Console.WriteLine(l_dr(emCustomizeKT.CusItem) & vbTab & l_dr(emCustomizeKT.CusName) & vbTab & l_dr(emCustomizeKT.CusValue))
        Next
    End Sub

End Module
