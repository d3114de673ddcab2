Public Class StdregTests
    <Fact>
    Public Sub Probe()
        Using cn As New Data.SqlClient.SqlConnection("Server=localhost,1433;Database=ARCPROC;User ID=sa;Password=x")
            cn.Open()
            Dim cmd As New Data.SqlClient.SqlCommand("INSERT INTO regedit VALUES (@a,'*','Business','Business','Debug','DisableMutex','1')", cn)
            cmd.Parameters.AddWithValue("@a", "pc1")
            Console.WriteLine("ins=" & cmd.ExecuteNonQuery())
            cmd = New Data.SqlClient.SqlCommand("SELECT TOP 1 re_valprop, re_pc FROM regedit WHERE re_pc = @a ORDER BY re_user DESC", cn)
            cmd.Parameters.AddWithValue("@a", "pc1")
            Dim dr = cmd.ExecuteReader()
            Console.WriteLine("rows=" & dr.HasRows)
            dr.Read()
            Console.WriteLine("val=" & dr.Item("re_valprop").ToString)
            dr.Close()
            cmd = New Data.SqlClient.SqlCommand("DELETE FROM regedit", cn)
            Console.WriteLine("del=" & cmd.ExecuteNonQuery())
            Try
                cmd = New Data.SqlClient.SqlCommand("SELECT nope FROM regedit", cn)
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                Console.WriteLine("err=" & ex.Message)
            End Try
        End Using
        Throw New Exception("end")
    End Sub
End Class
