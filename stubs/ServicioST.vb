' Stand-in for the SkyTracking web service, so that extraerDatosST runs here: a WCF host (WSHttpBinding,
' security None) that answers both operations from lecturas.csv and fallas.csv in its folder, read on
' every call. Each file has a header line naming the members; dates are dd/MM/yyyy HH:mm.
Imports System.Globalization
Imports System.IO
Imports System.ServiceModel

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Public Class ServicioST
    Implements datos_st.ISkyTrkService

    Private Const formato = "dd/MM/yyyy HH:mm"
    Private ReadOnly carpeta As String

    Private Sub New(carpeta As String)
        Me.carpeta = carpeta
    End Sub

    ' Hosts the service at the endpoint address of the program's config file.
    Public Shared Function Iniciar(carpeta As String, config As String) As ServiceHost
        Dim host As New ServiceHost(New ServicioST(carpeta))
        host.AddServiceEndpoint(GetType(datos_st.ISkyTrkService), New WSHttpBinding(SecurityMode.None), XDocument.Load(config).Descendants("endpoint").First().@address)
        host.Open()
        Return host
    End Function

    Public Function ConsultaInstantanea(empresa As String, matricula As String, desde As String, hasta As String) As datos_st.Consulta_InstantaneaResult() Implements datos_st.ISkyTrkService.ConsultaInstantanea
        Return Leer(Of datos_st.Consulta_InstantaneaResult)("lecturas.csv", "FecUltPos", matricula, desde, hasta)
    End Function

    Public Function ConsultaErrores(empresa As String, matricula As String, desde As String, hasta As String) As datos_st.Consulta_ErroresResult() Implements datos_st.ISkyTrkService.ConsultaErrores
        Return Leer(Of datos_st.Consulta_ErroresResult)("fallas.csv", "Fecha", matricula, desde, hasta)
    End Function

    ' The rows dated within desde..hasta inclusive, and of that Matricula when one is given.
    Private Function Leer(Of T As New)(archivo As String, campoFecha As String, matricula As String, desde As String, hasta As String) As T()
        Dim lineas = File.ReadAllLines(Path.Combine(carpeta, archivo))
        Dim campos = lineas(0).Split(","c).Select(Function(c) GetType(T).GetField(c)).ToArray()
        Dim leerFecha = Function(texto As String) DateTime.ParseExact(texto, formato, CultureInfo.InvariantCulture)
        Dim campoDeFecha = GetType(T).GetField(campoFecha), campoMatricula = GetType(T).GetField("Matricula")
        Dim resultado As New List(Of T), d1 = leerFecha(desde), d2 = leerFecha(hasta)
        For Each linea In lineas.Skip(1)
            Dim valores = linea.Split(","c), fila As New T()
            For i = 0 To campos.Length - 1
                Dim campo = campos(i)
                campo.SetValue(fila, If(campo.FieldType Is GetType(DateTime), leerFecha(valores(i)), Convert.ChangeType(valores(i), campo.FieldType, CultureInfo.InvariantCulture)))
            Next
            Dim fecha = CDate(campoDeFecha.GetValue(fila))
            If fecha >= d1 AndAlso fecha <= d2 AndAlso
                (matricula = "" OrElse matricula = CStr(campoMatricula.GetValue(fila))) Then resultado.Add(fila)
        Next
        Return resultado.ToArray()
    End Function
End Class
