' Finds the account and ledger that a given transaction belongs to. GetObject passes the
' transaction id and type through a criteria object to DataPortal_Fetch. That method calls the
' getAccountForTransaction stored procedure and takes both results from its two input-output
' parameters rather than from a result set. The account becomes Id and the ledger becomes
' LedgerId.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Enumerations
Namespace Common.Enquiry

<Serializable()> _
Public Class TransactionParentInfo
    Inherits CalvefenReadOnlyBase(Of TransactionParentInfo)

#Region " Business Methods "

    ''' <summary>
    ''' Id holds the account id returned for the transaction, not the transaction's own id.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _LedgerIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LedgerId)
    Public ReadOnly Property LedgerId() As Integer
        Get
            Return GetProperty(_LedgerIdProperty)
        End Get
    End Property

#End Region

#Region " Authorization Computations "

    Private Sub New()
        'require use of factory methods
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Public entry point; the transaction type is needed because the id alone is passed together
    ''' with its kind to the procedure.
    ''' </summary>
    Public Shared Function GetObject(ByVal TransactionId As Integer, _
                                     ByVal TransactionType As TransactionType) As TransactionParentInfo

        Return DataPortal.Fetch(Of TransactionParentInfo)( _
            New TransactionParentInfoCriteria(TransactionId, TransactionType))

    End Function

#End Region

#Region " Nexted Structures "

    ''' <summary>
    ''' Inherits CriteriaBase so the data portal can send the id and type together to the fetch.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class TransactionParentInfoCriteria
        Inherits CriteriaBase

        Private _TransactionId As Integer
        Private _TransactionType As TransactionType

        Public ReadOnly Property TransactionId() As Integer
            Get
                Return _TransactionId
            End Get
        End Property

        Public ReadOnly Property TransactionType() As TransactionType
            Get
                Return _TransactionType
            End Get
        End Property

        Public Sub New(ByVal TransactionId As Integer, _
                       ByVal TransactionType As TransactionType)

            _TransactionId = TransactionId
            _TransactionType = TransactionType

        End Sub

    End Class

#End Region


#Region " Data Access "

    ''' <summary>
    ''' Returns the account details belonging to a transaction
    ''' </summary>
    ''' <param name="criteria">Key fields required to return account details</param>
    ''' <remarks></remarks>
    Protected Sub DataPortal_Fetch(ByVal criteria As TransactionParentInfoCriteria)

        Using manager As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using command As SqlClient.SqlCommand = manager.Connection.CreateCommand
                command.CommandType = System.Data.CommandType.StoredProcedure
                command.CommandText = "[cm].[getAccountForTransaction]"


                ' Define Parameters

                command.Parameters.AddWithValue("@TransactionId", criteria.TransactionId)
                command.Parameters.AddWithValue("@TransactionType", criteria.TransactionType)

                ' Sends the current Id, still its default value on a new object, in and reads the
                ' account id back out.
                Dim paramAccountId As SqlClient.SqlParameter = command.Parameters.AddWithValue("@AccountId", Id)
                paramAccountId.Direction = ParameterDirection.InputOutput

                ' Works the same way as the account parameter, returning the ledger id.
                Dim paramLedgerId As SqlClient.SqlParameter = command.Parameters.AddWithValue("@LedgerId", LedgerId)
                paramLedgerId.Direction = ParameterDirection.InputOutput

                ' The reader is opened and closed at once because output parameter values are only
                ' filled in after the reader is closed.
                Using edr As New ExtendedSafeDataReader(command.ExecuteReader)
                End Using
                ' Reads the values written back by the procedure into the object's two properties.
                LoadProperty(_IdProperty, paramAccountId.Value)
                LoadProperty(_LedgerIdProperty, paramLedgerId.Value)
            End Using
        End Using

    End Sub

#End Region


End Class
End Namespace
