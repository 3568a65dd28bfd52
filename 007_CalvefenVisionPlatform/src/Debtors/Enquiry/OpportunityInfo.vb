' Represents one sales opportunity row as a read-only enquiry detail built on the CSLA read-only
' base. A caller holding an ExtendedSafeDataReader positioned on a row calls GetObject, which
' hands the reader to the data portal. The portal builds the object through the private
' constructor and runs Child_Fetch, which copies each column into a registered property with
' LoadProperty. Once loaded, the values cannot change through the class's own surface, because
' every property exposes only a getter. The class also meets the IEnquiryDetail contract so it can
' appear among other enquiry rows, reporting itself as an Opportunity keyed by its Id and leaving
' the transaction-specific members empty.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Debtors.Enquiry
    ''' <summary>
    ''' Marked serializable so the data portal can carry the fetched object across a process or
    ''' network boundary, which means every value loaded into its properties must itself be
    ''' serializable.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class OpportunityInfo
        Inherits CalvefenReadOnlyBase(Of OpportunityInfo)
        Implements IEnquiryDetail

#Region " Business Methods "

#Region " Properties "

#Region " Assigned "

        ''' <summary>
        ''' Overrides the base Id so identity comes from the registered property; Child_Fetch fills
        ''' it from the SaleId column rather than one named Id, and the interface's ObjectId returns
        ''' this same value.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' CSLA takes the property name from this lambda, so it must name the public property it
        ''' backs. The same pattern applies to every registration below.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Code)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Description)


        ''' <summary>
        ''' Territory, Industry, Campaign, SalesCategory, SalesProcess, SalesSource, LeadStage,
        ''' OpportunityStage and SalesRepresentative hold integer keys read from the matching ...Id
        ''' columns; all but SalesCategory also have readable Code and Description (or Name) text
        ''' further down, loaded from the same row.
        ''' </summary>
        Public ReadOnly Property Territory() As Integer
            Get
                Return GetProperty(_TerritoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _TerritoryProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Territory)

        Public ReadOnly Property Industry() As Integer
            Get
                Return GetProperty(_IndustryProperty)
            End Get
        End Property
        Private Shared ReadOnly _IndustryProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Industry)

        Public ReadOnly Property Campaign() As Integer
            Get
                Return GetProperty(_CampaignProperty)
            End Get
        End Property
        Private Shared ReadOnly _CampaignProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.Campaign)

        Public ReadOnly Property SalesCategory() As Integer
            Get
                Return GetProperty(_SalesCategoryProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesCategoryProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.SalesCategory)

        Public ReadOnly Property SalesProcess() As Integer
            Get
                Return GetProperty(_SalesProcessProperty)
            End Get
        End Property
        Protected Shared ReadOnly _SalesProcessProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.SalesProcess)

        Public ReadOnly Property SalesSource() As Integer
            Get
                Return GetProperty(_SalesSourceProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesSourceProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.SalesSource)


        Public ReadOnly Property LeadStage() As Integer
            Get
                Return GetProperty(_LeadStageProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LeadStageProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.LeadStage)

        Public ReadOnly Property OpportunityStage() As Integer
            Get
                Return GetProperty(_OpportunityStageProperty)
            End Get
        End Property
        Protected Shared ReadOnly _OpportunityStageProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.OpportunityStage)

        Public ReadOnly Property SalesRepresentative() As Integer
            Get
                Return GetProperty(_SalesRepresentativeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepresentativeProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.SalesRepresentative)

        ''' <summary>
        ''' Name is a separate column from Description and Code, so the three strings can differ
        ''' freely; Child_Fetch loads Name and NumberOfEmployees together after all the lookup
        ''' texts.
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property
        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.Name)

        Public ReadOnly Property NumberOfEmployees() As Integer
            Get
                Return GetProperty(_NumberOfEmployeesProperty)
            End Get
        End Property
        Private Shared ReadOnly _NumberOfEmployeesProperty As PropertyInfo(Of Integer) = _
        RegisterProperty(Of Integer)(Function(c) c.NumberOfEmployees)

        Public ReadOnly Property Probability() As Decimal
            Get
                Return GetProperty(_ProbabilityProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProbabilityProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.Probability)

        ''' <summary>
        ''' From here on, each Code and Description pair is text carried on the same row as the
        ''' integer key above it; nothing in this class checks that the text and the key agree, so
        ''' the query feeding the reader has to join them consistently.
        ''' </summary>
        Public ReadOnly Property CampaignCode() As String
            Get
                Return GetProperty(_CampaignCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _CampaignCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.CampaignCode)

        Public ReadOnly Property CampaignDescription() As String
            Get
                Return GetProperty(_CampaignDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _CampaignDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.CampaignDescription)

        Public ReadOnly Property SalesProcessCode() As String
            Get
                Return GetProperty(_SalesProcessCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesProcessCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesProcessCode)

        Public ReadOnly Property SalesProcessDescription() As String
            Get
                Return GetProperty(_SalesProcessDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesProcessDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesProcessDescription)

        Public ReadOnly Property LeadStageCode() As String
            Get
                Return GetProperty(_LeadStageCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _LeadStageCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.LeadStageCode)

        Public ReadOnly Property LeadStageDescription() As String
            Get
                Return GetProperty(_LeadStageDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _LeadStageDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.LeadStageDescription)

        Public ReadOnly Property OpportunityStageCode() As String
            Get
                Return GetProperty(_OpportunityStageCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _OpportunityStageCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.OpportunityStageCode)

        Public ReadOnly Property OpportunityStageDescription() As String
            Get
                Return GetProperty(_OpportunityStageDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _OpportunityStageDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.OpportunityStageDescription)

        Public ReadOnly Property SalesRepresentativeCode() As String
            Get
                Return GetProperty(_SalesRepresentativeCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepresentativeCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesRepresentativeCode)

        Public ReadOnly Property SalesRepresentativeName() As String
            Get
                Return GetProperty(_SalesRepresentativeNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesRepresentativeNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesRepresentativeName)

        ''' <summary>
        ''' The property name does not match its source column, which is OwnerName; searching the
        ''' result set for a SalesOwnerName column will find nothing, and the link exists only in
        ''' Child_Fetch.
        ''' </summary>
        Public ReadOnly Property SalesOwnerName() As String
            Get
                Return GetProperty(_SalesOwnerNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesOwnerNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesOwnerName)

        Public ReadOnly Property AssignedToName() As String
            Get
                Return GetProperty(_AssignedToNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _AssignedToNameProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.AssignedToName)

        Public ReadOnly Property SalesSourceCode() As String
            Get
                Return GetProperty(_SalesSourceCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesSourceCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesSourceCode)

        Public ReadOnly Property SalesSourceDescription() As String
            Get
                Return GetProperty(_SalesSourceDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalesSourceDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.SalesSourceDescription)

        Public ReadOnly Property TerritoryCode() As String
            Get
                Return GetProperty(_TerritoryCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TerritoryCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.TerritoryCode)

        Public ReadOnly Property TerritoryDescription() As String
            Get
                Return GetProperty(_TerritoryDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _TerritoryDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.TerritoryDescription)

        Public ReadOnly Property IndustryCode() As String
            Get
                Return GetProperty(_IndustryCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _IndustryCodeProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.IndustryCode)

        Public ReadOnly Property IndustryDescription() As String
            Get
                Return GetProperty(_IndustryDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _IndustryDescriptionProperty As PropertyInfo(Of String) = _
        RegisterProperty(Of String)(Function(c) c.IndustryDescription)

        ''' <summary>
        ''' The three Foreign amounts are stored exactly as the reader returns them, with no
        ''' conversion; this object holds no currency or exchange rate, so they cannot be turned
        ''' into another currency from what it carries alone.
        ''' </summary>
        Public ReadOnly Property ForeignBudgetValue() As Decimal
            Get
                Return GetProperty(_ForeignBudgetValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForeignBudgetValueProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.ForeignBudgetValue)

        Public ReadOnly Property ForeignEstimatedValue() As Decimal
            Get
                Return GetProperty(_ForeignEstimatedValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForeignEstimatedValueProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.ForeignEstimatedValue)

        Public ReadOnly Property ForeignActualValue() As Decimal
            Get
                Return GetProperty(_ForeignActualValueProperty)
            End Get
        End Property
        Private Shared ReadOnly _ForeignActualValueProperty As PropertyInfo(Of Decimal) = _
        RegisterProperty(Of Decimal)(Function(c) c.ForeignActualValue)


        ''' <summary>
        ''' EstimatedCompletion and the four milestone dates below it are nullable, so an
        ''' opportunity that has not reached a stage can report Nothing; callers must check HasValue
        ''' before reading Value, or an unset date will throw.
        ''' </summary>
        Public ReadOnly Property EstimatedCompletion() As Nullable(Of DateTime)
            Get
                Return GetProperty(_EstimatedCompletionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _EstimatedCompletionProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
        RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.EstimatedCompletion)

        Public ReadOnly Property ClosedOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_ClosedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ClosedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
        RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ClosedOn)

        Public ReadOnly Property ConvertedOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_ConvertedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _ConvertedOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
        RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.ConvertedOn)

        Public ReadOnly Property WonOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_WonOnProperty)
            End Get
        End Property

        Protected Shared ReadOnly _WonOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
        RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.WonOn)

        Public ReadOnly Property LostOn() As Nullable(Of DateTime)
            Get
                Return GetProperty(_LostOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _LostOnProperty As PropertyInfo(Of Nullable(Of DateTime)) = _
        RegisterProperty(Of Nullable(Of DateTime))(Function(c) c.LostOn)

        ''' <summary>
        ''' Unlike the milestone dates, CreatedOn is a plain DateTime, so it can never report
        ''' Nothing and every fetched row is expected to carry a creation date.
        ''' </summary>
        Public ReadOnly Property CreatedOn() As DateTime
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Protected Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of DateTime) = _
        RegisterProperty(Of DateTime)(Function(c) c.CreatedOn)

        ''' <summary>
        ''' A flag copied straight from the HasDocument column; this class neither loads nor
        ''' references any document itself.
        ''' </summary>
        Public ReadOnly Property HasDocument() As Boolean
            Get
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = _
        RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

#End Region


#End Region

#End Region

#Region " Methods "


        ''' <summary>
        ''' Private so that instances come only through the data portal in GetObject, which can call
        ''' a non-public parameterless constructor; code outside the class therefore cannot create
        ''' an empty, unfetched object.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Reads only the reader's current row: neither this method nor Child_Fetch calls Read or
        ''' moves the reader, so a caller looping over a result set must advance the reader itself
        ''' and call this once per row. FetchChild takes the child fetch path, so the portal passes
        ''' this same reader on to Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As OpportunityInfo
            Return DataPortal.FetchChild(Of OpportunityInfo)(dr)
        End Function

        ''' <summary>
        ''' Invoked by the data portal, matched on its ExtendedSafeDataReader parameter, not called
        ''' directly. LoadProperty stores each value without authorization or rule checks, and is
        ''' the only way to fill these properties since none has a setter. Each call reads its
        ''' column by name, so their order does not matter, but every column named here must be
        ''' present in the result set.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            ' The key comes from SaleId; for a row with SaleId 42, Id becomes 42 and so does the
            ' interface's ObjectId.
            LoadProperty(_IdProperty, edr.GetInteger("SaleId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_TerritoryProperty, edr.GetInteger("TerritoryId"))
            LoadProperty(_IndustryProperty, edr.GetInteger("IndustryId"))
            LoadProperty(_CampaignProperty, edr.GetInteger("CampaignId"))
            LoadProperty(_SalesCategoryProperty, edr.GetInteger("SalesCategoryId"))
            LoadProperty(_SalesProcessProperty, edr.GetInteger("SalesProcessId"))
            LoadProperty(_SalesSourceProperty, edr.GetInteger("SalesSourceId"))
            LoadProperty(_LeadStageProperty, edr.GetInteger("LeadStageId"))
            LoadProperty(_OpportunityStageProperty, edr.GetInteger("OpportunityStageId"))
            LoadProperty(_SalesRepresentativeProperty, edr.GetInteger("SalesRepresentativeId"))
            ' The campaign texts load right after the keys; the remaining lookup codes and
            ' descriptions follow in the next block, each paired with the key loaded above.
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
            ' OwnerName is the one lookup column whose name differs from its property, so renaming
            ' either side must be done here as well.
            LoadProperty(_SalesOwnerNameProperty, edr.GetString("OwnerName"))
            LoadProperty(_AssignedToNameProperty, edr.GetString("AssignedToName"))
            LoadProperty(_SalesSourceCodeProperty, edr.GetString("SalesSourceCode"))
            LoadProperty(_SalesSourceDescriptionProperty, edr.GetString("SalesSourceDescription"))
            LoadProperty(_TerritoryCodeProperty, edr.GetString("TerritoryCode"))
            LoadProperty(_TerritoryDescriptionProperty, edr.GetString("TerritoryDescription"))
            LoadProperty(_IndustryCodeProperty, edr.GetString("IndustryCode"))
            LoadProperty(_IndustryDescriptionProperty, edr.GetString("IndustryDescription"))

            LoadProperty(_NameProperty, edr.GetString("Name"))
            LoadProperty(_NumberOfEmployeesProperty, edr.GetInteger("NumberOfEmployees"))

            ' Budget, estimated and actual amounts are read as Decimal and stored unchanged, with
            ' no rounding or sign check applied.
            LoadProperty(_ForeignBudgetValueProperty, edr.GetDecimal("ForeignBudgetValue"))
            LoadProperty(_ForeignEstimatedValueProperty, edr.GetDecimal("ForeignEstimatedValue"))
            LoadProperty(_ForeignActualValueProperty, edr.GetDecimal("ForeignActualValue"))
            ' Probability is read from OpportunityProbability, not from a column called
            ' Probability, so the query must supply that exact name. No scaling or range check
            ' happens here: a stored 0.75 and a stored 75 would both pass through unchanged, and
            ' the two would mean different things to a caller.
            LoadProperty(_ProbabilityProperty, edr.GetDecimal("OpportunityProbability"))

            ' These five reads use GetNullableDateTime to match their Nullable(Of DateTime)
            ' properties, while CreatedOn below uses GetDateTime because its property cannot hold
            ' Nothing.
            LoadProperty(_EstimatedCompletionProperty, edr.GetNullableDateTime("EstimatedCompletion"))
            LoadProperty(_ClosedOnProperty, edr.GetNullableDateTime("ClosedOn"))
            LoadProperty(_ConvertedOnProperty, edr.GetNullableDateTime("ConvertedOn"))
            LoadProperty(_WonOnProperty, edr.GetNullableDateTime("WonOn"))
            LoadProperty(_LostOnProperty, edr.GetNullableDateTime("LostOn"))
            LoadProperty(_CreatedOnProperty, edr.GetDateTime("CreatedOn"))
            LoadProperty(_HasDocumentProperty, edr.GetBoolean("HasDocument"))

        End Sub

#Region " IEnquiryDetail Interface "

        ''' <summary>
        ''' Opportunities have no line position, so LineNumber is always 0. The interface members in
        ''' this region are Private but remain reachable through an IEnquiryDetail reference, which
        ''' keeps them off the class's own public surface.
        ''' </summary>
        Private ReadOnly Property LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' Nothing here gives a null TransactionType?, so code working through IEnquiryDetail can
        ''' tell this row is not a transaction by checking HasValue.
        ''' </summary>
        Private ReadOnly Property TransactionType As TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing from an Integer property yields 0, not null, so consumers see
        ''' TransactionId as 0 and cannot tell it apart from a real id of 0 through this member
        ''' alone.
        ''' </summary>
        Private ReadOnly Property TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' As with TransactionType, this nullable enum comes back with no value, because an
        ''' opportunity has no alternate transaction.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Like TransactionId, Nothing becomes the Integer default, so AlternateTransactionId
        ''' always reads as 0.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' ObjectId and ObjectType together are what identify this row through the interface: for
        ''' SaleId 42, a consumer sees ObjectType Opportunity and ObjectId 42.
        ''' </summary>
        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Id
            End Get
        End Property

        Private ReadOnly Property ObjectType As ObjectType Implements IEnquiryDetail.ObjectType
            Get
                ' Qualified through Enumerations because inside this property the bare name
                ' ObjectType would refer to the property itself, which shares the enum's name.
                Return Enumerations.ObjectType.Opportunity
            End Get
        End Property


        Private ReadOnly Property AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                ' AuditNo is a String, so Nothing here is a null reference rather than an empty
                ' string; callers that concatenate or measure it need to allow for that.
                Return Nothing
            End Get
        End Property


        Private ReadOnly Property SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                ' As with the other Integer members, Nothing becomes 0, so SourceOrderId and
                ' SourceOrderLineId both report 0 for every opportunity.
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return Nothing
            End Get
        End Property

#End Region


#End Region

    End Class

End Namespace
