' Holds one read-only row of the job-contract export: a job and its contract, their descriptions,
' and start and end dates, keyed by an integer id. The owning list's fetch passes each reader row
' to GetObject. GetObject goes through the CSLA data portal to Child_Fetch, which loads every
' registered property from a named column. Values are read back through ReadProperty, which in
' CSLA returns the stored value without running per-property authorization rules.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports ADL = Calvefen.Vision.Platform.Core.Data

Namespace Export
	<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of JobContractExportInfo)))>Public Class JobContractExportInfo
		Inherits CalvefenReadOnlyBase(Of JobContractExportInfo)

#Region " Properties & Methods "

		Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
		Public Overrides ReadOnly Property Id() As Integer
			Get
				Return ReadProperty(_IdProperty)
			End Get
		End Property

		''' <summary>
		''' Has no registered property of its own and is the Id as text, so id 42 gives "42".
		''' </summary>
		Public ReadOnly Property Code() As String
			Get
				Return Id.ToString
			End Get
		End Property

		Private Shared ReadOnly _JobProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Job)
		Public ReadOnly Property Job() As String
			Get
				Return ReadProperty(_JobProperty)
			End Get
		End Property

		Private Shared ReadOnly _JobDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.JobDescription)
		Public ReadOnly Property JobDescription() As String
			Get
				Return ReadProperty(_JobDescriptionProperty)
			End Get
		End Property

		Private Shared ReadOnly _ContractProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Contract)
		Public ReadOnly Property Contract() As String
			Get
				Return ReadProperty(_ContractProperty)
			End Get
		End Property

		Private Shared ReadOnly _ContractDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContractDescription)
		Public ReadOnly Property ContractDescription() As String
			Get
				Return ReadProperty(_ContractDescriptionProperty)
			End Get
		End Property

		Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.StartDate)
		Public ReadOnly Property StartDate() As DateTime
			Get
				Return ReadProperty(_StartDateProperty)
			End Get
		End Property

		Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.EndDate)
		Public ReadOnly Property EndDate() As DateTime
			Get
				Return ReadProperty(_EndDateProperty)
			End Get
		End Property

#End Region

		Public Sub New()
			' use factory methods and do not use direct creation.

		End Sub

#Region " Data Access & Factory Methods "

		''' <summary>
		''' The list's fetch calls this once for each row. The reader must already be positioned on
		''' a row, and nothing here advances it.
		''' </summary>
		Friend Shared Function GetObject(ByVal dr As ADL.ExtendedSafeDataReader) As JobContractExportInfo
			Return DataPortal.FetchChild(Of JobContractExportInfo)(dr)
		End Function

		''' <summary>
		''' The data portal reaches this through FetchChild. Each column name must match the view
		''' exactly, or the named read fails.
		''' </summary>
		Private Sub Child_Fetch(ByVal edr As ADL.ExtendedSafeDataReader)
			With edr
				' The view's JobContractId column becomes Id, and Code then reflects it as text.
				LoadProperty(_IdProperty, .GetInteger("JobContractId"))
				LoadProperty(_JobProperty, .GetString("Job"))
				LoadProperty(_JobDescriptionProperty, .GetString("JobDescription"))
				LoadProperty(_ContractProperty, .GetString("Contract"))
				LoadProperty(_ContractDescriptionProperty, .GetString("ContractDescription"))
				LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
				LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))
			End With

		End Sub

#End Region


	End Class
End Namespace
