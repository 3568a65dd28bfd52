' Loads a read-only summary of one transaction for document printing: its account, its transaction
' number as a reference, its id and the type of the transaction it came from. Callers go through
' GetObject. GetObject builds a private TransactionCriteria from the transaction type and id and
' hands it to the CSLA data portal. The portal creates the instance through the private
' constructor and calls the matching DataPortal_Fetch, which runs a stored procedure and copies
' the first returned row into the fields. Nothing changes the fields after the fetch, so every
' property returns what the fetch stored.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports Calvefen.Vision.Platform.Core.Transaction
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Transaction.Printing

#Region "Lookup Item"

    <Serializable()> _
    Public Class TransactionDocumentInfo
        Inherits CalvefenReadOnlyBase(Of TransactionDocumentInfo)
        Implements ITransactionDocument


#Region " Business Methods "

        ''' <summary>
        ''' Taken from the requested transaction id, not from the row, whereas _TransactionId is
        ''' read from the row's TransactionId column.
        ''' </summary>
        Private _Id As Integer

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property


        ''' <summary>
        ''' Copied from the criteria during the fetch rather than read from the result row.
        ''' </summary>
        Private _TransactionType As TransactionType
        Public ReadOnly Property TransactionType As TransactionType Implements ITransactionDocument.TransactionType
            Get
                Return _TransactionType
            End Get
        End Property

        Private _SourceTransactionType As TransactionType
        Public ReadOnly Property SourceTransactionType As TransactionType Implements ITransactionDocument.SourceTransactionType
            Get
                Return _SourceTransactionType
            End Get
        End Property

        Private _AccountId As Integer
        Public ReadOnly Property AccountId As Integer Implements ITransactionDocument.AccountId
            Get
                Return _AccountId
            End Get
        End Property


        ''' <summary>
        ''' Filled from the row's TransactionNumber column.
        ''' </summary>
        Private _TransactionReference As String
        Public ReadOnly Property TransactionReference As String Implements ITransactionDocument.TransactionReference
            Get
                Return _TransactionReference
            End Get
        End Property

        Private _TransactionId As Integer
        Public ReadOnly Property TransactionId As Integer Implements ITransactionDocument.TransactionId
            Get
                Return _TransactionId
            End Get
        End Property

#End Region


#Region " Factory Methods "

        ''' <summary>
        ''' Private so that instances come only through GetObject and the data portal.
        ''' </summary>
        Private Sub New()
            ' Use factory methods and do not use direct creation.
        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="TransactionDocumentInfo" /> object, based on given parameters.
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="TransactionDocumentInfo" /> object.</returns>
        Public Shared Function GetObject(transactionType As Enumerations.TransactionType, transactionId As Integer) As TransactionDocumentInfo

            ' The data portal picks the DataPortal_Fetch overload whose parameter type is
            ' TransactionCriteria. A missing transaction reaches the caller as the
            ' DoesNotExistException thrown by that fetch.
            Return DataPortal.Fetch(Of TransactionDocumentInfo)(New TransactionCriteria(transactionType, transactionId))

        End Function

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="TransactionDocumentInfo" /> object from the database, based on given criteria.
        ''' </summary>
        ''' <param name="criteria">The criteria.</param>
        Private Overloads Sub DataPortal_Fetch(criteria As TransactionCriteria)


            Using connection = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using command = connection.Connection.CreateCommand()

                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[cm].[getTransactionForDocument]"

                    ' The enum value is passed as it is, and AddWithValue infers the parameter
                    ' type from it.
                    command.Parameters.AddWithValue("@TransactionTypeId", criteria.TransactionType)
                    command.Parameters.AddWithValue("@TransactionId", criteria.TransactionId)

                    Using reader As New ExtendedSafeDataReader(command.ExecuteReader())

                        ' An empty result raises DoesNotExistException for this type. When rows
                        ' exist, only the first one is read.
                        If Not reader.Read() Then
                            Throw New Exception.DoesNotExistException(MyBase.GetType())
                        End If

                        With reader
                            _Id = criteria.TransactionId

                            _AccountId = reader.GetInteger("AccountId")
                            _TransactionType = criteria.TransactionType
                            _TransactionId = .GetInteger("TransactionId")
                            ' GetEnum converts the SourceTransactionType column into the
                            ' TransactionType enumeration.
                            _SourceTransactionType = .GetEnum(Of TransactionType)("SourceTransactionType")
                            _TransactionReference = .GetString("TransactionNumber")

                        End With

                    End Using

                End Using

            End Using

        End Sub

#End Region

#End Region

        ''' <summary>
        ''' Serializable so the criteria can travel through the data portal with the fetch request.
        ''' </summary>
        <Serializable>
        Private Class TransactionCriteria
            Inherits CriteriaBase

            Private _TransactionId As Integer
            Public ReadOnly Property TransactionId As Integer
                Get
                    Return _TransactionId
                End Get
            End Property

            Private _TransactionType As TransactionType
            Public ReadOnly Property TransactionType As TransactionType
                Get
                    Return _TransactionType
                End Get
            End Property

            Public Sub New(TransactionType As TransactionType, TransactionId As Integer)
                _TransactionType = TransactionType
                _TransactionId = TransactionId
            End Sub
        End Class

    End Class

#End Region

End Namespace
