' Implements the ILaunch interface for an Epicor client. It holds the login details and can supply
' an Ice.Core.Session, which is created on demand only when KineticConnection is True. Each
' instance also registers an AssemblyResolve handler that loads missing assemblies, and satellite
' resource assemblies built from embedded resources, from the client folder in
' AssemblyResolvePath. dispose releases the session and removes the handler, so every instance
' needs dispose to be called.
Option Strict Off
Option Explicit On

Imports Ice.Lib
Imports Erp.Proxy.BO
Imports Ice.Lib.Framework
Imports Ice.Lib.Searches
Imports System
Imports System.IO
Imports System.Reflection

Public Class ImportILaunch
    Implements Ice.Lib.Framework.ILaunch

    ''' <summary>
    ''' Created lazily by the Company setter or the Session getter, and released by dispose.
    ''' </summary>
    Private _session As Ice.Core.Session
    Public Property AssemblyResolvePath As String
    Public Property DSN_EPICOR_PWD As String
    Public Property DSN_EPICOR_UID As String
    Public Property ImportConnectionStr As String
    ''' <summary>
    ''' When False, neither Company nor Session creates a session, and Session returns Nothing
    ''' unless one was already set.
    ''' </summary>
    Public Property KineticConnection As Boolean = False
    Public Property SysConfigPath As String

    Public WriteOnly Property Company As String
        Set(ByVal value As String)
            ' A session is created only when none exists and KineticConnection is True. An
            ' existing session is reused and only its company changes; without one there is no
            ' company to set, and the adapters' BOConnect reports that.
            If _session Is Nothing AndAlso KineticConnection Then
                WebhookService.sendMessageToSocket("Attempting to Create Epicor Session")
                ' Uses the full constructor with SysConfigPath and a default user licence, unlike
                ' the three-argument form in the Session getter.
                _session = New Ice.Core.Session(DSN_EPICOR_UID, DSN_EPICOR_PWD, ImportConnectionStr, Ice.License.LicensableUserCounts.DefaultUser, SysConfigPath, False, Nothing, Nothing)
            End If
            WebhookService.sendMessageToSocket("Setting Epicor Company")
            If _session IsNot Nothing Then _session.CompanyID = value
        End Set
    End Property

    Public Sub New()
        ' Each instance adds its own handler to the process-wide AssemblyResolve event, and
        ' dispose removes it.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
    End Sub

    ''' <summary>
    ''' The only constructor that sets SysConfigPath and KineticConnection; the others leave
    ''' KineticConnection False unless it is set afterwards.
    ''' </summary>
    Public Sub New(ByVal login_UID As String, ByVal login_PWD As String, ByVal ConnectionStr As String, ByVal ClientPath As String, _SysConfigPath As String, _KineticConnection As Boolean)
        Me.DSN_EPICOR_UID = login_UID
        Me.DSN_EPICOR_PWD = login_PWD
        Me.ImportConnectionStr = ConnectionStr
        Me.AssemblyResolvePath = ClientPath
        Me.SysConfigPath = _SysConfigPath
        Me.KineticConnection = _KineticConnection
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
    End Sub
    Public Sub New(ByVal login_UID As String, ByVal login_PWD As String, ByVal ConnectionStr As String, ByVal ClientPath As String)
        Me.DSN_EPICOR_UID = login_UID
        Me.DSN_EPICOR_PWD = login_PWD
        Me.ImportConnectionStr = ConnectionStr
        Me.AssemblyResolvePath = ClientPath
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
    End Sub
    ''' <summary>
    ''' Creating the session here uses only the user, password and connection string, so a session
    ''' first created through this getter ignores SysConfigPath.
    ''' </summary>
    Public ReadOnly Property Session As Object Implements Ice.Lib.Framework.ILaunch.Session
        Get
            If _session Is Nothing AndAlso KineticConnection Then
                _session = New Ice.Core.Session(DSN_EPICOR_UID, DSN_EPICOR_PWD, ImportConnectionStr)
            End If
            Return _session
        End Get
    End Property
    Public ReadOnly Property WhoAmI As String Implements Ice.Lib.Framework.ILaunch.WhoAmI
        Get
            Return "ILaunch"
        End Get
    End Property

    ''' <summary>
    ''' Must be called to detach the AssemblyResolve handler; until then the process-wide event
    ''' keeps this instance reachable.
    ''' </summary>
    Public Sub dispose()
        If _session IsNot Nothing Then
            _session.Dispose()
            _session = Nothing
        End If
        RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEventHandler
    End Sub

    ''' <summary>
    ''' Called by the runtime only after normal loading fails. It returns Nothing to let resolution
    ''' fail, and it lists AssemblyResolvePath on every call, so that directory must exist.
    ''' </summary>
    Public Function ResolveEventHandler(ByVal sender As Object, ByVal args As ResolveEventArgs) As [Assembly]

        Dim dll As System.Reflection.Assembly = Nothing
        'let the default assemblies (Epicor_X) load first, and then load these as last chance
        If dll Is Nothing Then
            Dim fileName As String = args.Name
            Dim aPath As String = AssemblyResolvePath
            Dim dir = New DirectoryInfo(aPath)
            Dim dlls = dir.GetFiles("*.dll")
            Dim exes = dir.GetFiles("*.exe")
            Dim fis = dlls.Concat(exes)
            ' Keeps the simple name before the first comma, in lower case. "Erp.Adapters.Customer,
            ' Version=..." gives "erp.adapters.customer", while a name without a comma is used as
            ' is, not lower-cased.
            Dim ref As String = If(args.Name.Contains(","), args.Name.Substring(0, args.Name.IndexOf(",")).ToLower(), args.Name)
            ' Compares names without their extensions, so "ice.lib.epiclientlib.resources" matches
            ' the file Ice.Lib.EpiClientLib.dll.
            Dim matchFile = fis.FirstOrDefault(Function(fi) ref.Replace(".resources", "").Equals(fi.Name.ToLower().Replace(".dll", "").Replace(".exe", "")))
            filename = Path.Combine(aPath, If(args.Name.Contains(","), args.Name.Substring(0, args.Name.IndexOf(",")), args.Name) + ".dll")
            ' For a resources request, the satellite assembly is built from a manifest resource
            ' inside the matched assembly instead of being loaded from a separate file.
            If ref.Contains(".resources") AndAlso matchFile IsNot Nothing Then
                dll = [Assembly].LoadFrom(matchFile.FullName)
                'get the resource via loading assembly from stream
                Dim stream As Stream = dll.GetManifestResourceStream(ref)
                Dim bytes As Byte() = Nothing
                If stream Is Nothing Then
                    Dim assemblyResourceName = dll.GetManifestResourceNames()
                    Dim resourceName As String = ref.ToLowerInvariant().Replace("resources", "")
                    ' The loop does not stop at a match, so when several resource names start with
                    ' the prefix, the last one listed is used.
                    For Each s In assemblyResourceName
                        If s.StartsWith(resourceName, StringComparison.OrdinalIgnoreCase) Then
                            stream = dll.GetManifestResourceStream(s)
                        End If
                    Next
                    ' Fallback applied only for the epiclientlib resources, which are read from a
                    ' fixed embedded name.
                    If stream Is Nothing AndAlso ref.Contains("ice.lib.epiclientlib.") Then ''embedded resource
                        stream = dll.GetManifestResourceStream("Ice.Lib.Resources.Strings.resources")
                    End If
                End If
                If stream Is Nothing Then Return Nothing
                ' An upper bound of Length - 1 gives an array of exactly Length bytes. Resources
                ' that are not an assembly give Nothing, as a missing resource does.
                bytes = New Byte(stream.Length - 1) {}
                stream.Read(bytes, 0, bytes.Length)
                stream.Close()
                Try
                    dll = [Assembly].Load(bytes)
                Catch ex As BadImageFormatException
                    Return Nothing
                End Try

                Return dll

            ElseIf matchFile IsNot Nothing Then
                ' An ordinary assembly is loaded straight from the matched .dll or .exe. With no
                ' match, dll stays Nothing and resolution fails.
                dll = [Assembly].LoadFrom(matchFile.FullName)
            End If
        End If

        Return dll
    End Function
End Class
