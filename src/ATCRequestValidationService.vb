Imports System.ServiceModel.Web

''' <summary>
''' Compares the request's AuthToken and AuthTokenSecret HTTP headers with the configured
''' (decrypted) values. The reason for a refusal is left in sReasonString.
''' </summary>
Public Class ATCRequestValidationService
    Implements IATCRequestValidationService

    ''' <summary>
    ''' The expected values come in as arguments and the sent ones from the headers of the current
    ''' WCF request, so a call made outside a web operation is refused. Checks run in order; the
    ''' first failure writes sReasonString and returns False, and a success leaves sReasonString as
    ''' passed in.
    ''' </summary>
    Public Function IsValidRequest(ByVal authToken As String, ByVal authTokenSecret As String, Optional ByRef sReasonString As String = "") As Boolean Implements IATCRequestValidationService.IsValidRequest
        Dim context As WebOperationContext = WebOperationContext.Current
        If context Is Nothing OrElse context.IncomingRequest Is Nothing Then
            sReasonString = "Validation failed: no request context."
            Return False
        End If
        If String.IsNullOrEmpty(authToken) OrElse String.IsNullOrEmpty(authTokenSecret) Then
            sReasonString = "Validation failed: AuthToken or AuthTokenSecret is not configured."
            Return False
        End If

        Dim sentToken As String = context.IncomingRequest.Headers("AuthToken")
        Dim sentSecret As String = context.IncomingRequest.Headers("AuthTokenSecret")
        ' A header sent with an empty value is not Nothing: it passes here and is refused by the
        ' match below, since the expected values cannot be empty by then.
        If sentToken Is Nothing OrElse sentSecret Is Nothing Then
            sReasonString = "Validation failed: AuthToken or AuthTokenSecret header is missing."
            Return False
        End If
        If sentToken <> authToken OrElse sentSecret <> authTokenSecret Then
            sReasonString = "Validation failed: AuthToken or AuthTokenSecret does not match."
            Return False
        End If
        Return True
    End Function
End Class
