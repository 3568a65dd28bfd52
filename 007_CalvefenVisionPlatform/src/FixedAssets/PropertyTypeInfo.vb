Imports Csla
Imports Calvefen.Vision.Platform.Validation.CommonRules
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Data.Helpers
Imports Csla.Data
Imports Calvefen.Vision.Platform.FixedAssets
Imports System.Data.SqlClient

Namespace FixedAssets
	''' <summary>
	''' Read only object representing a property type.
	''' </summary>
	<Serializable()> _
	Public NotInheritable Class PropertyTypeInfo
        Inherits CalvefenReadOnlyBase(Of PropertyTypeInfo)

#Region " Business Methods "

		''' <summary>
		''' Values live in plain private fields rather than registered properties, and only
		''' Child_Fetch writes them.
		''' </summary>
		Private _Id As Integer
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property

		Private _code As String
		Public ReadOnly Property Code() As String
			Get
				Return _code
			End Get
		End Property

		Private _description As String
        ''' <summary>
        ''' Gets the Description value.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
		Public ReadOnly Property Description() As String
			Get
				Return _description
			End Get
		End Property

		''' <summary>
		''' Mirrors the IsActive column and has no setter, so it cannot change after loading.
		''' </summary>
		Private _active As Boolean
		Public ReadOnly Property Active() As Boolean
			Get
				Return _active
			End Get
		End Property

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The constructor is private, so instances are created only through FetchChild.
        ''' </summary>
        Private Sub New()

        End Sub

		''' <summary>
		''' Friend factory used while loading a list. DataPortal.FetchChild creates the instance and
		''' runs Child_Fetch with the reader. The reader must already be on a row, because nothing
		''' here calls Read.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As PropertyTypeInfo

            Return DataPortal.FetchChild(Of PropertyTypeInfo)(dr)

		End Function

		''' <summary>
		''' Copies the PropertyTypeId, Code, Description and IsActive columns of the current row;
		''' other columns, such as the audit fields, are ignored.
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
