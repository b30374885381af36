' The README's short example: write a named system parameter, read it back and print it with the
' database server's time. Needs the SQL Server stand-in listening on 127.0.0.1:1433.
Module Example
    Sub Main(ByVal args() As String)
        g_Data = New DataBase("Data Source=127.0.0.1;Initial Catalog=dbZhiBan;User ID=sa;Password=sa")
        Dim value As String = If(args.Length > 0, args(0), "你好")
        toolsfrm.AddParameters("示例参数", value)
        Console.WriteLine("示例参数 = " & toolsfrm.ParametersString("示例参数") &
                          " (server time " & ClsCommon.GetServerTime().ToString("yyyy-MM-dd HH:mm:ss") & ")")
    End Sub
End Module
