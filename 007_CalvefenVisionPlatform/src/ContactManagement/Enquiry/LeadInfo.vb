' Holds one read-only lead record, filled from the current row of an ExtendedSafeDataReader and
' exposed through CSLA-style registered properties. Code in the same assembly calls GetObject with
' a reader already positioned on a row; DataPortal.FetchChild builds the instance and runs
' Child_Fetch, which copies each column into its property with LoadProperty. Each value is then
' available only through a read-only getter, so nothing changes after the fetch. The class also
' implements IEnquiryDetail, so a lead can sit with other enquiry rows: ObjectId maps to Id,
' ObjectType is always Lead, and the transaction members return zero or Nothing.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data

Namespace ContactManagement.Enquiry

    ''' <summary>
    ''' Marked serializable so that the object and its registered values can be serialized, as
    ''' CSLA's data portal does when it moves objects between tiers. NotInheritable, so the
    ''' Protected fields below are reachable only from this class itself.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class LeadInfo
        Inherits CalvefenReadOnlyBase(Of LeadInfo)
        Implements IEnquiryDetail


#Region " Business Methods "

        ''' <summary>
        ''' Each RegisterProperty call links a shared PropertyInfo to the property named in the
        ''' lambda. Values are kept per instance under that key, and the only writer here is
        ''' LoadProperty in Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Overrides the base Id and is filled from the SaleId column, not a column called Id.
        ''' IEnquiryDetail.ObjectId returns the same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Code and Description are plain text from the row. A null column gives whatever
        ''' ExtendedSafeDataReader.GetString returns for null.
        ''' </summary>
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Territory, Industry, Campaign, SalesCategory, SalesProcess, SalesSource, LeadStage,
        ''' OpportunityStage and SalesRepresentative hold the integer keys from the matching Id
        ''' columns. The readable code and description for most of them come from separate columns
        ''' into the text properties further down.
        ''' </summary>
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Territory)
        Public ReadOnly Property Territory As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property

        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Industry)
        Public ReadOnly Property Industry As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property

        Private Shared ReadOnly _CampaignProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Campaign)
        Public ReadOnly Property Campaign As Integer
            Get
                Return GetProperty(_CampaignProperty)
            End Get
        End Property

        ''' <summary>
        ''' SalesCategory has only its id here. The row supplies no code or description column for
        ''' it.
        ''' </summary>
        Private Shared ReadOnly _SalesCategoryProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesCategory)
        Public ReadOnly Property SalesCategory As Integer
            Get
                Return GetProperty(_SalesCategoryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Protected, unlike most neighbours, but used the same way: one shared key per property,
        ''' loaded once in Child_Fetch.
        ''' </summary>
        Protected Shared ReadOnly _SalesProcessProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesProcess)
        Public ReadOnly Property SalesProcess As Integer
            Get
                Return GetProperty(_SalesProcessProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesSourceProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesSource)
        Public ReadOnly Property SalesSource As Integer
            Get
                Return GetProperty(_SalesSourceProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LeadStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LeadStage)
        Public ReadOnly Property LeadStage As Integer
            Get
                Return GetProperty(_LeadStageProperty)
            End Get
        End Property

        Protected Shared ReadOnly _OpportunityStageProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.OpportunityStage)
        Public ReadOnly Property OpportunityStage As Integer
            Get
                Return GetProperty(_OpportunityStageProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)
        Public ReadOnly Property SalesRepresentative As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Name is loaded from the Name column, separate from Code and Description.
        ''' </summary>
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name)
        Public ReadOnly Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Read from the NumberOfEmployees integer column.
        ''' </summary>
        Private Shared ReadOnly _NumberOfEmployeesProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.NumberOfEmployees)
        Public ReadOnly Property NumberOfEmployees As Integer
            Get
                Return GetProperty(_NumberOfEmployeesProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded from the LeadProbability column, so renaming that column in the query must be
        ''' matched in Child_Fetch. The scale of the decimal is not set here.
        ''' </summary>
        Private Shared ReadOnly _ProbabilityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Probability)
        Public ReadOnly Property Probability As Decimal
            Get
                Return GetProperty(_ProbabilityProperty)
            End Get
        End Property

        ''' <summary>
        ''' The text fields from here on repeat related data returned in the same row: code and
        ''' description for campaign, sales process, lead stage, opportunity stage, sales source,
        ''' territory and industry. They let a list show readable values without a second lookup per
        ''' id.
        ''' </summary>
        Private Shared ReadOnly _CampaignCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignCode)
        Public ReadOnly Property CampaignCode As String
            Get
                Return GetProperty(_CampaignCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CampaignDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CampaignDescription)
        Public ReadOnly Property CampaignDescription As String
            Get
                Return GetProperty(_CampaignDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesProcessCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesProcessCode)
        Public ReadOnly Property SalesProcessCode As String
            Get
                Return GetProperty(_SalesProcessCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesProcessDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesProcessDescription)
        Public ReadOnly Property SalesProcessDescription As String
            Get
                Return GetProperty(_SalesProcessDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _LeadStageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LeadStageCode)
        Public ReadOnly Property LeadStageCode As String
            Get
                Return GetProperty(_LeadStageCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _LeadStageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LeadStageDescription)
        Public ReadOnly Property LeadStageDescription As String
            Get
                Return GetProperty(_LeadStageDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _OpportunityStageCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OpportunityStageCode)
        Public ReadOnly Property OpportunityStageCode As String
            Get
                Return GetProperty(_OpportunityStageCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _OpportunityStageDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.OpportunityStageDescription)
        Public ReadOnly Property OpportunityStageDescription As String
            Get
                Return GetProperty(_OpportunityStageDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' SalesRepresentativeCode and SalesRepresentativeName go with the integer
        ''' SalesRepresentative id loaded earlier in the same fetch.
        ''' </summary>
        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)
        Public ReadOnly Property SalesRepresentativeCode As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)
        Public ReadOnly Property SalesRepresentativeName As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' The property is SalesOwnerName, but Child_Fetch fills it from the OwnerName column, so
        ''' searching the query for SalesOwnerName finds nothing.
        ''' </summary>
        Private Shared ReadOnly _SalesOwnerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesOwnerName)
        Public ReadOnly Property SalesOwnerName As String
            Get
                Return GetProperty(_SalesOwnerNameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the AssignedToName column. No matching id field exists in this class.
        ''' </summary>
        Private Shared ReadOnly _AssignedToNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssignedToName)
        Public ReadOnly Property AssignedToName As String
            Get
                Return GetProperty(_AssignedToNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesSourceCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesSourceCode)
        Public ReadOnly Property SalesSourceCode As String
            Get
                Return GetProperty(_SalesSourceCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _SalesSourceDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SalesSourceDescription)
        Public ReadOnly Property SalesSourceDescription As String
            Get
                Return GetProperty(_SalesSourceDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TerritoryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryCode)
        Public ReadOnly Property TerritoryCode As String
            Get
                Return GetProperty(_TerritoryCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _TerritoryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TerritoryDescription)
        Public ReadOnly Property TerritoryDescription As String
            Get
                Return GetProperty(_TerritoryDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _IndustryCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustryCode)
        Public ReadOnly Property IndustryCode As String
            Get
                Return GetProperty(_IndustryCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _IndustryDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.IndustryDescription)
        Public ReadOnly Property IndustryDescription As String
            Get
                Return GetProperty(_IndustryDescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' The three Foreign values are decimals read straight from the row. No conversion or
        ''' rounding happens here, so any currency handling lies with whatever produced the query.
        ''' </summary>
        Private Shared ReadOnly _ForeignBudgetValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignBudgetValue)
        Public ReadOnly Property ForeignBudgetValue As Decimal
            Get
                Return GetProperty(_ForeignBudgetValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForeignEstimatedValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignEstimatedValue)
        Public ReadOnly Property ForeignEstimatedValue As Decimal
            Get
                Return GetProperty(_ForeignEstimatedValueProperty)
            End Get
        End Property

        Private Shared ReadOnly _ForeignActualValueProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ForeignActualValue)
        Public ReadOnly Property ForeignActualValue As Decimal
            Get
                Return GetProperty(_ForeignActualValueProperty)
            End Get
        End Property

        ''' <summary>
        ''' The lifecycle dates are Nullable(Of DateTime) and are loaded with GetNullableDateTime. A
        ''' lead with no estimated completion, close, conversion, win or loss has HasValue False,
        ''' not a placeholder date.
        ''' </summary>
        Protected Shared ReadOnly _EstimatedCompletionProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.EstimatedCompletion)
        Public ReadOnly Property EstimatedCompletion As Nullable(Of DateTime)
            Get
                Return GetProperty(_EstimatedCompletionProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ClosedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ClosedOn)
        Public ReadOnly Property ClosedOn As Nullable(Of DateTime)
            Get
                Return GetProperty(_ClosedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ConvertedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ConvertedOn)
        Public ReadOnly Property ConvertedOn As Nullable(Of DateTime)
            Get
                Return GetProperty(_ConvertedOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _WonOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.WonOn)
        Public ReadOnly Property WonOn As Nullable(Of DateTime)
            Get
                Return GetProperty(_WonOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _LostOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.LostOn)
        Public ReadOnly Property LostOn As Nullable(Of DateTime)
            Get
                Return GetProperty(_LostOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' CreatedOn is not nullable and is read with GetDateTime, so the query is expected to
        ''' supply it for every row.
        ''' </summary>
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)
        Public ReadOnly Property CreatedOn As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property

        ''' <summary>
        ''' A flag read from the HasDocument column. This class does not load or count any
        ''' documents.
        ''' </summary>
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)
        Public ReadOnly Property HasDocument As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property


#End Region

#Region " Authorisation Rules "


#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Private, so callers cannot write New LeadInfo. Instances come only through GetObject,
        ''' because the data portal can still create the object through reflection.
        ''' </summary>
        Private Sub New()
            ' Prevent direct creation.
        End Sub

        ''' <summary>
        ''' Friend limits this factory to the same assembly, usually a collection walking a reader.
        ''' It reads from the row the caller has already moved to and does not call Read, so the
        ''' caller owns the loop and the reader's lifetime. For example, a list that calls dr.Read
        ''' three times and GetObject after each gets three separate LeadInfo objects.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As LeadInfo
            ' FetchChild runs locally as a child operation: it creates the object, calls
            ' Child_Fetch with the same reader, and returns the loaded instance.
            Return DataPortal.FetchChild(Of LeadInfo)(dr)
        End Function

#End Region

#Region " Data Access - Fetch "

        ''' <summary>
        ''' Called by the data portal during FetchChild. Every column named below must exist in the
        ''' result set with a compatible type, because each property is loaded unconditionally from
        ''' its named column. The order of the calls has no effect on the result, since each writes
        ''' a separate property.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The primary key column is SaleId, which becomes Id and therefore
            ' IEnquiryDetail.ObjectId.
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
            ' Each pair loads the code and description belonging to one of the ids above, e.g.
            ' CampaignId with CampaignCode and CampaignDescription.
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
            ' The column name differs from the property name: OwnerName feeds SalesOwnerName.
            LoadProperty(_SalesOwnerNameProperty, edr.GetString("OwnerName"))
            LoadProperty(_AssignedToNameProperty, edr.GetString("AssignedToName"))
            LoadProperty(_SalesSourceCodeProperty, edr.GetString("SalesSourceCode"))
            LoadProperty(_SalesSourceDescriptionProperty, edr.GetString("SalesSourceDescription"))
            LoadProperty(_TerritoryCodeProperty, edr.GetString("TerritoryCode"))
            LoadProperty(_TerritoryDescriptionProperty, edr.GetString("TerritoryDescription"))
            LoadProperty(_IndustryCodeProperty, edr.GetString("IndustryCode"))
            LoadProperty(_IndustryDescriptionProperty, edr.GetString("IndustryDescription"))
            ' Name and NumberOfEmployees are read at this point, after the related text fields,
            ' with no bearing on the result.
            LoadProperty(_NameProperty, edr.GetString("Name"))
            LoadProperty(_NumberOfEmployeesProperty, edr.GetInteger("NumberOfEmployees"))
            LoadProperty(_ForeignBudgetValueProperty, edr.GetDecimal("ForeignBudgetValue"))
            LoadProperty(_ForeignEstimatedValueProperty, edr.GetDecimal("ForeignEstimatedValue"))
            LoadProperty(_ForeignActualValueProperty, edr.GetDecimal("ForeignActualValue"))
            ' The column is LeadProbability, while the property is just Probability.
            LoadProperty(_ProbabilityProperty, edr.GetDecimal("LeadProbability"))
            ' GetNullableDateTime is used for these five dates so that a database null is kept as
            ' an empty Nullable.
            LoadProperty(_EstimatedCompletionProperty, edr.GetNullableDateTime("EstimatedCompletion"))
            LoadProperty(_ClosedOnProperty, edr.GetNullableDateTime("ClosedOn"))
            LoadProperty(_ConvertedOnProperty, edr.GetNullableDateTime("ConvertedOn"))
            LoadProperty(_WonOnProperty, edr.GetNullableDateTime("WonOn"))
            LoadProperty(_LostOnProperty, edr.GetNullableDateTime("LostOn"))
            ' GetDateTime, not the nullable variant, because CreatedOn is declared as a plain
            ' DateTime.
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

#End Region

#Region " Interface Implementation "

        ''' <summary>
        ''' The IEnquiryDetail members are Private and implemented explicitly, so they are reachable
        ''' only through an IEnquiryDetail reference and do not clutter the class's own interface. A
        ''' lead has no transaction lines, so LineNumber is a fixed 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from a TransactionType? getter yields an empty nullable, so callers
        ''' testing HasValue see False for a lead.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A lead carries no transaction id, so 0 is returned for every instance.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' No alternate transaction applies to a lead, so this is an empty nullable, the same as
        ''' TransactionType.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Fixed at 0, matching TransactionId.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Code that handles mixed enquiry rows can find the lead through this pair: ObjectId is
        ''' the SaleId loaded as Id, and ObjectType is Lead.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property

        ''' <summary>
        ''' A constant, so every LeadInfo reports ObjectType.Lead whatever data was fetched.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return ObjectType.Lead
            End Get
        End Property

        ''' <summary>
        ''' A lead has no audit number here, so AuditNo returns Nothing, a null string reference.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Return Nothing from an Integer property gives the default value in VB, so callers
        ''' receive 0, not a null.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region

    End Class

End Namespace
