' Holds one lead as a read-only child object for a debtor enquiry. The caller passes a data reader
' already positioned on a row to GetObject. The CSLA data portal then builds the instance and runs
' Child_Fetch, which copies each column into a registered managed property. The public properties
' only read those values back through GetProperty. The IEnquiryDetail members are implemented
' privately, so enquiry code sees the object through that interface as a Lead whose ObjectId is
' the lead's Id, with every transaction and order reference left empty.
#Region " Imports "

Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

#End Region

Namespace Debtors.Enquiry

    ''' <summary>
    ''' Serializable lets the object be serialized as it crosses the data portal. NotInheritable,
    ''' together with the private constructor, means instances come only from GetObject.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class LeadInfo
        Inherits CalvefenReadOnlyBase(Of LeadInfo)
        Implements IEnquiryDetail

#Region " State Fields "

        ''' <summary>
        ''' Each Shared field registers one managed property once per type. The lambda names the
        ''' property being backed, and the resulting PropertyInfo is the key both GetProperty and
        ''' LoadProperty use to reach that property's stored value.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' The integer Territory, Industry, Campaign, SalesCategory, SalesProcess, SalesSource,
        ''' LeadStage and SalesRepresentative properties hold row ids, while their matching Code,
        ''' Description and Name strings are registered separately further down.
        ''' </summary>
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Territory)
        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Industry)
        Private Shared ReadOnly _CampaignProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Campaign)
        Private Shared ReadOnly _SalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesCategory)
        Protected Shared ReadOnly _SalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesProcess)
        Private Shared ReadOnly _SalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesSource)
        Protected Shared ReadOnly _LeadStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadStage)
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Private Shared ReadOnly _NumberOfEmployeesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberOfEmployees)
        Private Shared ReadOnly _ProbabilityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Probability)
        Private Shared ReadOnly _CampaignCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignCode)
        Private Shared ReadOnly _CampaignDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignDescription)
        Private Shared ReadOnly _SalesProcessCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesProcessCode)
        Private Shared ReadOnly _SalesProcessDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesProcessDescription)
        Private Shared ReadOnly _LeadStageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LeadStageCode)
        Private Shared ReadOnly _LeadStageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LeadStageDescription)
        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Private Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Private Shared ReadOnly _SalesOwnerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesOwnerName)
        Private Shared ReadOnly _AssignedToNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssignedToName)
        Private Shared ReadOnly _SalesSourceCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesSourceCode)
        Private Shared ReadOnly _SalesSourceDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesSourceDescription)
        Private Shared ReadOnly _TerritoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryCode)
        Private Shared ReadOnly _TerritoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryDescription)
        Private Shared ReadOnly _IndustryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustryCode)
        Private Shared ReadOnly _IndustryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustryDescription)
        Private Shared ReadOnly _ForeignBudgetValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignBudgetValue)
        Private Shared ReadOnly _ForeignEstimatedValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignEstimatedValue)
        Private Shared ReadOnly _ForeignActualValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignActualValue)
        ''' <summary>
        ''' EstimatedCompletion and ClosedOn are registered as Nullable(Of DateTime) so a lead can
        ''' carry no date for them, unlike CreatedOn, which always holds a DateTime value.
        ''' </summary>
        Protected Shared ReadOnly _EstimatedCompletionProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.EstimatedCompletion)
        Protected Shared ReadOnly _ClosedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ClosedOn)
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#End Region

#Region " Public Properties "

        ''' <summary>
        ''' Overrides the base class Id. Its value comes from the "SaleId" column, not a column
        ''' named Id, and ObjectId passes it on to enquiry code.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code and Description are read from columns of the same names in the fetched row.
        ''' </summary>
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Territory and the other id properties are plain integers, so a row id is returned
        ''' exactly as the reader supplied it and nothing here checks that it refers to an existing
        ''' record.
        ''' </summary>
        Public ReadOnly Property Territory() As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property

        Public ReadOnly Property Industry() As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property

        Public ReadOnly Property Campaign() As Integer
            Get
                Return GetProperty(_CampaignProperty)
            End Get
        End Property

        Public ReadOnly Property SalesCategory() As Integer
            Get
                Return GetProperty(_SalesCategoryProperty)
            End Get
        End Property

        Public ReadOnly Property SalesProcess() As Integer
            Get
                Return GetProperty(_SalesProcessProperty)
            End Get
        End Property

        Public ReadOnly Property SalesSource() As Integer
            Get
                Return GetProperty(_SalesSourceProperty)
            End Get
        End Property

        Public ReadOnly Property LeadStage() As Integer
            Get
                Return GetProperty(_LeadStageProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Name is the lead's own name, distinct from SalesRepresentativeName, SalesOwnerName and
        ''' AssignedToName, which each come from their own column.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        Public ReadOnly Property NumberOfEmployees() As Integer
            Get
                Return GetProperty(_NumberOfEmployeesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Probability is filled from the "LeadProbability" column as a Decimal and stored without
        ''' any scaling or range check.
        ''' </summary>
        Public ReadOnly Property Probability() As Decimal
            Get
                Return GetProperty(_ProbabilityProperty)
            End Get
        End Property

        ''' <summary>
        ''' The code and description strings for campaign, sales process, lead stage,
        ''' representative, source, territory and industry come straight from the same row as the
        ''' ids. Nothing here looks them up, so they match the ids only as far as the query that
        ''' produced the row makes them match.
        ''' </summary>
        Public ReadOnly Property CampaignCode() As String
            Get
                Return GetProperty(_CampaignCodeProperty)
            End Get
        End Property

        Public ReadOnly Property CampaignDescription() As String
            Get
                Return GetProperty(_CampaignDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property SalesProcessCode() As String
            Get
                Return GetProperty(_SalesProcessCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SalesProcessDescription() As String
            Get
                Return GetProperty(_SalesProcessDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property LeadStageCode() As String
            Get
                Return GetProperty(_LeadStageCodeProperty)
            End Get
        End Property

        Public ReadOnly Property LeadStageDescription() As String
            Get
                Return GetProperty(_LeadStageDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' SalesOwnerName is loaded from the "OwnerName" column, so the property name and the
        ''' column name differ.
        ''' </summary>
        Public ReadOnly Property SalesOwnerName() As String
            Get
                Return GetProperty(_SalesOwnerNameProperty)
            End Get
        End Property

        Public ReadOnly Property AssignedToName() As String
            Get
                Return GetProperty(_AssignedToNameProperty)
            End Get
        End Property

        Public ReadOnly Property SalesSourceCode() As String
            Get
                Return GetProperty(_SalesSourceCodeProperty)
            End Get
        End Property

        Public ReadOnly Property SalesSourceDescription() As String
            Get
                Return GetProperty(_SalesSourceDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property TerritoryCode() As String
            Get
                Return GetProperty(_TerritoryCodeProperty)
            End Get
        End Property

        Public ReadOnly Property TerritoryDescription() As String
            Get
                Return GetProperty(_TerritoryDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property IndustryCode() As String
            Get
                Return GetProperty(_IndustryCodeProperty)
            End Get
        End Property

        Public ReadOnly Property IndustryDescription() As String
            Get
                Return GetProperty(_IndustryDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' ForeignBudgetValue, ForeignEstimatedValue and ForeignActualValue are kept exactly as
        ''' read. No currency conversion or rounding happens in this class.
        ''' </summary>
        Public ReadOnly Property ForeignBudgetValue() As Decimal
            Get
                Return GetProperty(_ForeignBudgetValueProperty)
            End Get
        End Property

        Public ReadOnly Property ForeignEstimatedValue() As Decimal
            Get
                Return GetProperty(_ForeignEstimatedValueProperty)
            End Get
        End Property

        Public ReadOnly Property ForeignActualValue() As Decimal
            Get
                Return GetProperty(_ForeignActualValueProperty)
            End Get
        End Property

        Public ReadOnly Property EstimatedCompletion() As Nullable(Of DateTime)
            Get
                Return GetProperty(_EstimatedCompletionProperty)
            End Get
        End Property

        Public ReadOnly Property ClosedOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_ClosedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' CreatedOn is read with GetDateTime rather than GetNullableDateTime, so the row is
        ''' expected to always supply a creation date.
        ''' </summary>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' HasDocument is a Boolean flag taken from the "HasDocument" column. This class does not
        ''' load or reference the document itself.
        ''' </summary>
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property

        ''' <summary>
        ''' The IEnquiryDetail members are Private, so they are reachable only through an
        ''' IEnquiryDetail reference. A lead has no line, so LineNumber is fixed at 0.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from a Nullable(Of TransactionType) gives a value with HasValue False,
        ''' so enquiry code sees that no transaction type applies.
        ''' </summary>
        Private ReadOnly Property TransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' In Visual Basic, Return Nothing from an Integer property yields the default value 0.
        ''' TransactionId, AlternateTransactionId, SourceOrderId and SourceOrderLineId therefore all
        ''' read as 0 through the interface.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionType As Nullable(Of TransactionType) Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' ObjectId forwards to Id, so the identifier the enquiry uses for this row is the value
        ''' loaded from "SaleId".
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' ObjectType is always Lead. The enum is qualified as Enumerations.ObjectType because
        ''' inside this class the bare name ObjectType refers to the property itself.
        ''' </summary>
        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.Lead
            End Get
        End Property

        ''' <summary>
        ''' AuditNo is a String, so Return Nothing gives a null reference rather than an empty
        ''' string. Callers reading it through the interface must allow for null.
        ''' </summary>
        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The constructor is private so outside code cannot create the object directly. The data
        ''' portal creates it when GetObject runs.
        ''' </summary>
        Private Sub New()

            ' require use of factory methods

        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' GetObject is Friend, so only code in the same assembly can create leads from a reader.
        ''' It does not advance the reader, so the caller must position dr on the row to load and
        ''' move it forward afterwards.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LeadInfo

            ' FetchChild creates a new LeadInfo, marks it as a child object and passes dr on to
            ' Child_Fetch, so the returned instance is already populated.
            Return DataPortal.FetchChild(Of LeadInfo)(dr)

        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' The data portal calls Child_Fetch during FetchChild. Every column named below has to
        ''' exist in the caller's result set. Because each value is read by column name, the order
        ''' of the LoadProperty calls does not matter.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The With block lets every call below read from edr without repeating the reader
            ' variable.
            With edr
                ' LoadProperty sets the stored value directly rather than going through the
                ' read-only public properties. "SaleId" is the source of both Id and ObjectId.
                LoadProperty(_IdProperty, .GetInteger("SaleId"))
                LoadProperty(_CodeProperty, .GetString("Code"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' Each foreign-key column ends in "Id" and goes into the integer property of the
                ' same stem. For example, "LeadStageId" fills LeadStage.
                LoadProperty(_TerritoryProperty, .GetInteger("TerritoryId"))
                LoadProperty(_IndustryProperty, .GetInteger("IndustryId"))
                LoadProperty(_CampaignProperty, .GetInteger("CampaignId"))
                LoadProperty(_SalesCategoryProperty, .GetInteger("SalesCategoryId"))
                LoadProperty(_SalesProcessProperty, .GetInteger("SalesProcessId"))
                LoadProperty(_SalesSourceProperty, .GetInteger("SalesSourceId"))
                LoadProperty(_LeadStageProperty, .GetInteger("LeadStageId"))
                LoadProperty(_SalesRepresentativeProperty, .GetInteger("SalesRepresentativeId"))
                ' The descriptive strings are loaded alongside their ids from the same row, so no
                ' further query runs per lead.
                LoadProperty(_CampaignCodeProperty, .GetString("CampaignCode"))
                LoadProperty(_CampaignDescriptionProperty, .GetString("CampaignDescription"))
                LoadProperty(_SalesProcessCodeProperty, .GetString("SalesProcessCode"))
                LoadProperty(_SalesProcessDescriptionProperty, .GetString("SalesProcessDescription"))
                LoadProperty(_LeadStageCodeProperty, .GetString("LeadStageCode"))
                LoadProperty(_LeadStageDescriptionProperty, .GetString("LeadStageDescription"))
                LoadProperty(_SalesRepresentativeCodeProperty, .GetString("SalesRepresentativeCode"))
                LoadProperty(_SalesRepresentativeNameProperty, .GetString("SalesRepresentativeName"))
                ' "OwnerName" goes into SalesOwnerName. If the column is renamed, only this line
                ' has to change, because the property keeps its name.
                LoadProperty(_SalesOwnerNameProperty, .GetString("OwnerName"))
                LoadProperty(_AssignedToNameProperty, .GetString("AssignedToName"))
                LoadProperty(_SalesSourceCodeProperty, .GetString("SalesSourceCode"))
                LoadProperty(_SalesSourceDescriptionProperty, .GetString("SalesSourceDescription"))
                LoadProperty(_TerritoryCodeProperty, .GetString("TerritoryCode"))
                LoadProperty(_TerritoryDescriptionProperty, .GetString("TerritoryDescription"))
                LoadProperty(_IndustryCodeProperty, .GetString("IndustryCode"))
                LoadProperty(_IndustryDescriptionProperty, .GetString("IndustryDescription"))
                ' Name and NumberOfEmployees are read here, after the lookup strings. Since the
                ' reads are by name, moving these lines has no effect on the result.
                LoadProperty(_NameProperty, .GetString("Name"))
                LoadProperty(_NumberOfEmployeesProperty, .GetInteger("NumberOfEmployees"))
                ' The three foreign values are read with GetDecimal, so they keep decimal
                ' precision rather than being read as floating point.
                LoadProperty(_ForeignBudgetValueProperty, .GetDecimal("ForeignBudgetValue"))
                LoadProperty(_ForeignEstimatedValueProperty, .GetDecimal("ForeignEstimatedValue"))
                LoadProperty(_ForeignActualValueProperty, .GetDecimal("ForeignActualValue"))
                ' Probability is the one value whose column has a "Lead" prefix. "LeadProbability"
                ' must be present in the row for the fetch to fill it.
                LoadProperty(_ProbabilityProperty, .GetDecimal("LeadProbability"))

                ' EstimatedCompletion and ClosedOn are read as nullable dates, which lets a lead
                ' that is still open or has no estimate keep an empty value.
                LoadProperty(_EstimatedCompletionProperty, .GetNullableDateTime("EstimatedCompletion"))
                LoadProperty(_ClosedOnProperty, .GetNullableDateTime("ClosedOn"))
                ' CreatedOn is read with the non-nullable GetDateTime, which matches its DateTime
                ' property type.
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                ' HasDocument is the last value loaded, after which the object is fully populated.
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region

    End Class

End Namespace
