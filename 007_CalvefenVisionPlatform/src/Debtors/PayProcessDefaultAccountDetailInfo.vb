' Loads one payment-process default record from the platform database by its id and exposes its
' columns as read-only properties. GetObject goes through the data portal, which calls
' DataPortal_Fetch to fill the private fields from the matching row. The related ledger accounts
' and the currency are kept only as ids, and the detail properties look them up in a shared cache
' each time they are read. IsValid lets callers tell whether a row was found.
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Csla.Data
Imports System.Data.SqlClient

Namespace Debtors
	<Serializable()> Public Class PayProcessDefaultAccountDetailInfo
		Inherits CalvefenReadOnlyBase(Of PayProcessDefaultAccountDetailInfo)

#Region "Business Methods"

		Private _Id As Int32
		Public Overrides ReadOnly Property Id() As Int32
			Get
				Return Me._Id
			End Get
		End Property


		Private _Description As String
		Public ReadOnly Property Description() As String
			Get
				Return Me._Description
			End Get
		End Property

		Private _AccountId As Int32
		Private Property AccountId() As Int32
			Get
				Return Me._AccountId
			End Get
			Set(ByVal value As Int32)
				Me._AccountId = value
			End Set
		End Property

		''' <summary>
		''' Nothing is held here but the id; each read asks the shared cache for the account detail
		''' with whatever id the fetch stored.
		''' </summary>
		Public ReadOnly Property AccountDetails() As GeneralLedger.AccountDetailInfo
			Get
				Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(Me.AccountId)
			End Get
		End Property

		Private _PaymentType As PayProcessDefaultAccountType
		Public ReadOnly Property PaymentType() As PayProcessDefaultAccountType
			Get
				Return Me._PaymentType
			End Get
		End Property

		Private _IsActive As Boolean
		Public ReadOnly Property IsActive() As Boolean
			Get
				Return Me._IsActive
			End Get
		End Property

		Private _SurchargePercentage As Decimal
		Public ReadOnly Property SurchargePercentage() As Decimal
			Get
				Return Me._SurchargePercentage
			End Get
		End Property

		Private _SurchargeClearingAccountId As Int32
		Private ReadOnly Property SurchargeClearingAccountId() As Int32
			Get
				Return Me._SurchargeClearingAccountId
			End Get
		End Property

		''' <summary>
		''' Resolved the same way as AccountDetails, from the id read out of the
		''' SurchargeClearingAccountId column.
		''' </summary>
		Public ReadOnly Property SurchargeClearingAccountDetails() As GeneralLedger.AccountDetailInfo
			Get
				Return DetailInfoCache.GetCache.GetObject(Of GeneralLedger.AccountDetailInfo)(Me.SurchargeClearingAccountId)
			End Get
		End Property

		Private _CurrencyId As Int32
		Private ReadOnly Property CurrencyId() As Int32
			Get
				Return Me._CurrencyId
			End Get
		End Property

		Public ReadOnly Property CurrencyDetails() As Common.CurrencyDetailInfo
			Get
				Return DetailInfoCache.GetCache.GetObject(Of Common.CurrencyDetailInfo)(Me.CurrencyId)
			End Get
		End Property

		Private _SortOrder As Int32
		Public ReadOnly Property SortOrder() As Int32
			Get
				Return Me._SortOrder
			End Get
		End Property

		Private _PluginRequired As Boolean
		Public ReadOnly Property PluginRequired() As Boolean
			Get
				Return Me._PluginRequired
			End Get
		End Property

		''' <summary>
		''' Stays False when no row matches the id, and then every other field keeps its default (0,
		''' Nothing or False).
		''' </summary>
		Private _IsValid As Boolean
		Public ReadOnly Property IsValid() As Boolean
			Get
				Return Me._IsValid
			End Get
		End Property


#End Region

#Region "Constructors"
		''' <summary>
		''' Private so instances come only from GetObject through the data portal.
		''' </summary>
		Private Sub New()
			' force use of factory methods
		End Sub
#End Region

#Region "Factory Methods"

		Public Shared Function GetObject(ByVal id As Int32) As PayProcessDefaultAccountDetailInfo
			' The data portal creates the instance and passes this single-id criteria to
			' DataPortal_Fetch.
			Return DataPortal.Fetch(Of PayProcessDefaultAccountDetailInfo)(New SingleCriteria(Of PayProcessDefaultAccountDetailInfo, Int32)(id))
		End Function

#End Region

#Region "Data Access"

		Private Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of PayProcessDefaultAccountDetailInfo, Int32))

			Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
				Using cmd As SqlCommand = cm.Connection.CreateCommand()
					cmd.CommandType = CommandType.Text
					' Only fixed table and column names go into the SQL text; the caller's id
					' travels separately as the @Id parameter.
					cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @Id", _
																					"[dr].[PayProcessDefault]", _
																					"PayProcessDefaultId")

					cmd.Parameters.AddWithValue("@Id", criteria.Value)
					Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
						' Only the first row is read, so at most one matching record fills the
						' object.
						If dr.Read Then
							Me._Id = dr.GetInteger("PayProcessDefaultId")
							Me._Description = dr.GetString("Description")
							Me._AccountId = dr.GetInteger("AccountId")
							Me._PaymentType = dr.GetEnum(Of PayProcessDefaultAccountType)("PaymentType")
							Me._SurchargeClearingAccountId = dr.GetInteger("SurchargeClearingAccountId")
							Me._SurchargePercentage = dr.GetDecimal("SurchargePercentage")
							Me._PluginRequired = dr.GetBoolean("PluginRequired")
							Me._CurrencyId = dr.GetInteger("CurrencyId")
							Me._IsActive = dr.GetBoolean("IsActive")
							Me._SortOrder = dr.GetInteger("SortOrder")

							' Set only after every column has been copied, so True means each
							' field came from the fetched row.
							Me._IsValid = True
						End If
					End Using
				End Using
			End Using

		End Sub
#End Region

	End Class
End Namespace
