' Holds one read-only line of a saved account transaction, filled from a single row of a data
' reader while the list class walks the stored-procedure results. GetObject hands the reader to
' the data portal, which calls Child_Fetch to copy each column into a registered property. The
' object is exposed as a transaction line viewer item and, through private explicit members, as an
' enquiry detail. On the enquiry side, the fields this line has no source for are answered with
' fixed empty values.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports Calvefen.Vision.Platform.Custom.Attributes
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Common.Enquiry
Imports Calvefen.Vision.Platform.Extensions

Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' The account transaction saved line
    ''' </summary>
    <Serializable>
    Public NotInheritable Class AccountSavedTransactionLineInfo : Inherits CalvefenReadOnlyBase(Of AccountSavedTransactionLineInfo) : Implements ITransactionLineViewerInfo, IEnquiryDetail


#Region " Business Properties "
        ''' <summary>
        ''' Overrides the base Id and also serves as the viewer's TransactionLineId; Child_Fetch
        ''' fills it from the LineId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer Implements ITransactionLineViewerInfo.TransactionLineId
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each Shared PropertyInfo registers its field once per type; getters read through it with
        ''' GetProperty and Child_Fetch writes through it with LoadProperty, so a registered field
        ''' that is never loaded returns its type's default.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' The header transaction Id
        ''' </summary>
        Public ReadOnly Property TransactionId As Integer Implements ITransactionLineViewerInfo.TransactionId
            Get
                ' Id of the header transaction the line belongs to, loaded from the TransactionId
                ' column and also returned as ITransactionLineViewerInfo.TransactionId and
                ' IEnquiryDetail.TransactionId.
                Return GetProperty(_TransactionIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionId)

        ''' <summary>
        ''' The TransactionType
        ''' </summary>
        Public ReadOnly Property TransactionType As Enumerations.TransactionType Implements ITransactionLineViewerInfo.TransactionType
            Get
                ' Converted from the numeric TransactionTypeId column by GetEnum;
                ' TransactionTypeName and the enquiry-detail TransactionType are both derived from
                ' this value.
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)

        ''' <summary>
        ''' The transaction number
        ''' </summary>
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)

        ''' <summary>
        ''' The Transaction Date
        ''' </summary>
        Public ReadOnly Property TransactionDate As Date
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.TransactionDate)

        ''' <summary>
        ''' The Quantity
        ''' </summary>
        Public ReadOnly Property Quantity As Decimal?
            Get
                ' Nullable and loaded with GetNullableDecimal, so callers must allow for a line
                ' that has no quantity.
                Return GetProperty(_QuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Quantity)

        ''' <summary>
        ''' The Amount
        ''' </summary>
        Public ReadOnly Property Amount As Decimal
            Get
                ' One Amount value per line, whereas JournalLineInfo keeps Debit and Credit apart;
                ' loaded from the Amount column.
                Return GetProperty(_AmountProperty)
            End Get
        End Property
        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)

        ''' <summary>
        ''' The Object type identifier
        ''' </summary>
        Public ReadOnly Property ObjectType As Core.Enumerations.ObjectType
            Get
                ' The backing field is named _ObjectTypeIdProperty and is filled from the
                ' ObjectTypeId column; the same value feeds ObjectTypeName and
                ' IEnquiryDetail.ObjectType.
                Return GetProperty(_ObjectTypeIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectTypeIdProperty As PropertyInfo(Of Core.Enumerations.ObjectType) = RegisterProperty(Of Core.Enumerations.ObjectType)(Function(c) c.ObjectType)

        ''' <summary>
        ''' The Type
        ''' </summary>
        Public ReadOnly Property ObjectTypeName As String
            Get
                ' Computed on every read rather than stored: the enum member's name goes through
                ' ToFriendlyName, so renaming an ObjectType member changes the displayed text.
                Return Me.ObjectType.ToString.ToFriendlyName
            End Get
        End Property

        ''' <summary>
        ''' The object identifier
        ''' </summary>
        Public ReadOnly Property ObjectId As Integer
            Get
                ' Loaded from the ObjectId column and passed straight through, together with
                ' ObjectType, as the enquiry detail's related object.
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)

        ''' <summary>
        ''' The Line number
        ''' </summary>
        Public ReadOnly Property LineNumber As Integer
            Get
                ' Filled in Child_Fetch and returned unchanged as IEnquiryDetail.LineNumber.
                Return GetProperty(_LineNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNumber)

        ''' <summary>
        ''' The Description
        ''' </summary>
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        ''' <summary>
        ''' The analysis code
        ''' </summary>
        Public ReadOnly Property AnalysisCode As String
            Get
                ' Analysis and project values are held only as code and description strings, with
                ' no ids, unlike JournalLineInfo, which also loads the numeric ids.
                Return GetProperty(_AnalysisCodeProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisCode)

        ''' <summary>
        ''' The analysis Description
        ''' </summary>
        Public ReadOnly Property AnalysisDescription As String
            Get
                ' Loaded from the AnalysisCodeDescription column, not from a column named
                ' AnalysisDescription.
                Return GetProperty(_AnalysisDescriptionProperty)
            End Get
        End Property
        Protected Shared ReadOnly _AnalysisDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AnalysisDescription)


        ''' <summary>
        ''' The Reference in the saved account transaction
        ''' </summary>
        Public ReadOnly Property Reference As String
            Get
                ' Loaded from the Reference column; no other member of this class reads it.
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        ''' <summary>
        ''' The Transaction type name
        ''' </summary>
        Public ReadOnly Property TransactionTypeName As String Implements ITransactionLineViewerInfo.TransactionTypeName
            Get
                ' Like ObjectTypeName, this is computed from the enum name at each read; it
                ' satisfies ITransactionLineViewerInfo.TransactionTypeName.
                Return Me.TransactionType.ToString().ToFriendlyName()
            End Get
        End Property

        ''' <summary>
        ''' The object code
        ''' </summary>
        Public ReadOnly Property ObjectCode As String
            Get
                Return GetProperty(_ObjectCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectCode)

        ''' <summary>
        ''' The Object Description
        ''' </summary>
        Public ReadOnly Property ObjectDescription As String
            Get
                Return GetProperty(_ObjectDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ObjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ObjectDescription)

        ''' <summary>
        ''' The project Code
        ''' </summary>
        Public ReadOnly Property ProjectCode As String
            Get
                Return GetProperty(_ProjectCodeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectCode)

        ''' <summary>
        ''' The project Description
        ''' </summary>
        Public ReadOnly Property ProjectDescription As String
            Get
                Return GetProperty(_ProjectDescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _ProjectDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ProjectDescription)

        ''' <summary>
        ''' The Notes
        ''' </summary>
        Public ReadOnly Property Notes As String
            Get
                Return GetProperty(_NotesProperty)
            End Get
        End Property
        Private Shared ReadOnly _NotesProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Notes)

        ''' <summary>
        ''' Has Document
        ''' </summary>
        Public ReadOnly Property HasDocument As Boolean
            Get
                ' Taken from the HasDocument column of the result set; nothing else in this class
                ' sets it.
                Return GetProperty(_HasDocumentProperty)
            End Get
        End Property
        Protected Shared ReadOnly _HasDocumentProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.HasDocument)

        ''' <summary>
        ''' The Created by
        ''' </summary>
        Public ReadOnly Property CreatedBy As String
            Get
                ' Creation and last-modified audit values are copied straight from the row and
                ' never recalculated here.
                Return GetProperty(_CreatedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CreatedBy)

        ''' <summary>
        ''' The Created on
        ''' </summary>
        Public ReadOnly Property CreatedOn As Date
            Get
                Return GetProperty(_CreatedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _CreatedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.CreatedOn)

        ''' <summary>
        ''' The last modified by
        ''' </summary>
        Public ReadOnly Property LastModifiedBy As String
            Get
                Return GetProperty(_LastModifiedByProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedByProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastModifiedBy)

        ''' <summary>
        ''' The Last modified on
        ''' </summary>
        Public ReadOnly Property LastModifiedOn As Date
            Get
                Return GetProperty(_LastModifiedOnProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastModifiedOnProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.LastModifiedOn)


#End Region

#Region " Property copies "

        ''' <summary>
        ''' Private explicit implementations of IEnquiryDetail, reachable only through that
        ''' interface; members that have no source column on this line return fixed values.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_LineNumber As Integer Implements IEnquiryDetail.LineNumber
            Get
                Return Me.LineNumber
            End Get
        End Property

        ''' <summary>
        ''' Widens the non-nullable TransactionType to a nullable one, so through this interface the
        ''' value is never Nothing for this class.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_TransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.TransactionType
            Get
                Return Me.TransactionType
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_TransactionId As Integer Implements IEnquiryDetail.TransactionId
            Get
                Return Me.TransactionId
            End Get
        End Property

        ''' <summary>
        ''' A saved line has no alternate transaction: the type is Nothing here and the id below is
        ''' 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AlternateTransactionType As Enumerations.TransactionType? Implements IEnquiryDetail.AlternateTransactionType
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_AlternateTransactionId As Integer Implements IEnquiryDetail.AlternateTransactionId
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' ObjectId and ObjectType pass the line's own values through, unlike JournalLineInfo,
        ''' which reports no related object.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_ObjectId As Integer Implements IEnquiryDetail.ObjectId
            Get
                Return Me.ObjectId
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_ObjectType As Core.Enumerations.ObjectType Implements IEnquiryDetail.ObjectType
            Get
                Return Me.ObjectType
            End Get
        End Property

        ''' <summary>
        ''' Saved lines carry no audit number, so the interface gets String.Empty rather than
        ''' Nothing.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_AuditNo As String Implements IEnquiryDetail.AuditNo
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Source order links are not carried, so both the order id and the order line id read as
        ''' 0.
        ''' </summary>
        Private ReadOnly Property IEnquiryDetail_SourceOrderId As Integer Implements IEnquiryDetail.SourceOrderId
            Get
                Return 0
            End Get
        End Property

        Private ReadOnly Property IEnquiryDetail_SourceOrderLineId As Integer Implements IEnquiryDetail.SourceOrderLineId
            Get
                Return 0
            End Get
        End Property

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Private, so instances come only from GetObject through the data portal.
        ''' </summary>
        Private Sub New()

        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Called once per row by AccountSavedTransactionLineInfoList while it reads; the reader
        ''' must already be positioned on the row to copy.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As AccountSavedTransactionLineInfo
            Return DataPortal.FetchChild(Of AccountSavedTransactionLineInfo)(edr)
        End Function

        ''' <summary>
        ''' Copies the reader's current row without advancing it. Every column named here must be
        ''' named exactly as in the stored procedure's result set. Each load writes a separate
        ''' field, so the order of the loads does not matter.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_TransactionNumberProperty, .GetString("TransactionNumber"))
                LoadProperty(_CreatedOnProperty, .GetDateTime("CreatedOn"))
                LoadProperty(_CreatedByProperty, .GetString("CreatedBy"))
                LoadProperty(_LastModifiedOnProperty, .GetDateTime("LastModifiedOn"))

                LoadProperty(_LastModifiedByProperty, .GetString("LastModifiedBy"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_TransactionDateProperty, .GetDateTime("TransactionDate"))
                ' Numeric type columns are turned into enumerations by GetEnum, here and for
                ' ObjectTypeId below.
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
                LoadProperty(_IdProperty, .GetInteger("LineId"))
                LoadProperty(_ObjectTypeIdProperty, .GetEnum(Of Core.Enumerations.ObjectType)("ObjectTypeId"))
                LoadProperty(_ObjectIdProperty, .GetInteger("ObjectId"))
                LoadProperty(_ObjectCodeProperty, .GetString("ObjectCode"))
                LoadProperty(_ObjectDescriptionProperty, .GetString("ObjectDescription"))

                LoadProperty(_LineNumberProperty, .GetInteger("LineId"))

                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AnalysisCodeProperty, .GetString("AnalysisCode"))
                LoadProperty(_AnalysisDescriptionProperty, .GetString("AnalysisCodeDescription"))
                LoadProperty(_ProjectCodeProperty, .GetString("ProjectCode"))
                LoadProperty(_ProjectDescriptionProperty, .GetString("ProjectDescription"))
                ' Quantity is the only nullable numeric column read here.
                LoadProperty(_QuantityProperty, .GetNullableDecimal("Quantity"))

                LoadProperty(_AmountProperty, .GetDecimal("Amount"))
                LoadProperty(_NotesProperty, .GetString("Notes"))
                LoadProperty(_TransactionIdProperty, .GetInteger("TransactionId"))
                LoadProperty(_HasDocumentProperty, .GetBoolean("HasDocument"))
            End With

        End Sub

#End Region

    End Class

End Namespace
