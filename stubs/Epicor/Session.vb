' Stand-in for the ERP client's session and launch types (Ice.Core.Session, Ice.License,
' Ice.Lib.Framework.ILaunch). The ERP itself is not rebuilt: a session only holds the user and
' the company that the adapters work in.
Namespace Ice.License
    Public Class LicensableUserCounts
        Public Const DefaultUser As String = "DefaultUser"
    End Class
End Namespace

Namespace Ice.Core
    Public Class Session
        Implements IDisposable

        Public Property CompanyID As String

        Public Sub New(ByVal userID As String, ByVal password As String, ByVal connectionString As String)
            If String.IsNullOrEmpty(userID) Then Throw New UnauthorizedAccessException("Session refused: no user ID.")
        End Sub

        Public Sub New(ByVal userID As String, ByVal password As String, ByVal connectionString As String, ByVal licenseType As String,
                       ByVal sysConfigPath As String, ByVal forceLogin As Boolean, ByVal culture As Object, ByVal formatCulture As Object)
            Me.New(userID, password, connectionString)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            CompanyID = Nothing
        End Sub
    End Class
End Namespace

Namespace Ice.Lib.Framework
    Public Interface ILaunch
        ReadOnly Property Session As Object
        ReadOnly Property WhoAmI As String
    End Interface
End Namespace
