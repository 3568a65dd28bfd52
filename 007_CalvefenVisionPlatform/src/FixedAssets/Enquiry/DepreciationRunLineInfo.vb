' Holds one read-only line of a depreciation run for enquiry screens, filled from a single data
' reader row and exposed through its public properties and through two viewer interfaces. A list
' loader steps through the reader and calls GetObject once per row. GetObject hands the reader to
' the data portal, which builds the object with the protected constructor and runs Child_Fetch to
' copy the columns into the auto-property backing fields. The transaction type is fixed rather
' than read, and Units is only filled for one depreciation method code.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace FixedAssets.Enquiry

    ''' <summary>
    ''' Enquiry class representing details of a single depreciation line
    ''' included in a Depreciation Run.
    ''' </summary>
    <Serializable()>
    Public Class DepreciationRunLineInfo
        Inherits CalvefenReadOnlyBase(Of DepreciationRunLineInfo)
        Implements ITransactionLineViewerInfo, IEnquiryDetail

#Region " Business Properties "


        ''' <summary>
        ''' Filled from the DepreciationRunLineId column, so the viewer's transaction line id is the
        ''' run line's own key.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer Implements ITransactionLineViewerInfo.TransactionLineId

        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId

        ''' <summary>
        ''' Never read from the data: Child_Fetch always sets it to DepreciationRun, so every line
        ''' reports the same type.
        ''' </summary>
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType

        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Derived on each call from the enum member's name, passed through the
                ' ToFriendlyName string extension, so it always follows TransactionType and keeps
                ' no stored copy.
                Return TransactionType.ToString.ToFriendlyName()
            End Get
        End Property

        Public ReadOnly Property LineNumber() As Integer
        Public ReadOnly Property TransactionNumber() As String
        Public ReadOnly Property StartDate() As Date
        Public ReadOnly Property TransactionDate() As Date
        Public ReadOnly Property Description() As String
        Public ReadOnly Property Amount() As Decimal
        Public ReadOnly Property AmountPerUnit() As Decimal
        ''' <summary>
        ''' Nullable because Child_Fetch only loads it when the method code is UOP; for any other
        ''' code it stays Nothing rather than zero.
        ''' </summary>
        Public ReadOnly Property Units() As Nullable(Of Decimal)
        Public ReadOnly Property DepreciationPercentage() As Decimal
        Public ReadOnly Property ProjectId() As Integer
        Public ReadOnly Property ProjectCode() As String
        Public ReadOnly Property ProjectDescription() As String
        Public ReadOnly Property AnalysisCodeId() As Integer
        Public ReadOnly Property AnalysisCode() As String
        Public ReadOnly Property AnalysisDescription() As String
        Public ReadOnly Property DepreciationBookId() As Integer
        Public ReadOnly Property DepreciationBookCode() As String
        Public ReadOnly Property DepreciationBookDescription() As String
        Public ReadOnly Property DepreciationMethodId() As Integer
        Public ReadOnly Property DepreciationMethodCode() As String
        Public ReadOnly Property AuditNo() As String
        Public ReadOnly Property DepreciationFrequency As Enumerations.DepreciationFrequency
        Public ReadOnly Property Notes As String
        Public ReadOnly Property DepreciationMethodDescription As String

#End Region

#Region " Audit Properties "

        Public ReadOnly Property CreatedBy As String
        Public ReadOnly Property CreatedOn As DateTime
        Public ReadOnly Property LastModifiedBy As String
        Public ReadOnly Property LastModifiedOn As DateTime
        Public ReadOnly Property HasDocument As Boolean

#End Region

#Region " Explicit Interface Implementations "

        ''' <summary>
        ''' These private members satisfy IEnquiryDetail under the interface's names without adding
        ''' public duplicates; this one, TransactionType1, TransactionId1 and AuditNo1 return the
        ''' same values as the matching public properties.
        ''' </summary>
        Private ReadOnly Property LineNumber1 As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' The non-nullable TransactionType widens to a nullable value here, so enquiry consumers
        ''' always get a value from this class.
        ''' </summary>
        Private ReadOnly Property TransactionType1 As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property TransactionId1 As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' A run line has no alternate transaction, so the nullable type comes back with no value.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Nothing converts to 0 for an Integer, so this member and the other Integer members below
        ''' that return Nothing report 0, not a missing value.
        ''' </summary>
        Private ReadOnly Property AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Lines are not tied to another object, so the type is None, alongside an ObjectId of 0.
        ''' </summary>
        Private ReadOnly Property ObjectType As Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Enumerations.ObjectType.None
            End Get
        End Property

        Private ReadOnly Property AuditNo1 As String Implements IEnquiryDetail.AuditNo
            Get
                Return Me.AuditNo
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

#Region " Factory Methods "

        ''' <summary>
        ''' Factory method. Loads a <see cref="DepreciationRunLineInfo">DepreciationRunLineInfo</see> object
        ''' from domain data.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As DepreciationRunLineInfo
            ' The reader must already be positioned on a row; the list's loop calls Read before
            ' each call, and Child_Fetch reads only that current row.
            Return DataPortal.FetchChild(Of DepreciationRunLineInfo)(edr)
        End Function

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Protected so that callers go through GetObject; the data portal still needs this
        ''' parameterless constructor to create the instance.
        ''' </summary>
        Protected Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Writes straight to the backing fields of the read-only auto-properties, which only code
        ''' inside the class can assign; each column name used here must exist in the reader's
        ''' result set.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                Me._Id = .GetInteger("DepreciationRunLineId")
                ' Set as a constant rather than read from a column, because every row handled here
                ' is a depreciation run line.
                Me._TransactionType = Enumerations.TransactionType.DepreciationRun
                Me._LineNumber = .GetInteger("LineNo")
                Me._TransactionNumber = .GetString("DepreciationRunNumber")
                Me._StartDate = .GetDateTime("StartDate")
                Me._TransactionDate = .GetDateTime("TransactionDate")
                Me._Description = .GetString("Description")
                Me._Amount = .GetDecimal("Amount")
                Me._AmountPerUnit = .GetDecimal("AmountPerUnit")
                Me._DepreciationPercentage = .GetDecimal("DepreciationPercentage")
                Me._ProjectId = .GetInteger("ProjectId")
                Me._ProjectCode = .GetString("ProjectCode")
                Me._ProjectDescription = .GetString("ProjectDescription")
                Me._AnalysisCodeId = .GetInteger("AnalysisCodeId")
                Me._AnalysisCode = .GetString("AnalysisCode")
                Me._AnalysisDescription = .GetString("AnalysisDescription")
                Me._DepreciationMethodId = .GetInteger("DepreciationMethodId")
                Me._DepreciationMethodCode = .GetString("DepreciationMethodCode")
                Me._DepreciationMethodDescription = .GetString("DepreciationMethodDescription")
                ' The enum is built from the DepreciationFrequencyId column, so that column's
                ' values must map to DepreciationFrequency members.
                Me._DepreciationFrequency = .GetEnum(Of Enumerations.DepreciationFrequency)("DepreciationFrequencyId")
                Me._Notes = .GetString("Notes")
                ' For example, a row with method code UOP and Units 120 gives Units = 120, while a
                ' row with any other code leaves Units as Nothing, because the column is then
                ' never read.
                If Me._DepreciationMethodCode = "UOP" Then
                    Me._Units = .GetDecimal("Units")
                End If
                ' The parent run's key, which links this line to its run through TransactionId on
                ' both interfaces.
                Me._TransactionId = .GetInteger("DepreciationRunId")
                Me._DepreciationBookId = .GetInteger("DepreciationBookId")
                Me._DepreciationBookCode = .GetString("DepreciationBookCode")
                Me._DepreciationBookDescription = .GetString("DepreciationBookDescription")
                Me._AuditNo = .GetString("AuditNo")
                Me._CreatedBy = .GetString("CreatedBy")
                Me._CreatedOn = .GetDateTime("CreatedOn")
                Me._LastModifiedBy = .GetString("LastModifiedBy")
                Me._LastModifiedOn = .GetDateTime("LastModifiedOn")
                ' Only the flag comes from the row; nothing here loads the document itself.
                Me._HasDocument = .GetBoolean("HasDocument")
            End With
        End Sub

#End Region

    End Class

End Namespace
