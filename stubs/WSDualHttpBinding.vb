' Stand-in for System.ServiceModel.WSDualHttpBinding, which Mono leaves unimplemented (its ReaderQuotas
' is Nothing and CreateBindingElements throws). Compiled into VerChecker only off Windows; being in the
' root namespace, HostMeWcf finds it before the imported one. It holds just what HostMeWcf sets, and
' serves SOAP 1.2 with WS-Addressing 1.0 as text over plain HTTP.
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.Xml

Public Class WSDualHttpBinding
    Inherits Binding

    Public Class SecuritySettings
        Public Property Mode As WSDualHttpSecurityMode
    End Class

    Public ReadOnly Property Security As New SecuritySettings
    Public ReadOnly Property ReaderQuotas As New XmlDictionaryReaderQuotas
    Public Property TransactionFlow As Boolean

    Public Overrides ReadOnly Property Scheme As String
        Get
            Return "http"
        End Get
    End Property

    Public Overrides Function CreateBindingElements() As BindingElementCollection
        Dim encoding As New TextMessageEncodingBindingElement(MessageVersion.Soap12WSAddressing10, Text.Encoding.UTF8)
        ReaderQuotas.CopyTo(encoding.ReaderQuotas)
        Return New BindingElementCollection(New BindingElement() {encoding, New HttpTransportBindingElement})
    End Function
End Class
