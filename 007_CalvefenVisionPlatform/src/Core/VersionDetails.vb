' Exposes version numbers for the database and the running assembly. The two assembly values are
' read by reflection on first access and cached in module fields, while the database number is
' read from resources on every access.
Namespace Core

    Public Module VersionDetails

#Region " :: DATABASE"

        Public ReadOnly Property DatabaseVersion As Integer
            Get
                ' Convert.ToInt32 yields 0 when the resource is missing (Nothing) and throws
                ' FormatException when the text is not a whole number.
                Return Convert.ToInt32(My.Resources.ResourceManager.GetString("DB_VERSION"))
            End Get
        End Property

#End Region

#Region " :: ASSEMBLY INFO"

        ''' <summary>
        '''  This Is the full Application's File Version Number as Set in the Assembly Info code
        ''' </summary>
        Public ReadOnly Property ApplicationFileVersion() As String
            Get
                ' An empty string means "not read yet", so reflection normally runs once per
                ' process.
                If _applicationFileVersion = String.Empty Then
                    Dim fileVersionAttribute() As Object = System.Reflection _
                                .Assembly _
                                .GetExecutingAssembly() _
                                .GetCustomAttributes(GetType(System.Reflection.AssemblyFileVersionAttribute), True)

                    If Not fileVersionAttribute Is Nothing AndAlso fileVersionAttribute.Length > 0 Then
                        _applicationFileVersion = DirectCast(fileVersionAttribute(0), System.Reflection.AssemblyFileVersionAttribute).Version
                    Else
                        ' Used when the assembly has no AssemblyFileVersionAttribute; the value
                        ' then holds the assembly version rather than a file version.
                        _applicationFileVersion = My.Application.Info.Version.ToString()
                    End If
                End If
                Return _applicationFileVersion
            End Get
        End Property
        Private _applicationFileVersion As String = String.Empty

        ''' <summary>
        '''  This Is the full Application's Assembly Name and Number representing the entire version of the application
        ''' </summary>
        Public ReadOnly Property ApplicationAssemblyVersion() As String
            Get
                If _applicationAssemblyVersion = String.Empty Then
                    _applicationAssemblyVersion = _
                        System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
                End If
                Return _applicationAssemblyVersion
            End Get
        End Property
        ''' <summary>
        ''' Starts as Nothing, which VB's = treats as equal to String.Empty, so the check in the
        ''' getter still triggers on first access.
        ''' </summary>
        Private _applicationAssemblyVersion As String

#End Region

    End Module

End Namespace
