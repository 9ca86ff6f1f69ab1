' Downloads vehicle telemetry and fault codes from a tracking web service in hourly windows,
' stores them in SQL Server, then looks for sudden fuel-level drops and rises. Main reads the
' configuration, opens one shared connection and sets up the service clients. It then picks the
' range: from the last stored position up to now, or two dates from the command line plus an
' optional SOLOFALLAS. Each window goes to cargarDatos and fallas, and evaluarNiveles2 runs once
' at the end. Connection, command text, parameters and result arrays are module fields reused
' across these calls, so leerConfiguracion must run before anything that logs or connects.
Imports System.IO
Imports System.Data.SqlClient
Imports System.ServiceModel



Module Module1
    ''' <summary>
    ''' Opened once in Main and used by every query; the connection string enables multiple active
    ''' result sets, which evaluarNiveles2 relies on to run commands while a reader is still open.
    ''' </summary>
    Public cn As SqlConnection
    ''' <summary>
    ''' Shared command reused by fallas and cargarDatos for every delete and insert; its parameters
    ''' are cleared before each row.
    ''' </summary>
    Public cmd As SqlCommand
    Public da As SqlDataAdapter
    Public ds As DataSet
    Public dt As DataTable
    Public cmdStr As String

    Public cmdvar As String
    ''' <summary>
    ''' Main raises the maximum message size and send timeout through this client's binding before
    ''' the bulk position query.
    ''' </summary>
    Public Objws As datos_st.SkyTrkServiceClient
    Public ObjErr As datos_st.SkyTrkServiceClient
    Public datos() As datos_st.Consulta_InstantaneaResult
    Public DgCodigos() As datos_st.Consulta_ErroresResult
    Public TS As TimeSpan
    Public subdir As String
    Public servidor As String
    Public stLog, stMsg, prGrafica As String
    Public soloFallas As Boolean

    Private Structure regs
        Dim Combustible_Total As Double
        Dim EstadoMotor As Integer
        Dim FecUltPos As DateTime
        Dim Horas_Motor As Integer
        Dim Kms As Double
        Dim Lat As String
        Dim Lon As String
        Dim Matricula As String
        Dim Nivel As Double
        Dim Velocidad As Double
    End Structure

    Sub Main()

        Dim n As Long
        Dim i As Integer
        Dim dDesde, dHasta, dia As DateTime
        Dim diaDesde As String
        Dim diaHasta As String
        Dim args As String() = System.Environment.GetCommandLineArgs()
        ' Must come first: servidor feeds the connection string, and subdir and stLog give
        ' guardar_log its file path.
        leerConfiguracion()
        Console.WriteLine(fecha2sql(Now))
        cn = New SqlConnection
        cn.ConnectionString = "Data Source=" + servidor + ";Initial Catalog=dbST;Integrated Security=SSPI;MultipleActiveResultSets=true"
        ' If the database cannot be opened, the failure is logged and the program ends without
        ' calling the service.
        Try
            cn.Open()
        Catch ex As Exception
            guardar_log("No abre la base de datos")
            Exit Sub
        End Try


        Objws = New datos_st.SkyTrkServiceClient
        ObjErr = New datos_st.SkyTrkServiceClient
        cmd = New SqlCommand
        TS = New TimeSpan(0, 5, 0)
        ' The cast requires the configured binding to be a WSHttpBinding; any other binding type
        ' throws here.
        CType(Objws.Endpoint.Binding, WSHttpBinding).MaxReceivedMessageSize = 65503600
        CType(Objws.Endpoint.Binding, WSHttpBinding).SendTimeout = TS


        ' GetCommandLineArgs puts the executable path at index 0, so a count of 1 means no user
        ' arguments and the range is resumed from the newest stored position.
        If args.Count = 1 Then
            cmd.CommandText = "select max(fecultpos) from datosCAN"
            cmd.Connection = cn
            dDesde = cmd.ExecuteScalar()
            ' The range ends one minute before the current time.
            dHasta = DateAdd(DateInterval.Minute, -1, Now)
        ElseIf args.Count = 3 Or args.Count = 4 Then
            ' Each date argument must be in "dd/MM/yyyy HH:mm" form (quoted, since it holds a
            ' space) for s2date to split it.
            diaDesde = args(1)
            diaHasta = args(2)
            dDesde = s2date(diaDesde)
            dHasta = s2date(diaHasta)
            If args.Count = 4 Then
                If UCase(args(3)) = "SOLOFALLAS" Then
                    soloFallas = True
                End If
            End If
        Else
            Exit Sub
        End If
        ' DateDiff in hours counts hour boundaries crossed, plus one; from 10:00 to 13:00 this
        ' gives 3 + 1 = 4 windows.
        n = DateDiff(DateInterval.Hour, dDesde, dHasta) + 1
        Console.WriteLine(n)
        ' Each pass starts one minute after the previous end and spans 59 minutes; starting at
        ' 10:00 the windows are 10:01-11:00, then 11:01-12:00, so the starting minute itself is
        ' not reloaded.
        If n > 1 Then
            dia = dDesde
            For i = 1 To n
                dDesde = DateAdd(DateInterval.Minute, 1, dia)
                dia = DateAdd(DateInterval.Hour, 1, dDesde)
                dia = DateAdd(DateInterval.Minute, -1, dia)
                If soloFallas = False Then
                    cargarDatos(dDesde, dia)
                End If
                fallas(dDesde, dia)
            Next
        Else
            If soloFallas = False Then
                cargarDatos(dDesde, dHasta)
            End If
            Console.WriteLine(i.ToString + " " + Now.ToString)
            fallas(dDesde, dHasta)
        End If
        ' Level evaluation reads the last day of stored data, not the loaded range, so it runs
        ' once after all windows.
        If soloFallas = False Then
            evaluarNiveles2()
        End If


    End Sub
    Sub fallas(dDesde As DateTime, dhasta As DateTime)
        Dim n As Long = 0
        Dim i, codigoError As Integer
        Dim valorFMI As Integer
        Dim srfecha1, srfecha2 As String
        ' The service takes dates as "dd/MM/yyyy HH:mm" text.
        srfecha1 = fecha2ST(dDesde)
        srfecha2 = fecha2ST(dhasta)
        Try
            ' Any service failure is logged and the window is skipped with its stored faults left
            ' untouched.
            DgCodigos = ObjErr.ConsultaErrores("Empresa Demo", "", srfecha1, srfecha2)
        Catch ex As Exception
            guardar_log("No lee codigo de falla en el web service de skytracking")
            Exit Sub
        End Try

        Console.WriteLine("Fallas Nro:" + CStr(DgCodigos.Count) + " desde:" + dDesde.ToString + " hasta:" + dhasta.ToString)
        ' Existing faults for the window are deleted only when the service returned at least one
        ' code, so re-running a window replaces rows instead of duplicating them, while an empty
        ' reply keeps what was stored.
        If DgCodigos.Count > 0 Then
            cmd.CommandText = "Delete from fallas where Fecha>='" + fecha2sql(dDesde) + "' and Fecha<='" + fecha2sql(dhasta) + "'"
            cmd.Connection = cn
            cmd.ExecuteNonQuery()

            cmdStr = "INSERT INTO [dbST].[dbo].[fallas] ([Matricula],[CodigoError],[Contador],[Fecha],[FMI],[Marca],[MIL],[Modelo],[Protect] ,[Stop],[Warning]) VALUES("
            For i = 0 To DgCodigos.Count - 1
                With DgCodigos(i)
                    ' CodigoError holds two values: the low 16 bits become the stored code and the
                    ' upper part is added to FMI times 8. For 131172 with FMI 3: 131172 = 2*65536
                    ' + 100, so code 100 and FMI value 2 + 24 = 26.
                    codigoError = CInt(.CodigoError Mod 65536)
                    valorFMI = CInt((.CodigoError \ 65536) + (CDbl(.FMI) * 8))
                    cmdvar = "@Matricula," + CStr(codigoError) + "," + CStr(.Contador) + ",'" + fecha2sql(.Fecha) + "',"
                    cmdvar = cmdvar + CStr(valorFMI) + ",@Marca," + CStr(.MIL) + ",@Modelo," + CStr(.Protect) + "," + CStr(.Stop) + "," + CStr(.Warning)
                    ' Text fields go through parameters, cleared each row because the command is
                    ' shared; numbers and the date are concatenated into the statement.
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Matricula", If(.Matricula, ""))
                    cmd.Parameters.AddWithValue("@Marca", If(.Marca, ""))
                    cmd.Parameters.AddWithValue("@Modelo", Trim(.Modelo))
                End With
                n += 1
                cmd.CommandText = cmdStr + cmdvar + ")"
                cmd.Connection = cn
                cmd.ExecuteNonQuery()
            Next
            guardar_log("Fallas Nro Registros:" + n.ToString + " Fecha Inicial:" + dDesde.ToString + " Fecha Final: " + dhasta.ToString)
        End If

    End Sub
    Sub evaluarNiveles2()
        Dim minutosReversa As Integer = 60
        Dim cmdSql, fLimite As String
        Dim cmd, cmd2 As SqlCommand
        Dim dt As DataTable
        Dim dr As DataRow
        Dim fecUltPosAnt, FecUltPos, velocidad As String
        Dim ni, nf, kmAnt, km, horaMotorAnt, horaMotor, velAct As Double
        Dim msg As String
        Dim rpMsg As String = ""

        ' Only vehicles that reported in the last 60 minutes are evaluated.
        fLimite = fecha2sql(DateAdd(DateInterval.Minute, -minutosReversa, Now))
        ' Distinct plates that reported within the last hour are the only vehicles evaluated.
        cmdSql = "Select Matricula from datosCAN where FecUltPos>='" + fLimite + "' group by matricula order by matricula"
        cmd = New SqlCommand(cmdSql, cn)
        dt = New DataTable()
        dt.TableName = "Equipos"
        dt.Load(cmd.ExecuteReader)
        cmd = Nothing

        ' Records older than one day are purged, matching the one-day history scanned below and
        ' the duplicate check made against this table.
        cmdSql = " DELETE FROM [dbST].[dbo].[actualizaciones] WHERE FecUltPos<dateadd(day,-1,GETDATE())"
        cmd = New SqlCommand(cmdSql, cn)
        cmd.ExecuteNonQuery()
        For Each dr In dt.Rows
            cmd2 = New SqlCommand("SELECT count(Matricula) FROM [dbST].[dbo].[MedidoresMalos] where Matricula=@Matricula", cn)
            cmd2.Parameters.AddWithValue("@Matricula", dr("Matricula"))
            ' Vehicles listed in MedidoresMalos are skipped entirely.
            If cmd2.ExecuteScalar = 0 Then

                cmd = Nothing
                ' One day of readings with a non-negative level, newest first, so each row is
                ' compared with the one reported just after it.
                cmdSql = " select   * from datosCAN " _
                       + " where Matricula=@Matricula and FecUltPos>=dateadd(day,-1,GETDATE()) and nivel>=0" _
                       + " order by FecUltPos desc"

                Dim cmdb = New SqlCommand(cmdSql, cn)
                cmdb.Parameters.AddWithValue("@Matricula", dr("Matricula"))
                Dim sqlr2 As SqlDataReader

                sqlr2 = cmdb.ExecuteReader()
                Try
                    ' The newest row seeds the "later" values; with a single row the loop below
                    ' never runs and nothing is reported.
                    If sqlr2.Read Then
                        kmAnt = CDbl(sqlr2("kms"))
                        horaMotorAnt = CDbl(sqlr2("Horas_Motor"))
                        fecUltPosAnt = CStr(sqlr2("FecUltPos"))
                        velocidad = CStr(sqlr2("Velocidad"))
                        nf = CDbl(sqlr2("Nivel"))
                    End If
                    Do While sqlr2.Read()
                        ni = CDbl(sqlr2("Nivel"))
                        km = CDbl(sqlr2("kms"))
                        horaMotor = CDbl(sqlr2("Horas_Motor"))
                        FecUltPos = CStr(sqlr2("FecUltPos"))
                        velAct = CDbl(sqlr2("Velocidad"))
                        Try
                            ' Rows come newest first, so nf is the later level and ni the earlier
                            ' one, and the Ant values are the later row's. A drop of more than 10
                            ' points while kms moved under 1 and engine hours at most 1 counts as
                            ' extraction, e.g. 70 -> 55 with kms 1200.3 -> 1200.8.
                            If ni - nf > 10 And Math.Abs(horaMotorAnt - horaMotor) <= 1 And Math.Abs(kmAnt - km) < 1 Then
                                msg = dr("Matricula") & " " & ni.ToString & "% ->" & nf.ToString & "% Vel:" & velocidad & "kph Fecha " & fecUltPosAnt
                                ' An alert is inserted only if no record exists for this plate at
                                ' or after this reading's time, so repeated runs over the same day
                                ' do not store the same drop twice.
                                cmdSql = "select count(*) from actualizaciones where FecUltPos>='" + fecha2sql(CDate(fecUltPosAnt)) + "' and Matricula=@Matricula"
                                cmd = New SqlCommand(cmdSql, cn)
                                cmd.Parameters.AddWithValue("@Matricula", dr("Matricula"))
                                If cmd.ExecuteScalar() = 0 Then
                                    ' Str writes numbers with a period as decimal separator
                                    ' whatever the culture, which keeps the statement valid for
                                    ' SQL Server.
                                    cmdSql = "INSERT INTO [dbST].[dbo].[actualizaciones] ([Matricula],[FecUltPos],[ni],[nf],actualizacion) VALUES(@Matricula,'" + fecha2sql(CDate(fecUltPosAnt)) + "'," & Str(nf) & "," & Str(ni) & ", 'Extraccion')"
                                    cmd.CommandText = cmdSql
                                    cmd.Connection = cn
                                    cmd.ExecuteNonQuery()
                                    rpMsg = rpMsg + vbLf + msg
                                    guardar_log(msg)
                                End If
                                cmd = Nothing
                            End If
                            ' A rise of more than 20 points to above 80 with the later reading at
                            ' speed 0 is taken as a possible fill, e.g. 50 -> 85. velocidad holds
                            ' text here and is compared numerically with 0.
                            If nf - ni > 20 And velocidad = 0 And nf > 80 Then
                                ' Only fills whose later reading is within the last 10 minutes go
                                ' into the message, so older fills from the day are not repeated
                                ' on each run.
                                If CDate(fecUltPosAnt) > DateAdd(DateInterval.Minute, -10, Now) Then
                                    msg = dr("Matricula") & " posible tanqueo, Fecha " & fecUltPosAnt
                                    rpMsg = rpMsg + vbLf + msg
                                    guardar_log(msg)
                                End If

                            End If
                        Catch es As Exception
                            guardar_log("No evalua los niveles de " & dr("Matricula") & ": " & es.Message)
                        End Try
                        ' The current row becomes the "later" reading for the next comparison, so
                        ' every consecutive pair of the day is checked.
                        nf = ni
                        kmAnt = km
                        horaMotorAnt = horaMotor
                        fecUltPosAnt = FecUltPos
                        velocidad = CStr(velAct)
                    Loop
                Catch eg As Exception
                    guardar_log("No evalua los niveles de " & dr("Matricula") & ": " & eg.Message)
                End Try

                sqlr2.Close()
                sqlr2 = Nothing
                cmdb = Nothing
            End If
        Next

        ' The message file is rewritten with this run's alerts only, each on its own line; when
        ' nothing was found it holds an empty line.
        Call guardar_mensaje(rpMsg)
    End Sub
    Sub evaluarNiveles()
        ' Looks back 600 minutes for active plates and compares only the two newest readings of
        ' each, without the MedidoresMalos filter.
        Dim minutosReversa As Integer = 600
        Dim cmdSql, fLimite As String
        Dim cmd As SqlCommand
        Dim dt As DataTable
        Dim dr As DataRow
        Dim fecUltPosAnt As String
        Dim ni, nivelAnt, km, kmAnt, horaMotor, horaMotorAnt, velocidad As Double
        Dim msg As String
        Dim rpMsg As String = ""

        fLimite = fecha2sql(DateAdd(DateInterval.Minute, -minutosReversa, Now))
        cmdSql = "Select Matricula from datosCAN where FecUltPos>='" + fLimite + "' group by matricula order by matricula"
        cmd = New SqlCommand(cmdSql, cn)
        dt = New DataTable()
        dt.TableName = "Equipos"
        dt.Load(cmd.ExecuteReader)
        cmd = Nothing

        cmdSql = " DELETE FROM [dbST].[dbo].[actualizaciones] WHERE FecUltPos<dateadd(day,-1,GETDATE())"
        cmd = New SqlCommand(cmdSql, cn)
        cmd.ExecuteNonQuery()
        For Each dr In dt.Rows
            cmd = Nothing
            cmdSql = " select top 2  * from datosCAN " _
                   + " where Matricula=@Matricula" _
                   + " order by FecUltPos desc"
            Dim cmdb = New SqlCommand(cmdSql, cn)
            cmdb.Parameters.AddWithValue("@Matricula", dr("Matricula"))
            Dim sqlr2 As SqlDataReader

            sqlr2 = cmdb.ExecuteReader()
            ' nivelAnt and the other Ant values come from the newest row, ni, km and horaMotor
            ' from the one before.
            If sqlr2.Read Then
                nivelAnt = CDbl(sqlr2("Nivel"))
                kmAnt = CDbl(sqlr2("kms"))
                horaMotorAnt = CDbl(sqlr2("Horas_Motor"))
                fecUltPosAnt = CStr(sqlr2("FecUltPos"))
                velocidad = CDbl(sqlr2("Velocidad"))
            End If
            If sqlr2.Read Then
                ni = CDbl(sqlr2("Nivel"))
                km = CDbl(sqlr2("kms"))
                horaMotor = CDbl(sqlr2("Horas_Motor"))
            End If
            Try
                ' Signed differences are used here: a fall from ni to nivelAnt of more than 10
                ' points with less than 1 km and at most 1 engine hour gained is reported as
                ' extraction.
                If ni - nivelAnt > 10 And horaMotorAnt - horaMotor <= 1 And kmAnt - km < 1 Then
                    msg = dr("Matricula") & " " & ni.ToString & "% ->" & nivelAnt.ToString & "% Vel:" & velocidad & "kph Fecha " & fecUltPosAnt
                    cmdSql = "select count(*) from actualizaciones where FecUltPos>='" + fecha2sql(CDate(fecUltPosAnt)) + "' and Matricula=@Matricula"
                    cmd = New SqlCommand(cmdSql, cn)
                    cmd.Parameters.AddWithValue("@Matricula", dr("Matricula"))
                    If cmd.ExecuteScalar() = 0 Then
                        cmdSql = "INSERT INTO [dbST].[dbo].[actualizaciones] ([Matricula],[FecUltPos],[ni],[nf],actualizacion) VALUES(@Matricula,'" + fecha2sql(CDate(fecUltPosAnt)) + "'," & Str(nivelAnt) & "," & Str(ni) & ", 'Extraccion')"
                        cmd.CommandText = cmdSql
                        cmd.Connection = cn
                        cmd.ExecuteNonQuery()
                        rpMsg = rpMsg + vbLf + msg
                        guardar_log(msg)
                    End If
                    cmd = Nothing
                End If
                ' A rise of more than 20 points at speed 0 is reported as a possible fill, with no
                ' upper level or recency limit.
                If nivelAnt - ni > 20 And velocidad = 0 Then
                    msg = dr("Matricula") & " posible tanqueo, Fecha " & fecUltPosAnt
                    rpMsg = rpMsg + vbLf + msg
                    guardar_log(msg)
                End If
            Catch es As Exception
                guardar_log("No evalua los niveles de " & dr("Matricula") & ": " & es.Message)
            End Try
            sqlr2.Close()
            sqlr2 = Nothing
            cmdb = Nothing
        Next

        Call guardar_mensaje(rpMsg)
    End Sub
    Sub cargarDatos(dDesde As DateTime, dhasta As DateTime)
        Dim n As Long = 0
        Dim i As Integer
        Dim srfecha1 As String
        Dim srfecha2 As String
        srfecha1 = fecha2ST(dDesde)
        srfecha2 = fecha2ST(dhasta)
        Try
            ' Same account and date text format as the fault query; a failure is logged and the
            ' window skipped.
            datos = Objws.ConsultaInstantanea("Empresa Demo", "", srfecha1, srfecha2)
        Catch eg As Exception
            guardar_log("No lee el web service de skytracking")
            Exit Sub
        End Try

        Console.WriteLine("Nro:" + CStr(datos.Count) + " desde:" + dDesde.ToString + " hasta:" + dhasta.ToString)
        If datos.Count > 0 Then

            ' The window's stored positions are deleted before inserting, so reloading a window
            ' replaces its rows.
            cmd.CommandText = "Delete from datosCan where FecUltPos>='" + fecha2sql(dDesde) + "' and FecUltPos<='" + fecha2sql(dhasta) + "'"
            cmd.Connection = cn
            cmd.ExecuteNonQuery()
            cmdStr = "INSERT INTO [dbST].[dbo].[datosCAN] ([Combustible_Total],[EstadoMotor],[FecUltPos],[Horas_Motor],[Kms],[Lat],[Lon],[Matricula],[Nivel] ,[Velocidad]) VALUES("
            For i = 0 To datos.Count - 1
                With datos(i)
                    ' Doubles use Str so the decimal separator is a period; FecUltPos is text from
                    ' the service and CDate parses it with the current culture.
                    cmdvar = Str(.Combustible_Total) + "," + CStr(.EstadoMotor) + ",'" + fecha2sql(CDate(.FecUltPos)) + "'," + CStr(.Horas_Motor) + "," + Str(.Kms) + ",@Lat,@Lon,@Matricula," + Str(.Nivel) + "," + Str(.Velocidad)
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("@Lat", If(.Lat, ""))
                    cmd.Parameters.AddWithValue("@Lon", If(.Lon, ""))
                    cmd.Parameters.AddWithValue("@Matricula", Trim(.Matricula))
                End With
                ' Readings with speed 0 and EstadoMotor equal to 0 (False) are not stored and not
                ' counted, although the delete above has already cleared the window.
                If datos(i).Velocidad = 0 And datos(i).EstadoMotor = False Then
                    Continue For
                End If
                n += 1

                cmd.CommandText = cmdStr + cmdvar + ")"
                cmd.Connection = cn
                cmd.ExecuteNonQuery()
            Next
            guardar_log("Nro Registros:" + n.ToString + " Fecha Inicial:" + dDesde.ToString + " Fecha Final: " + dhasta.ToString)
        End If
    End Sub
    Public Function fecha2sql_old(fecha As DateTime) As String
        ' Produces "MM-dd-yy HH:mm"; Right keeps only the last two digits of the year.
        fecha2sql_old = Right("00" + CStr(fecha.Month), 2) + "-" + Right("00" + CStr(fecha.Day), 2) + "-" + Right("00" + CStr(fecha.Year), 2) + " " + Right("00" + CStr(fecha.Hour), 2) + ":" + Right("00" + CStr(fecha.Minute), 2)
        Return fecha2sql_old
    End Function
    Public Function fecha2sql(fecha As DateTime) As String
        ' Produces "yyyyMMdd HH:mm", the unseparated date form SQL Server reads regardless of its
        ' language setting; seconds are dropped, so range filters work at minute precision, and
        ' 9:05 becomes "09:05".
        fecha2sql = fecha.Year.ToString + Right("00" + CStr(fecha.Month), 2) + Right("00" + CStr(fecha.Day), 2) + " " + Right("00" + CStr(fecha.Hour), 2) + ":" + Right("00" + CStr(fecha.Minute), 2)
        Return fecha2sql
    End Function

    Public Function fecha2ST(fecha As DateTime) As String
        ' Produces "dd/MM/yyyy HH:mm", the format the web service expects and s2date reads back.
        fecha2ST = Right("00" + CStr(fecha.Day), 2) + "/" + Right("00" + CStr(fecha.Month), 2) + "/" + CStr(fecha.Year) + " " + Right("00" + CStr(fecha.Hour), 2) + ":" + Right("00" + CStr(fecha.Minute), 2)
        Return fecha2ST
    End Function
    ''' <summary>
    ''' Inverse of fecha2ST: expects exactly "date time" separated by one space, with day, month and
    ''' year split by "/" and hour and minute by ":"; seconds become 0. Missing parts raise an index
    ''' error and out-of-range values make the DateTime constructor throw.
    ''' </summary>
    Public Function s2date(sfecha As String) As DateTime
        Dim fecha(), hora(), sdate() As String
        sdate = Split(sfecha, " ")
        fecha = Split(sdate(0), "/")
        hora = Split(sdate(1), ":")

        Return New DateTime(CInt(fecha(2)), CInt(fecha(1)), CInt(fecha(0)), CInt(hora(0)), CInt(hora(1)), 0)
    End Function

    ''' <summary>
    ''' Adds up increases of the Combustible_Total counter between consecutive readings strictly
    ''' inside the range, counting any decrease as zero; readings 100, 120, 5, 30 give 20 + 0 + 25 =
    ''' 45 litres. No rows or one row return 0.
    ''' </summary>
    Public Function consumo_fechas(cn As SqlConnection, equipo As String, dfini As DateTime, dffin As DateTime) As Double
        Dim cmd As SqlCommand
        Dim cmdStr As String
        Dim Sqr As SqlDataReader
        Dim vIni, consu, consut As Double
        Dim ffin, finic As String
        finic = fecha2sql(dfini)
        ffin = fecha2sql(dffin)
        ' Hyphens in the plate are turned into spaces before matching the stored Matricula.
        equipo = Replace(equipo, "-", " ")

        cmdStr = "SELECT [nivel],Combustible_Total as litros ,fecUltPos as fecha FROM [dbST].[dbo].[datosCan] where matricula=@equipo" _
                     + "  and fecUltPos>'" + finic + "' and fecUltPos<'" + ffin + "' order by FecUltPos"

        cmd = New SqlCommand(cmdStr, cn)
        cmd.Parameters.AddWithValue("@equipo", If(equipo, ""))
        Sqr = cmd.ExecuteReader()
        Dim p As Long = 0
        consut = 0
        Do While Sqr.Read()
            If p = 0 Then

                vIni = CDbl(Sqr("litros"))
            Else
                consu = (Sqr("litros") - vIni)
                If consu < 0 Then
                    consu = 0
                End If
                consut = consut + consu
                vIni = CDbl(Sqr("litros"))
            End If
            p = p + 1
        Loop
        Sqr.Close()
        consumo_fechas = consut
    End Function
    Sub guardar_log(valor As String)
        ' Opens the log in append mode and closes it on each call, prefixing the local time;
        ' subdir is joined to the file name as is, so it needs its own trailing separator.
        Dim swl As StreamWriter
        swl = New StreamWriter(subdir + stLog, True)
        swl.WriteLine(Now.ToString + "  " + valor)
        swl.Close()

    End Sub
    Sub guardar_mensaje(valor As String)
        ' Opens without append, so each call replaces the whole message file.
        Dim swl As StreamWriter
        swl = New StreamWriter(subdir + stMsg)
        swl.WriteLine(valor)
        swl.Close()

    End Sub
    ''' <summary>
    ''' Reads five lines in fixed order from a fixed path: folder, SQL Server name, log file name,
    ''' message file name and prGrafica; a missing file throws here before anything else runs.
    ''' </summary>
    Sub leerConfiguracion()
        Dim swl As StreamReader
        Dim arch As String
        arch = "C:\configuracionST.txt"
        swl = New StreamReader(arch)
        subdir = swl.ReadLine
        servidor = swl.ReadLine
        stLog = swl.ReadLine
        stMsg = swl.ReadLine
        prGrafica = swl.ReadLine
        swl.Close()
    End Sub
End Module
