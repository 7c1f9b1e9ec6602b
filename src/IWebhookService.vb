Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Data.SqlClient

''' <summary>
''' WCF contract whose operations become service endpoints through the implementing class.
''' </summary>
<ServiceContract()> _
Public Interface IWebhookService

    ''' <summary>
    ''' Wrapped request means the posted JSON must nest the payment under a "Payment" property; the
    ''' reply is returned bare.
    ''' </summary>
    <OperationContract()>
    <WebInvoke(Method:="POST", UriTemplate:="PostPayment", ResponseFormat:=WebMessageFormat.Json, BodyStyle:=WebMessageBodyStyle.WrappedRequest)>
    Function PostPayment(ByVal Payment As PaymentSend) As PaymentReturn

End Interface
