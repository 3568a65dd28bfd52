' Holds one archived document for a transaction as a read-only object, filled from the current row
' of a data reader through the CSLA child data portal. GetObject passes the reader to FetchChild,
' which runs Child_Fetch to copy the columns into private fields. The private constructor means
' instances are created only by the data portal.
Imports Calvefen.Vision.Platform.Core

Namespace DocumentArchive.Enquiry
  <Serializable()> _
  Public Class DocumentArchiveInfo
    Inherits CalvefenReadOnlyBase(Of DocumentArchiveInfo)

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
      Get
        Return _Id
      End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
      Get
        Return _Description
      End Get
    End Property

    Private _TransactionTypeId As Enumerations.TransactionType
    Public ReadOnly Property TransactionTypeId() As Enumerations.TransactionType
      Get
        Return _TransactionTypeId
      End Get
    End Property

    Private _TransactionId As Integer
    Public ReadOnly Property TransactionId() As Integer
      Get
        Return _TransactionId
      End Get
    End Property

    Private _ArchiveDocument As Byte()
    Public ReadOnly Property ArchiveDocument() As Byte()
      Get
        Return _ArchiveDocument
      End Get
    End Property

#End Region

#Region " Constructors "

    Private Sub New()
      ' prevent direct creation
    End Sub

#End Region

#Region " Factory Methods "

    Friend Shared Function GetObject(ByVal edr As Data.ExtendedSafeDataReader) As DocumentArchiveInfo
      ' The reader must already be positioned on a row by the caller's Read, because Child_Fetch
      ' reads the current row and does not advance the reader.
      Return Csla.DataPortal.FetchChild(Of DocumentArchiveInfo)(edr)
    End Function

    Private Sub Child_Fetch(ByVal edr As Data.ExtendedSafeDataReader)
      _Id = edr.GetInteger("DocumentArchiveId")
      _TransactionTypeId = edr.GetEnum(Of Enumerations.TransactionType)("TransactionTypeId")
      _TransactionId = edr.GetInteger("TransactionId")
      _Description = edr.GetString("Description")

      ' Prefixes the stored description with the transaction date as two-digit day, two-digit
      ' month and four-digit year, followed by " - ".
      _Description = edr.GetDateTime("TransactionDate").ToString("dd/MM/yyyy") & " - " & _Description

      ' Keeps the raw FileData column value as the document's content.
      _ArchiveDocument = edr.GetValue("FileData")

    End Sub

#End Region

  End Class
End Namespace
