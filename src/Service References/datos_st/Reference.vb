' Service reference to the SkyTracking web service: the contract, the result classes and the client,
' with only the operations and members Module1 uses.
Imports System.Runtime.Serialization
Imports System.ServiceModel

Namespace datos_st

    <ServiceContract(ConfigurationName:="datos_st.ISkyTrkService")>
    Public Interface ISkyTrkService
        <OperationContract()>
        Function ConsultaInstantanea(empresa As String, matricula As String, desde As String, hasta As String) As Consulta_InstantaneaResult()
        <OperationContract()>
        Function ConsultaErrores(empresa As String, matricula As String, desde As String, hasta As String) As Consulta_ErroresResult()
    End Interface

    <DataContract()>
    Public Class Consulta_InstantaneaResult
        <DataMember()> Public Combustible_Total As Double
        <DataMember()> Public EstadoMotor As Integer
        <DataMember()> Public FecUltPos As DateTime
        <DataMember()> Public Horas_Motor As Integer
        <DataMember()> Public Kms As Double
        <DataMember()> Public Lat As String
        <DataMember()> Public Lon As String
        <DataMember()> Public Matricula As String
        <DataMember()> Public Nivel As Double
        <DataMember()> Public Velocidad As Double
    End Class

    <DataContract()>
    Public Class Consulta_ErroresResult
        <DataMember()> Public Matricula As String
        <DataMember()> Public Marca As String
        <DataMember()> Public Modelo As String
        <DataMember()> Public CodigoError As Long
        <DataMember()> Public FMI As Integer
        <DataMember()> Public Contador As Integer
        <DataMember()> Public MIL As Integer
        <DataMember()> Public Protect As Integer
        <DataMember()> Public [Stop] As Integer
        <DataMember()> Public Warning As Integer
        <DataMember()> Public Fecha As DateTime
    End Class

    Public Class SkyTrkServiceClient
        Inherits ClientBase(Of ISkyTrkService)
        Implements ISkyTrkService

        ' The endpoint comes from App.config. Mono cannot apply a wsHttpBinding configuration from it, so
        ' the service's security mode None is set here.
        Public Sub New()
            CType(Endpoint.Binding, WSHttpBinding).Security.Mode = SecurityMode.None
        End Sub

        Public Function ConsultaInstantanea(empresa As String, matricula As String, desde As String, hasta As String) As Consulta_InstantaneaResult() Implements ISkyTrkService.ConsultaInstantanea
            Return Channel.ConsultaInstantanea(empresa, matricula, desde, hasta)
        End Function

        Public Function ConsultaErrores(empresa As String, matricula As String, desde As String, hasta As String) As Consulta_ErroresResult() Implements ISkyTrkService.ConsultaErrores
            Return Channel.ConsultaErrores(empresa, matricula, desde, hasta)
        End Function
    End Class
End Namespace
