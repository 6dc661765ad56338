''' <summary>
''' Supplies fixed application metadata: version numbers for the application and its package, the
''' executable and process names, an update-information location, a registry key path and several
''' other string values. Every value is set by a field initializer and exposed only through a
''' read-only property with no setter. Nothing in the class changes these fields after construction,
''' so all instances return identical values, and changing any of them means editing the
''' initializer. The properties return the stored fields directly and perform no computation or
''' validation.
''' </summary>
Public Class AppInfo

    Private _AppVersion As New Version(1, 46, 0, 0)
    Private _PackageVersion As New Version(1, 46, 0, 0)
    Private _App_executable As String = "ConfigTool.exe"
    Private _ProcessName As String = "ConfigTool"
    Private _UpdateInfoPath As String = "ftp://www.updates.example/ConfigTool/Update/UpdateInfo.dat"
    Private _UpdateHistoryPDFName As String = ""
    Private _secure_key = ""
    Public Sub New()
    End Sub
    Public Sub a()
    End Sub

    Public ReadOnly Property AppVersion As Version
        Get
            Return Me._AppVersion
        End Get
    End Property
    Public ReadOnly Property PackageVersion As Version
        Get
            Return Me._PackageVersion
        End Get
    End Property
    Public ReadOnly Property App_executable As String
        Get
            Return Me._App_executable
        End Get
    End Property
    Public ReadOnly Property ProcessName As String
        Get
            Return Me._ProcessName
        End Get
    End Property

    Public ReadOnly Property UpdateInfoPath As String
        Get
            Return Me._UpdateInfoPath
        End Get
    End Property
    Public ReadOnly Property RegistryNewInst As String
        Get
            Return Me._RegistryNewInst
        End Get
    End Property
    Public ReadOnly Property secure_key As String
        Get
            Return Me._secure_key
        End Get
    End Property
    Private _Freischaltpfad = ""
    Private _Configpfad = ""
    Private _RegistryNewInst As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\IE\Config Tool"
    Public ReadOnly Property Freischaltpfad As String
        Get
            Return Me._Freischaltpfad
        End Get
    End Property
    Public ReadOnly Property Configpfad As String
        Get
            Return Me._Configpfad
        End Get
    End Property
    Public ReadOnly Property UpdateHistoryPDFName As String
        Get
            Return Me._UpdateHistoryPDFName
        End Get
    End Property
End Class
