Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceModel
Imports Xunit

' Starts the SQL Server and SkyTracking stand-ins once, in a folder of their own.
Public Class Entorno
    Implements IDisposable
    Public ReadOnly carpeta As String = Path.Combine(Path.GetTempPath(), "extraerDatosST-" + Guid.NewGuid().ToString("N"))
    Public ReadOnly config As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "extraerDatosST.exe.config")
    Public servicio As ServiceHost
    Public ReadOnly cn As New SqlConnection("Data Source=localhost,1433;Initial Catalog=dbST;Integrated Security=SSPI;MultipleActiveResultSets=true;Enlist=false")

    Public Sub New()
        Directory.CreateDirectory(carpeta)
        Environment.SetEnvironmentVariable("NTLM_USER_FILE", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ntlm_usuario"))
        Dim servidor As New ServidorSql(carpeta, 1433)
        servicio = ServicioST.Iniciar(carpeta, config)
        cn.Open()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        servicio.Close()
        cn.Close()
    End Sub
End Class

' Each job run as the program is started: mono extraerDatosST.exe in a folder of its own.
Public Class Trabajos
    Implements IClassFixture(Of Entorno)
    Private ReadOnly e As Entorno
    Private salida, dir As String
    ' The locale the program runs under (LC_ALL); es_AR writes decimals with a comma.
    Private cultura As String

    Public Sub New(e As Entorno)
        Me.e = e
        For Each tabla In {"datosCAN", "fallas", "actualizaciones", "MedidoresMalos"}
            Valor("delete from " + tabla)
        Next
    End Sub

    Private Function Valor(sql As String, Optional matricula As String = "") As Object
        Using c As New SqlCommand(sql, e.cn)
            c.Parameters.AddWithValue("@m", matricula)
            Return c.ExecuteScalar()
        End Using
    End Function

    ' lecturas: Matricula,FecUltPos,Nivel,Combustible_Total,Kms,Horas_Motor,Velocidad,EstadoMotor;
    ' fallas: Matricula,CodigoError,FMI,Fecha.
    Private Sub Servicio(lecturas As String(), Optional fallas As String() = Nothing)
        File.WriteAllLines(Path.Combine(e.carpeta, "lecturas.csv"), {"Matricula,FecUltPos,Nivel,Combustible_Total,Kms,Horas_Motor,Velocidad,EstadoMotor,Lat,Lon"}.Concat(lecturas.Select(Function(l) l + ",-34.6,-58.4")))
        File.WriteAllLines(Path.Combine(e.carpeta, "fallas.csv"), {"Matricula,CodigoError,FMI,Fecha,Marca,Modelo,Contador,MIL,Protect,Stop,Warning"}.Concat(If(fallas, {}).Select(Function(l) l + ",Scania,R450,2,1,0,0,1")))
    End Sub

    Private Sub Correr(ParamArray args As String())
        dir = Path.Combine(e.carpeta, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.WriteAllLines(Path.Combine(dir, "C:\configuracionST.txt"), {dir + "/", "localhost,1433", "st.log", "st.msg", "0"})
        Dim inicio As New ProcessStartInfo("mono", String.Join(" ", {Path.ChangeExtension(e.config, Nothing)}.Concat(args).Select(Function(a) """" + a + """")))
        inicio.WorkingDirectory = dir
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        If cultura <> "" Then inicio.EnvironmentVariables("LC_ALL") = cultura
        Using p = Process.Start(inicio)
            salida = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    Private Function Archivo(nombre As String) As String
        Return If(File.Exists(Path.Combine(dir, nombre)), File.ReadAllText(Path.Combine(dir, nombre)), Nothing)
    End Function

    <Fact>
    Public Sub CargaPorRangoEnVentanasDeUnaHoraReemplazaAlRepetir()
        Servicio({"AB 1,01/12/2026 10:15,70.5,1500.5,1200.3,850,40.5,1", "AB 1,01/12/2026 11:20,69,1501,1210,851,0,0", "AB 1,01/12/2026 12:40,68,1502,1220,852,30,1"},
                 {"AB 1,131172,3,01/12/2026 10:40"})
        For Each cultura In {"es_AR.UTF-8", Nothing}
            Correr("01/12/2026 10:00", "01/12/2026 12:30")
            Assert.Equal(2L, Valor("select count(*) from datosCAN where Matricula=@m", "AB 1"))
            Assert.Equal(1L, Valor("select count(*) from datosCAN where Nivel=70.5 and Combustible_Total=1500.5 and Kms=1200.3 and Velocidad=40.5"))
            Assert.Equal(0L, Valor("select count(*) from datosCAN where Velocidad=0"))
            Assert.Equal(1L, Valor("select count(*) from fallas where CodigoError=100 and FMI=26 and Matricula=@m", "AB 1"))
        Next
        Dim ventanas = salida.Split(CChar(vbLf)).Where(Function(l) l.StartsWith("Nro:")).ToArray()
        Assert.Equal(3, ventanas.Length)
        For h = 0 To 2
            Assert.Contains(" desde:" + New DateTime(2026, 12, 1, 10 + h, 1, 0).ToString + " hasta:" + New DateTime(2026, 12, 1, 11 + h, 0, 0).ToString, ventanas(h))
        Next
        Assert.Contains("Fallas Nro Registros:1", Archivo("st.log"))
        Assert.Equal(vbLf, Archivo("st.msg").Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub SoloFallasEscribeSoloFallasSinEvaluar()
        Servicio({"AB 2,01/12/2026 10:15,70,1500,1200,850,40,1"}, {"AB 2,629,12,01/12/2026 10:40"})
        Correr("01/12/2026 10:00", "01/12/2026 11:00", "SOLOFALLAS")
        Assert.Equal(1L, Valor("select count(*) from fallas where Matricula=@m", "AB 2"))
        Assert.Equal(0L, Valor("select count(*) from datosCAN"))
        Assert.Null(Archivo("st.msg"))
    End Sub

    <Fact>
    Public Sub SinArgumentosSigueDesdeLaUltimaLecturaGuardada()
        Dim ahora = Now
        Dim hace = Function(m As Integer) "AB 3," + fecha2ST(ahora.AddMinutes(-m)) + ",70,1500,1200,850,40,1"
        Servicio({hace(90)})
        Correr(fecha2ST(ahora.AddMinutes(-95)), fecha2ST(ahora.AddMinutes(-85)))
        Servicio({hace(120), hace(90), hace(10)})
        Correr()
        Assert.Equal(2L, Valor("select count(*) from datosCAN where Matricula=@m", "AB 3"))
        Assert.Equal(ahora.AddMinutes(-10).ToString("HH:mm"), CDate(Valor("select max(FecUltPos) from datosCAN")).ToString("HH:mm"))
    End Sub

    <Fact>
    Public Sub LaEvaluacionMarcaExtraccionesYTanqueosDeLaUltimaHora()
        Dim hace = Function(m As Integer) fecha2ST(Now.AddMinutes(-m))
        Valor("insert into MedidoresMalos (Matricula) values (@m)", "AB 6")
        Servicio({"AB 4," + hace(40) + ",70.5,1500,1200.3,850,20,1", "AB 4," + hace(20) + ",55.5,1500,1200.8,850,20,1",
                  "AB 5," + hace(20) + ",50,900,300,100,0,1", "AB 5," + hace(5) + ",90,900,300,100,0,1",
                  "AB 6," + hace(40) + ",70,1500,1200.3,850,20,1", "AB 6," + hace(20) + ",55,1500,1200.8,850,20,1"})
        cultura = "es_AR.UTF-8"
        Correr(hace(60), hace(0))
        Assert.Equal(1L, Valor("select count(*) from actualizaciones"))
        Assert.Equal(1L, Valor("select count(*) from actualizaciones where ni=55.5 and nf=70.5 and Matricula=@m", "AB 4"))
        Assert.Contains("AB 4 70,5% ->55,5%", Archivo("st.msg"))
        Assert.Contains("AB 5 posible tanqueo", Archivo("st.msg"))
        Assert.DoesNotContain("AB 6", Archivo("st.msg"))
    End Sub

    <Fact>
    Public Sub UnRangoDentroDeUnaHoraEsUnaVentanaYElConsumoSumaLosAumentosInteriores()
        Servicio({"AB 7,01/12/2026 10:00,50,90,1200,850,40,1", "AB 7,01/12/2026 10:10,50,100,1200,850,40,1", "AB 7,01/12/2026 10:20,50,104,1200,850,40,1",
                  "AB 7,01/12/2026 10:30,50,103,1200,850,40,1", "AB 7,01/12/2026 10:40,50,110,1200,850,40,1", "AB 7,01/12/2026 10:50,50,500,1200,850,40,1"})
        Correr("01/12/2026 10:00", "01/12/2026 10:50")
        Assert.Equal(1, salida.Split(CChar(vbLf)).Count(Function(l) l.StartsWith("Nro:6 desde:" + New DateTime(2026, 12, 1, 10, 0, 0).ToString + " hasta:" + New DateTime(2026, 12, 1, 10, 50, 0).ToString)))
        Assert.Equal(11.0, consumo_fechas(e.cn, "AB-7", New DateTime(2026, 12, 1, 10, 0, 0), New DateTime(2026, 12, 1, 10, 50, 0)))
    End Sub

    <Fact>
    Public Sub ConElServicioCaidoRegistraElErrorYTermina()
        e.servicio.Close()
        Try
            Correr("01/12/2026 10:00", "01/12/2026 10:30")
        Finally
            e.servicio = ServicioST.Iniciar(e.carpeta, e.config)
        End Try
        Assert.Contains("No lee el web service de skytracking", Archivo("st.log"))
        Assert.Contains("No lee codigo de falla en el web service de skytracking", Archivo("st.log"))
    End Sub

    <Fact>
    Public Sub ConOtroNumeroDeArgumentosNoHaceNada()
        Servicio({"AB 8,01/12/2026 10:15,70,1500,1200,850,40,1"})
        Correr("01/12/2026 10:00")
        Assert.Equal(0L, Valor("select count(*) from datosCAN"))
        Assert.Null(Archivo("st.log"))
        Assert.Null(Archivo("st.msg"))
    End Sub
End Class
