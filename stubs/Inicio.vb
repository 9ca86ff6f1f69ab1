' Starts both stand-ins: stubs.exe <folder> [port] serves the SQL Server stand-in on localhost (port 1433
' unless given) with folder/dbST.sqlite, and the SkyTracking stand-in with folder's CSV files.
Module Inicio
    Sub Main(args As String())
        Dim servidor As New ServidorSql(args(0), If(args.Length > 1, CInt(args(1)), 1433))
        ServicioST.Iniciar(args(0), AppDomain.CurrentDomain.SetupInformation.ConfigurationFile)
        Console.WriteLine("Stand-ins listos")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
