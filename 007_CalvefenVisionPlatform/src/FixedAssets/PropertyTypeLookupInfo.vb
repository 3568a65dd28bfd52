Imports Csla
Imports Csla.Server.Hosts
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Admin

Namespace FixedAssets
	''' <summary>
	''' Light weight object representing a property type record.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class PropertyTypeLookupInfo
        Inherits CalvefenReadOnlyBase(Of PropertyTypeLookupInfo)
        Implements ILookupInfo, IWebLookupInfo

#Region " Business Methods "

		''' <summary>
		''' Fields are set only by Child_Fetch. The public members satisfy IWebLookupInfo and the
		''' private ILookupInfo members forward to them, so both interfaces report the same values.
		''' </summary>
		Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer Implements IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property
        Private ReadOnly Property ILookupInfo_Id() As Integer Implements ILookupInfo.Id
            Get
                Return Me.Id
            End Get
        End Property

		Private _code As String
        Public ReadOnly Property Code() As String Implements IWebLookupInfo.Code
			Get
				Return _code
			End Get
		End Property
        Private ReadOnly Property ILookupInfo_Code() As String Implements ILookupInfo.Code
            Get
                Return Me.Code
            End Get
        End Property

		Private _description As String
        Public ReadOnly Property Description() As String Implements IWebLookupInfo.Description
			Get
				Return _description
			End Get
		End Property
        Private ReadOnly Property ILookupInfo_Description() As String Implements ILookupInfo.Description
            Get
                Return Me.Description
            End Get
        End Property

		Private _active As Boolean
        ''' <summary>
        ''' Active is mapped only to IWebLookupInfo; no ILookupInfo member in this class maps to it,
        ''' while Id, Code and Description serve both interfaces.
        ''' </summary>
        Public ReadOnly Property Active() As Boolean Implements IWebLookupInfo.Active
            Get
                Return _active
            End Get
        End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, which leaves FetchChild as the only way to create an
        ''' instance.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Friend factory used by PropertyTypeLookupInfoList. FetchChild builds the object and
        ''' calls Child_Fetch with a reader that the caller has already positioned on a row.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PropertyTypeLookupInfo

            Return DataPortal.FetchChild(Of PropertyTypeLookupInfo)(dr)

        End Function

        ''' <summary>
        ''' Reads the same four columns as PropertyTypeInfo; columns not named here are ignored.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                _Id = .GetInteger("PropertyTypeId")
                _code = .GetString("Code")
                _description = .GetString("Description")
                _active = .GetBoolean("IsActive")
            End With
        End Sub

#End Region

    End Class
End Namespace
