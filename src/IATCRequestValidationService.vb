' Declares one method that takes an auth token and its secret and returns a Boolean.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Data.SqlClient

Public Interface IATCRequestValidationService
    ''' <summary>
    ''' The optional ByRef sReasonString lets an implementation pass a reason back to a caller who
    ''' supplies one.
    ''' </summary>
    Function IsValidRequest(ByVal authToken As String, ByVal authTokenSecret As String, Optional ByRef sReasonString As String = "") As Boolean
End Interface
