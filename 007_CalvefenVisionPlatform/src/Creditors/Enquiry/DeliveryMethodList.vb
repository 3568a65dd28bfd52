' Loads the delivery methods set up for one supplier into a read-only list of read-only rows.
' DeliveryMethodInfoList.GetList starts a child fetch that calls a stored procedure with the
' supplier id. For each row the reader returns, DeliveryMethodInfo.GetObject builds one item from
' the reader's current position. The list is opened for adding only while the fetch runs, and
' list-changed events stay off until loading ends.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    ''' <summary>
    ''' One supplier-to-delivery-method link row; instances are built only through GetObject from an
    ''' open reader.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DeliveryMethodInfo
        Inherits CalvefenReadOnlyBase(Of DeliveryMethodInfo)

#Region " Business Methods and Properties "

        ''' <summary>
        ''' Id is the link row's own key (SupplierDeliveryMethodId), not the delivery method id held
        ''' by DeliveryMethod.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return Me.GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)
        Public ReadOnly Property DeliveryMethod As Integer
            Get
                Return Me.GetProperty(_DeliveryMethodProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryMethodCodeAndDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.DeliveryMethodCodeAndDescription)
        Public ReadOnly Property DeliveryMethodCodeAndDescription As String
            Get
                Return Me.GetProperty(_DeliveryMethodCodeAndDescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Public ReadOnly Property AccountNumber As String
            Get
                Return Me.GetProperty(_AccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public ReadOnly Property Priority As Integer
            Get
                Return Me.GetProperty(_PriorityProperty)
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

#Region " Shared Methods "

        ''' <summary>
        ''' Reads only the reader's current row, so the caller must already have called Read and
        ''' must not advance the reader until this returns.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As DeliveryMethodInfo
            Return DataPortal.FetchChild(Of DeliveryMethodInfo)(dr)
        End Function

#End Region

#Region " Data Portal "

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("SupplierDeliveryMethodId"))
            LoadProperty(_DeliveryMethodProperty, edr.GetInteger("DeliveryMethodId"))
            ' Combines two columns into one display string. For example, Code "EM" and Description
            ' "Email" give "EM (Email)".
            LoadProperty(_DeliveryMethodCodeAndDescriptionProperty, String.Format("{0} ({1})", edr.GetString("Code"), edr.GetString("Description")))
            LoadProperty(_AccountNumberProperty, edr.GetString("AccountNumber"))
            LoadProperty(_PriorityProperty, edr.GetInteger("Priority"))
        End Sub

#End Region

#End Region

    End Class

    ''' <summary>
    ''' Read-only collection of DeliveryMethodInfo rows for a single supplier, filled by one stored
    ''' procedure call.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DeliveryMethodInfoList
        Inherits CalvefenReadOnlyListBase(Of DeliveryMethodInfoList, DeliveryMethodInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

        Friend Shared Function GetList(ByVal customerId As Integer) As DeliveryMethodInfoList
            Return DataPortal.FetchChild(Of DeliveryMethodInfoList)(customerId)
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "

        Private Sub Child_Fetch(ByVal supplierId As Integer)

            ' The read-only list base rejects Add while IsReadOnly is set, so the lock is lifted
            ' for loading. Events are turned off so bound views do not refresh once for every row.
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[getSupplierDeliveryMethodEnquiry]"
                    cmd.Parameters.AddWithValue("@SupplierId", supplierId)

                    ' Rows become items in the order the procedure returns them; an empty result
                    ' gives an empty list.
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While dr.Read
                            Me.Add(DeliveryMethodInfo.GetObject(dr))
                        Loop
                    End Using

                End Using

            End Using

            ' Locks the list again and resumes change notifications after every row has been
            ' added.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

End Namespace
