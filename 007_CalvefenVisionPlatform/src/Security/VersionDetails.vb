' Reports version numbers for the application and its databases. Database versions are parsed from
' resource strings on every read. The two application versions are read from the executing
' assembly on first use and cached in module fields.
Imports System.Reflection

Namespace Security
Public Module VersionDetails

#Region " Fields "

    Private _applicationAssemblyVersion As String
    Private _applicationFileVersion As String = String.Empty

#End Region

#Region " Properties "

    Public ReadOnly Property DatabaseVersion() As Integer
        Get
            ' Convert.ToInt32 turns a missing resource (Nothing) into 0 and throws FormatException
            ' on non-numeric text.
            Return Convert.ToInt32(My.Resources.ResourceManager.GetString("DB_VERSION"))
        End Get
    End Property

    Public ReadOnly Property CommonDatabaseVersion() As Integer
        Get
            Return Convert.ToInt32(My.Resources.ResourceManager.GetString("DB_VERSION_COMMON"))
        End Get
    End Property

    ReadOnly Property ApplicationFileVersion() As String
        Get

            ' The informational version attribute is preferred; without one, the numeric version
            ' from My.Application.Info is used.
            If _applicationFileVersion = String.Empty Then

                Dim infoVersions() As Object = Reflection.Assembly.GetExecutingAssembly.GetCustomAttributes(GetType(AssemblyInformationalVersionAttribute), True)
                If Not infoVersions Is Nothing AndAlso infoVersions.Length > 0 Then
                    Dim firstInfoVersion As AssemblyInformationalVersionAttribute = CType(infoVersions(0), AssemblyInformationalVersionAttribute)
                    _applicationFileVersion = firstInfoVersion.InformationalVersion
                Else
                    _applicationFileVersion = My.Application.Info.Version.ToString
                End If

            End If

            Return _applicationFileVersion

        End Get
    End Property

    ReadOnly Property ApplicationAssemblyVersion() As String
        Get

            ' The field starts as Nothing, which VB's = treats as equal to String.Empty, so the
            ' first read still fills it.
            If _applicationAssemblyVersion = String.Empty Then
                _applicationAssemblyVersion = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
            End If

            Return _applicationAssemblyVersion

        End Get
    End Property

#End Region


End Module
End Namespace
