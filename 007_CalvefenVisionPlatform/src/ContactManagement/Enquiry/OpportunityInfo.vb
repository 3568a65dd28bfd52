' Holds one read-only opportunity row for enquiry screens, filled once from a data-reader row and
' never changed after that. Each public getter reads its value through GetProperty, keyed by a
' shared PropertyInfo field. Child_Fetch writes each of those same keys with LoadProperty, so the
' getters and the loader must use matching fields. Most reference data comes as an integer id plus
' code and description strings taken from joined columns. The class also implements IEnquiryDetail
' so generic enquiry code can treat it as a detail line: most of those members return zero or
' Nothing, and only ObjectId and ObjectType carry data.
Imports Csla

Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Dtos
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace ContactManagement.Enquiry

    ''' <summary>
    ''' Serializable lets the CSLA data portal move the object between tiers by serialization. The
    ''' class is sealed, and the read-only base gives it no setters, so its state comes only from
    ''' Child_Fetch.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class OpportunityInfo
        Inherits CalvefenReadOnlyBase(Of OpportunityInfo)
        Implements Core.IEnquiryDetail

#Region " Business Methods "

        ''' <summary>
        ''' Overrides the base Id and is loaded from the SaleId column, not from a column named Id.
        ''' The IEnquiryDetail.ObjectId member below also returns this value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' RegisterProperty takes the property name from the lambda and returns the key that
        ''' GetProperty and LoadProperty share. Being Shared ReadOnly, the registration runs once
        ''' for the type rather than once per instance, and each property in this class follows the
        ''' same pattern.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' Holds only the territory id; TerritoryCode and TerritoryDescription come from separate
        ''' joined columns, and the class does not check that they match this id.
        ''' </summary>
        Public ReadOnly Property Territory As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Territory)

        Public ReadOnly Property Industry As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property
        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Industry)

        Public ReadOnly Property Campaign As Integer
            Get
                Return GetProperty(_CampaignProperty)
            End Get
        End Property
        Private Shared ReadOnly _CampaignProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Campaign)

        Public ReadOnly Property SalesCategory As Integer
            Get
                Return GetProperty(_SalesCategoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesCategory)

        Public ReadOnly Property SalesProcess As Integer
            Get
                Return GetProperty(_SalesProcessProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesProcess)

        Public ReadOnly Property SalesSource As Integer
            Get
                Return GetProperty(_SalesSourceProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesSource)

        ''' <summary>
        ''' LeadStage and OpportunityStage are separate ids with their own code and description
        ''' pairs, so a row can carry values for both stages at once.
        ''' </summary>
        Public ReadOnly Property LeadStage As Integer
            Get
                Return GetProperty(_LeadStageProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LeadStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadStage)

        Public ReadOnly Property OpportunityStage As Integer
            Get
                Return GetProperty(_OpportunityStageProperty)
            End Get
        End Property
        Protected Shared ReadOnly _OpportunityStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunityStage)


        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)


        Public ReadOnly Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)

        ''' <summary>
        ''' NumberOfEmployees is a plain Integer, so an absent count cannot be told apart from zero
        ''' in this object.
        ''' </summary>
        Public ReadOnly Property NumberOfEmployees As Integer
            Get
                Return GetProperty(_NumberOfEmployeesProperty)
            End Get
        End Property
        Private Shared ReadOnly _NumberOfEmployeesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberOfEmployees)


        ''' <summary>
        ''' Probability is filled from the OpportunityProbability column, so the property name and
        ''' the column name differ.
        ''' </summary>
        Public ReadOnly Property Probability As Decimal
            Get
                Return GetProperty(_ProbabilityProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProbabilityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Probability)

        Public ReadOnly Property CampaignCode As String
            Get
                Return GetProperty(_CampaignCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CampaignCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignCode)

        Public ReadOnly Property CampaignDescription As String
            Get
                Return GetProperty(_CampaignDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _CampaignDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignDescription)

        Public ReadOnly Property SalesProcessCode As String
            Get
                Return GetProperty(_SalesProcessCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesProcessCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesProcessCode)

        Public ReadOnly Property SalesProcessDescription As String
            Get
                Return GetProperty(_SalesProcessDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesProcessDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesProcessDescription)

        Public ReadOnly Property LeadStageCode As String
            Get
                Return GetProperty(_LeadStageCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _LeadStageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LeadStageCode)

        Public ReadOnly Property LeadStageDescription As String
            Get
                Return GetProperty(_LeadStageDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _LeadStageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LeadStageDescription)

        Public ReadOnly Property OpportunityStageCode As String
            Get
                Return GetProperty(_OpportunityStageCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _OpportunityStageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OpportunityStageCode)

        Public ReadOnly Property OpportunityStageDescription As String
            Get
                Return GetProperty(_OpportunityStageDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _OpportunityStageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OpportunityStageDescription)

        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)


        Public ReadOnly Property SalesRepresentativeName As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

        ''' <summary>
        ''' SalesOwnerName is filled from the OwnerName column, unlike the other name properties,
        ''' whose column names match.
        ''' </summary>
        Public ReadOnly Property SalesOwnerName As String
            Get
                Return GetProperty(_SalesOwnerNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesOwnerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesOwnerName)

        Public ReadOnly Property AssignedToName As String
            Get
                Return GetProperty(_AssignedToNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _AssignedToNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssignedToName)

        Public ReadOnly Property SalesSourceCode As String
            Get
                Return GetProperty(_SalesSourceCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesSourceCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesSourceCode)

        Public ReadOnly Property SalesSourceDescription As String
            Get
                Return GetProperty(_SalesSourceDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesSourceDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesSourceDescription)

        Public ReadOnly Property TerritoryCode As String
            Get
                Return GetProperty(_TerritoryCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TerritoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryCode)

        Public ReadOnly Property TerritoryDescription As String
            Get
                Return GetProperty(_TerritoryDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _TerritoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryDescription)

        Public ReadOnly Property IndustryCode As String
            Get
                Return GetProperty(_IndustryCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _IndustryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustryCode)

        Public ReadOnly Property IndustryDescription As String
            Get
                Return GetProperty(_IndustryDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _IndustryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustryDescription)

        ''' <summary>
        ''' The three foreign value amounts are non-nullable Decimals, so a missing amount and an
        ''' amount of zero look the same to callers.
        ''' </summary>
        Public ReadOnly Property ForeignBudgetValue As Decimal
            Get
                Return GetProperty(_ForeignBudgetValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForeignBudgetValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignBudgetValue)


        Public ReadOnly Property ForeignEstimatedValue As Decimal
            Get
                Return GetProperty(_ForeignEstimatedValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForeignEstimatedValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignEstimatedValue)


        Public ReadOnly Property ForeignActualValue As Decimal
            Get
                Return GetProperty(_ForeignActualValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForeignActualValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignActualValue)

        ''' <summary>
        ''' The Date? properties can hold Nothing, and Child_Fetch reads them with
        ''' GetNullableDateTime so an absent date stays Nothing here. For example, WonOn and LostOn
        ''' can both be Nothing on the same row.
        ''' </summary>
        Public ReadOnly Property EstimatedCompletion As Date?
            Get
                Return GetProperty(_EstimatedCompletionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _EstimatedCompletionProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.EstimatedCompletion)

        Public ReadOnly Property ClosedOn As Date?
            Get
                Return GetProperty(_ClosedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ClosedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ClosedOn)

        Public ReadOnly Property ConvertedOn As Date?
            Get
                Return GetProperty(_ConvertedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ConvertedOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.ConvertedOn)

        Public ReadOnly Property WonOn As Date?
            Get
                Return GetProperty(_WonOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _WonOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.WonOn)

        Public ReadOnly Property LostOn As Date?
            Get
                Return GetProperty(_LostOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LostOnProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.LostOn)

        ''' <summary>
        ''' CreatedOn is a plain Date, read with GetDateTime rather than the nullable reader, so
        ''' every loaded row must supply a value for it.
        ''' </summary>
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)

        ''' <summary>
        ''' A flag taken from the HasDocument column; this class only reports it and does nothing
        ''' else with it.
        ''' </summary>
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The private constructor stops other code from creating an instance with New, so
        ''' instances come only through the data portal in GetObject.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Friend scope limits callers to this assembly, typically a parent list that walks a
        ''' reader and calls this once per row. DataPortal.FetchChild creates the instance, marks it
        ''' as a child and calls the Child_Fetch whose parameter type matches the reader passed
        ''' here. The caller must have already moved the reader onto the row to load.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As OpportunityInfo
            Return DataPortal.FetchChild(Of OpportunityInfo)(dr)
        End Function

        ''' <summary>
        ''' Reads every property from the current row without moving the reader. The column names
        ''' used here are the contract with the query that builds the result set, so a column rename
        ''' has to be made on both sides. LoadProperty writes directly into the managed field
        ''' storage, which works because the class has no setters.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            ' The SaleId column becomes Id, which then also serves as IEnquiryDetail.ObjectId.
            LoadProperty(_IdProperty, edr.GetInteger("SaleId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            ' The reference ids are read from the columns named with an Id suffix, e.g. TerritoryId.
            LoadProperty(_TerritoryProperty, edr.GetInteger("TerritoryId"))
            LoadProperty(_IndustryProperty, edr.GetInteger("IndustryId"))
            LoadProperty(_CampaignProperty, edr.GetInteger("CampaignId"))
            LoadProperty(_SalesCategoryProperty, edr.GetInteger("SalesCategoryId"))
            LoadProperty(_SalesProcessProperty, edr.GetInteger("SalesProcessId"))
            LoadProperty(_SalesSourceProperty, edr.GetInteger("SalesSourceId"))
            LoadProperty(_LeadStageProperty, edr.GetInteger("LeadStageId"))
            LoadProperty(_OpportunityStageProperty, edr.GetInteger("OpportunityStageId"))
            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            ' Code and description strings for each reference come from their own columns, so they
            ' are shown as the query returned them and are not looked up from the ids loaded
            ' above.
            LoadProperty(_CampaignCodeProperty, edr.GetString("CampaignCode"))
            LoadProperty(_CampaignDescriptionProperty, edr.GetString("CampaignDescription"))
            LoadProperty(_SalesProcessCodeProperty, edr.GetString("SalesProcessCode"))
            LoadProperty(_SalesProcessDescriptionProperty, edr.GetString("SalesProcessDescription"))
            LoadProperty(_LeadStageCodeProperty, edr.GetString("LeadStageCode"))
            LoadProperty(_LeadStageDescriptionProperty, edr.GetString("LeadStageDescription"))
            LoadProperty(_OpportunityStageCodeProperty, edr.GetString("OpportunityStageCode"))
            LoadProperty(_OpportunityStageDescriptionProperty, edr.GetString("OpportunityStageDescription"))
            LoadProperty(_SalesRepresentativeCodeProperty, edr.GetString("SalesRepresentativeCode"))
            LoadProperty(_SalesRepresentativeNameProperty, edr.GetString("SalesRepresentativeName"))
            ' The OwnerName column is loaded into the SalesOwnerName property.
            LoadProperty(_SalesOwnerNameProperty, edr.GetString("OwnerName"))
            LoadProperty(_AssignedToNameProperty, edr.GetString("AssignedToName"))
            LoadProperty(_SalesSourceCodeProperty, edr.GetString("SalesSourceCode"))
            LoadProperty(_SalesSourceDescriptionProperty, edr.GetString("SalesSourceDescription"))
            LoadProperty(_TerritoryCodeProperty, edr.GetString("TerritoryCode"))
            LoadProperty(_TerritoryDescriptionProperty, edr.GetString("TerritoryDescription"))
            LoadProperty(_IndustryCodeProperty, edr.GetString("IndustryCode"))
            LoadProperty(_IndustryDescriptionProperty, edr.GetString("IndustryDescription"))
            LoadProperty(_NameProperty, edr.GetString("Name"))
            ' NumberOfEmployees and the monetary fields below use the typed getters GetInteger and
            ' GetDecimal, which must agree with the column types the query returns.
            LoadProperty(_NumberOfEmployeesProperty, edr.GetInteger("NumberOfEmployees"))
            LoadProperty(_ForeignBudgetValueProperty, edr.GetDecimal("ForeignBudgetValue"))
            LoadProperty(_ForeignEstimatedValueProperty, edr.GetDecimal("ForeignEstimatedValue"))
            LoadProperty(_ForeignActualValueProperty, edr.GetDecimal("ForeignActualValue"))
            ' The OpportunityProbability column is loaded into the Probability property.
            LoadProperty(_ProbabilityProperty, edr.GetDecimal("OpportunityProbability"))
            ' These five dates use GetNullableDateTime so their Date? properties can receive
            ' Nothing. If one of them were switched to GetDateTime, its property type would have
            ' to change as well.
            LoadProperty(_EstimatedCompletionProperty, edr.GetNullableDateTime("EstimatedCompletion"))
            LoadProperty(_ClosedOnProperty, edr.GetNullableDateTime("ClosedOn"))
            LoadProperty(_ConvertedOnProperty, edr.GetNullableDateTime("ConvertedOn"))
            LoadProperty(_WonOnProperty, edr.GetNullableDateTime("WonOn"))
            LoadProperty(_LostOnProperty, edr.GetNullableDateTime("LostOn"))
            ' CreatedOn is the only date read with the non-nullable getter, which matches its
            ' plain Date property.
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

#End Region

#Region " IEnquiryDetail "

        ''' <summary>
        ''' The IEnquiryDetail members are Private, so they are reachable only through the interface
        ''' and do not show up on the class's public surface. An opportunity has no line number, so
        ''' zero is returned.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' In a TransactionType? property, Return Nothing gives a nullable with no value, so
        ''' consumers see the transaction type as absent rather than as the enum's default member.
        ''' </summary>
        Private ReadOnly Property TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' In an Integer property, Return Nothing gives 0, not null, so TransactionId here behaves
        ''' the same as returning 0 directly.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Same as TransactionType: the nullable property has no value, so no alternate transaction
        ''' type is reported.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' As with TransactionId, Nothing converts to 0 for this Integer property.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' ObjectId reuses Id, the SaleId from the row, so enquiry code that keys on ObjectType and
        ''' ObjectId can find this opportunity.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' The enum is qualified through Enumerations because the property named ObjectType hides
        ''' the type name of the same name inside this class. The value is fixed to Opportunity for
        ''' every instance.
        ''' </summary>
        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Opportunity
            End Get
        End Property

        ''' <summary>
        ''' AuditNo is a String, so Nothing here is a null reference rather than an empty string.
        ''' </summary>
        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Zero for both source order members means this row points to no order or order line.
        ''' </summary>
        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property
        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

    End Class

End Namespace
