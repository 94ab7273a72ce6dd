' Defines a SOAP client for the information service and the data classes it sends and receives.
' Each call hands its single argument to Invoke under the operation name and returns element 0 of
' the result array, the response body. The data classes are plain property bags that are
' serialized into the messages. The constructor reads the endpoint from the running program's
' configuration, so the ESInfoURL setting must exist before any client is built.
Imports System.Web.Services.Protocols

Namespace ES_Info
    ''' <summary>
    ''' SOAP client for the information web service, named after the service's binding. Its Url is
    ''' the ESInfoURL appSetting; nothing is sent until a method is called.
    ''' </summary>
    <System.Web.Services.WebServiceBinding(Name:="BasicHttpBinding_IESInfo")>
    Public Class BasicHttpBinding_IESInfo
        Inherits SoapHttpClientProtocol

        Public Sub New()
            ' ConfigurationUserLevel.None opens the executable's own config file. A missing
            ' ESInfoURL key makes Settings return Nothing, and reading .Value then throws.
            Me.Url = System.Configuration.ConfigurationManager.OpenExeConfiguration(System.Configuration.ConfigurationUserLevel.None).AppSettings.Settings("ESInfoURL").Value
        End Sub

        <SoapDocumentMethod()>
        Public Function GetLicensingInfo(ByVal input As CompanyInput) As LicensingInfo()
            ' Invoke returns an object array of results, and element 0 is converted implicitly to
            ' the declared return type.
            Return Me.Invoke("GetLicensingInfo", New Object() {input})(0)
        End Function

        <SoapDocumentMethod()>
        Public Function CheckInformation(ByVal input As ESInput) As ESOutput
            Return Me.Invoke("CheckInformation", New Object() {input})(0)
        End Function
    End Class

    Public Class LicensingInfo
        Public Property ProductName As String
        Public Property FullNames As String
        Public Property LK As String
    End Class

    Public Class CompanyInput
        Public Property CompanyName As String
        Public Property LK As String
    End Class

    Public Class ESInput
        Public Property Version As String
        Public Property Product As String
        Public Property RingCode As String
        Public Property CompanyName As String
        Public Property LK As String
        Public Property CMConsoleID As String
    End Class

    Public Class ESOutput
        Public Property PopUpRequired As Boolean
        Public Property LKType As String
        Public Property LKExpiry As String
    End Class
End Namespace
