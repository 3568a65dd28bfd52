' Loads offset details for one transaction line, namely the header of the related object and its
' lines, given a transaction id, transaction type, ledger type and line number. GetObject packs
' the four arguments into OffsetCriteria and calls the CSLA data portal, whose DataPortal_Fetch
' forwards them to OnFetch. OnFetch stores the transaction id, type and line number straight from
' its arguments, then runs [cm].[getTransactionOffsetDetails]. It reads the header columns from
' the first result set and hands the next result set to OffsetViewLineInfoList.GetList.
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Common.Validation
Imports Calvefen.Vision.Platform.Extensions

Namespace Common.Enquiry

    <Serializable()> _
    Public Class OffsetView
        Inherits Core.CalvefenBusinessBase(Of OffsetView)

#Region " Properties "

        ''' <summary>
        ''' Registered under the name Id, but it holds the transaction id passed to OnFetch, not a
        ''' value from the reader.
        ''' </summary>
        Protected Shared ReadOnly _transactionIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_transactionIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _transactionTypeIdProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionTypeId)
        Public ReadOnly Property TransactionTypeId() As TransactionType
            Get
                Return GetProperty(_transactionTypeIdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Derived on each call: the "g" format gives the enum member's name (a member Foo gives
        ''' "Foo", and an undefined value gives its number), which is then passed to the
        ''' ToFriendlyName extension.
        ''' </summary>
        Public ReadOnly Property TransactionType() As String
            Get
                Return String.Format("{0:g}", TransactionTypeId).ToFriendlyName
            End Get
        End Property

        Protected Shared ReadOnly _LineNoProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.LineNo)
        Public ReadOnly Property LineNo() As Integer
            Get
                Return GetProperty(_LineNoProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectTypeIdProperty As PropertyInfo(Of ObjectType) = RegisterProperty(Of ObjectType)(Function(c) c.ObjectTypeId)
        Public ReadOnly Property ObjectTypeId() As ObjectType
            Get
                Return GetProperty(_ObjectTypeIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _ObjectIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ObjectId)
        Public ReadOnly Property ObjectId() As Integer
            Get
                Return GetProperty(_ObjectIdProperty)
            End Get
        End Property

        Protected Shared ReadOnly _TransactionNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber() As String
            Get
                Return GetProperty(_TransactionNumberProperty)
            End Get
        End Property

        ''' <summary>
        ''' Set only when the procedure returns a result set after the header, so otherwise callers
        ''' get the property's default.
        ''' </summary>
        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of OffsetViewLineInfoList) = RegisterProperty(Of OffsetViewLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As OffsetViewLineInfoList
            Get
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Fetch "

        ''' <summary>
        ''' Public entry point; the private constructor forces callers through here so the data
        ''' portal can run the fetch.
        ''' </summary>
        Public Shared Function GetObject(ByVal TransactionId As Integer, ByVal TransactionTypeId As TransactionType, ByVal LedgerTypeId As LedgerType, LineNo As Integer) As OffsetView
            Return Csla.DataPortal.Fetch(Of OffsetView)(New OffsetCriteria(TransactionId, TransactionTypeId, LedgerTypeId, LineNo))
        End Function

        Protected Overloads Sub DataPortal_Fetch(ByVal criteria As OffsetCriteria)
            OnFetch(criteria.TransactionId, criteria.TransactionType, criteria.LedgerTypeId, criteria.LineNo)
        End Sub

        ''' <summary>
        ''' Protected Friend so code other than DataPortal_Fetch, such as a derived class, can load
        ''' an instance directly.
        ''' </summary>
        Protected Friend Overloads Sub OnFetch(ByVal TransactionId As Integer, ByVal TransactionTypeId As TransactionType, ByVal LedgerTypeId As LedgerType, ByVal LineNo As Integer)
            LoadProperty(_transactionIdProperty, TransactionId)
            ' The enum is cast to Integer, and LoadPropertyConvert converts it back to
            ' TransactionType when storing it.
            LoadPropertyConvert(Of TransactionType, Integer)(_transactionTypeIdProperty, CInt(TransactionTypeId))
            LoadProperty(_LineNoProperty, LineNo)
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cm].[getTransactionOffsetDetails]"
                    cmd.Parameters.AddWithValue("@TransactionId", TransactionId)
                    cmd.Parameters.AddWithValue("@TransactionTypeId", TransactionTypeId)
                    cmd.Parameters.AddWithValue("@LineNo", LineNo)
                    ' LedgerTypeId only shapes the query; it is not stored on the object.
                    cmd.Parameters.AddWithValue("@LedgerType", LedgerTypeId)
                    Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While edr.Read
                            LoadProperty(Of ObjectType)(_ObjectTypeIdProperty, edr.GetEnum(Of ObjectType)("ObjectTypeId"))
                            LoadProperty(Of Integer)(_ObjectIdProperty, edr.GetInt32("ObjectId"))
                            LoadProperty(Of String)(_TransactionNumberProperty, edr.GetString("TransactionNumber"))
                            ' NextResult moves the reader past the header rows to the following
                            ' result set, which GetList consumes as the line list; if there is
                            ' none, the list stays unset.
                            If edr.NextResult Then
                                LoadProperty(Of OffsetViewLineInfoList)(_LineListProperty, OffsetViewLineInfoList.GetList(edr))
                            End If
                        End While
                    End Using
                End Using
            End Using
        End Sub

#End Region

#Region "Constructor & Criteria"

        Private Sub New()
            'require factory methods
        End Sub

        ''' <summary>
        ''' Serializable so it can travel through the data portal; the four values are fixed in the
        ''' constructor and read by DataPortal_Fetch.
        ''' </summary>
        <Serializable()> _
        Protected Friend Class OffsetCriteria
            Inherits CriteriaBase

            Private _transactionId As Integer
            Public ReadOnly Property TransactionId() As Integer
                Get
                    Return _transactionId
                End Get
            End Property

            Private _transactionTypeId As TransactionType
            ''' <summary>
            ''' Exposed as TransactionType, although the field and the constructor argument are
            ''' named TransactionTypeId.
            ''' </summary>
            Public ReadOnly Property TransactionType() As TransactionType
                Get
                    Return _transactionTypeId
                End Get
            End Property

            Private _ledgerTypeId As LedgerType
            Public ReadOnly Property LedgerTypeId() As LedgerType
                Get
                    Return _ledgerTypeId
                End Get
            End Property

            Private _LineNo As Integer
            Public ReadOnly Property LineNo() As Integer
                Get
                    Return _LineNo
                End Get
            End Property

            Public Sub New(ByVal TransactionId As Integer, ByVal TransactionTypeId As TransactionType, ByVal LedgerTypeId As LedgerType, LineNo As Integer)
                _transactionId = TransactionId
                _transactionTypeId = TransactionTypeId
                _ledgerTypeId = LedgerTypeId
                _LineNo = LineNo
            End Sub

        End Class

#End Region

    End Class

End Namespace
