' Holds one read-only print template for a transaction type, filled from a single data reader row.
' A parent list calls GetObject for each row, and DataPortal.FetchChild then creates the instance
' through the private constructor and invokes Child_Fetch. Child_Fetch copies the columns into
' private fields, which are exposed only through read-only properties. Several integer columns are
' turned into enum names on the way in, so callers see text for the archive method, visibility and
' output method rather than numeric codes.
Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Security

Namespace Common.Transaction.Printing

    <Serializable()>
    Public Class TransactionTemplateInfo

        Inherits CalvefenReadOnlyBase(Of TransactionTemplateInfo)

#Region " Business Properties and Methods "

        Private _Id As Int32
        Private _Description As String
        ''' <summary>
        ''' Typed enum value of the ArchiveMethodId column; ArchiveMethodDescription holds a display
        ''' form of the same column.
        ''' </summary>
        Private _Archive As TransactionPrintArchiveDocument
        Private _ArchiveMethodDescription As String
        Private _Active As Boolean
        Private _AllowOverride As Boolean
        Private _TransactionType As TransactionType
        Private _OutputMethod As String
        Private _Visibility As String
        Private _UserId As Integer
        Private _ExportFormat As String
        Public Overrides ReadOnly Property Id As Int32

            Get
                Return _Id
            End Get

        End Property

        Public ReadOnly Property Description() As String

            Get
                Return _Description
            End Get

        End Property

        Public ReadOnly Property Archive() As TransactionPrintArchiveDocument

            Get
                Return _Archive
            End Get

        End Property

        Public ReadOnly Property ArchiveMethodDescription() As String

            Get
                Return _ArchiveMethodDescription
            End Get

        End Property

        Public ReadOnly Property Active() As Boolean

            Get
                Return _Active
            End Get

        End Property

        Public ReadOnly Property AllowOverride() As Boolean

            Get
                Return _AllowOverride
            End Get

        End Property

        Public ReadOnly Property TransactionType() As TransactionType

            Get
                Return _TransactionType
            End Get

        End Property

        Public ReadOnly Property OutputMethod As String
            Get
                Return _OutputMethod
            End Get
        End Property

        Public ReadOnly Property Visibility As String
            Get
                Return _Visibility
            End Get
        End Property

        Public ReadOnly Property UserId As Integer
            Get
                Return _UserId
            End Get
        End Property

        Public ReadOnly Property ExportFormat As String
            Get
                Return _ExportFormat
            End Get
        End Property

#End Region

#Region " Constructors "

        ''' <summary>
        ''' Private so that instances come only from the data portal through GetObject.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

        Friend Shared Shadows Function GetObject(
            ByVal edr As ExtendedSafeDataReader) As TransactionTemplateInfo

            ' FetchChild runs Child_Fetch against the reader's current row, so the caller must
            ' already have advanced the reader with Read.
            Return DataPortal.FetchChild(Of TransactionTemplateInfo)(edr)

        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With Me

                ._Id = edr.GetInteger("TransactionTemplateId")
                ._Description = edr.GetString("Description")
                ._Active = edr.GetBoolean("IsActive")
                ' The same ArchiveMethodId column is read twice, once as the enum and once as its
                ' member name passed through ToFriendlyName for display.
                ._Archive = edr.GetEnum(Of TransactionPrintArchiveDocument)("ArchiveMethodId")
                ._ArchiveMethodDescription =
                    TransactionPrintArchiveDocument.GetName(GetType(TransactionPrintArchiveDocument),
                                                            edr.GetInteger("ArchiveMethodId")).ToFriendlyName()
                ' CType does not check the value against TransactionType, so an id the enum does
                ' not define is kept as a bare number rather than rejected.
                ._TransactionType = CType(edr.GetInteger("TransactionTypeId"), TransactionType)
                ' Unlike OutputMethod, the visibility name is kept as the raw enum member name
                ' without ToFriendlyName; Enum.GetName returns Nothing for a value the enum does
                ' not define.
                ._Visibility = TransactionPrintVisibility.GetName(GetType(TransactionPrintVisibility), edr.GetInteger("Visibility"))
                ._OutputMethod = TransactionPrintOutputMethod.GetName(GetType(TransactionPrintOutputMethod), edr.GetInteger("OutputMethod")).ToFriendlyName()
                ._UserId = edr.GetInteger("UserId")
                ._AllowOverride = edr.GetBoolean("AllowOverRide")
                ' Kept as the enum member name string rather than the enum value itself.
                ._ExportFormat = edr.GetEnum(Of TransactionPrintExportFormat)("ExportFormat").ToString()

            End With

        End Sub

#End Region

    End Class


End Namespace
