' Holds one supplier special price detail for a product. It carries the supplier's contact
' details, the price's title, dates and unit of measure, the key ids needed to write it back, and
' two editable values, quantity and unit cost. The line list creates each line from the current
' reader row. Child_Fetch copies the columns into plain fields and loads the two managed
' properties without marking the line dirty. When the parent saves, inserts and updates both go
' through one merge procedure, and deletes go through a delete procedure keyed on the detail id.
' After a merge, the returned modification time replaces the local one.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Security
Imports Calvefen.Vision.Platform.Core.Validation
Imports Calvefen.Vision.Platform.Core.Data

Namespace Inventory
    <Serializable()>
    Public Class ProductSupplierSpecialPriceLine
        Inherits CalvefenBusinessBase(Of ProductSupplierSpecialPriceLine)
        Implements ICloneAsNew

        ''' <summary>
        ''' Setting DisableIEditableObject turns off the IEditableObject begin/cancel edit behaviour
        ''' for this child.
        ''' </summary>
        Private Sub New()
            ' require use of factory methods
            DisableIEditableObject = True
        End Sub

#Region "Properties"

#Region "Static Properties"

#End Region

        ''' <summary>
        ''' Holds SpecialPriceDetailId, which is the key sent to both the merge and the delete
        ''' procedures.
        ''' </summary>
        Private _Id As Integer

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return _Id
            End Get
        End Property


        ''' <summary>
        ''' Identifies the header this detail belongs to. The parent groups dirty lines by this id
        ''' so it stamps each header only once.
        ''' </summary>
        Private _SpecialPriceId As Integer

        Public ReadOnly Property SpecialPriceId() As Integer
            Get
                Return _SpecialPriceId
            End Get
        End Property

        Private _SupplierCode As String

        Public ReadOnly Property SupplierCode() As String
            Get
                Return _SupplierCode
            End Get
        End Property

        Private _SupplierName As String

        Public ReadOnly Property SupplierName() As String
            Get
                Return _SupplierName
            End Get
        End Property


        Private _Telephone1 As String

        Public ReadOnly Property Telephone1() As String
            Get
                Return _Telephone1
            End Get
        End Property

        Private _Telephone2 As String

        Public ReadOnly Property Telephone2() As String
            Get
                Return _Telephone2
            End Get
        End Property

        Private _Email As String

        Public ReadOnly Property Email() As String
            Get
                Return _Email
            End Get
        End Property

        Private _Website As String

        Public ReadOnly Property Website() As String
            Get
                Return _Website
            End Get
        End Property

        Private _Title As String

        Public ReadOnly Property Title() As String
            Get
                Return _Title
            End Get
        End Property

        Private _Description As String

        Public ReadOnly Property Description() As String
            Get
                Return _Description
            End Get
        End Property

        Private _StartDate As Date

        Public ReadOnly Property StartDate() As Date
            Get
                Return _StartDate
            End Get
        End Property

        Private _EndDate As Date

        Public ReadOnly Property EndDate() As Date
            Get
                Return _EndDate
            End Get
        End Property

        Private _UnitOfMeasureCode As String

        Public ReadOnly Property UnitOfMeasureCode As String
            Get
                Return _UnitOfMeasureCode
            End Get
        End Property

        Private _UnitOfMeasureDescription As String

        Public ReadOnly Property UnitOfMeasureDescription As String
            Get
                Return _UnitOfMeasureDescription
            End Get
        End Property


        Private _SupplierPartNo As String

        Public ReadOnly Property SupplierPartNo As String
            Get
                Return _SupplierPartNo
            End Get
        End Property

        ''' <summary>
        ''' These private ids are never exposed. They are read on fetch only so that the merge can
        ''' write the same supplier, product and currency keys back.
        ''' </summary>
        Private _SupplierTypeId As Integer
        Private ReadOnly Property SupplierTypeId As Integer
            Get
                Return _SupplierTypeId
            End Get

        End Property

        Private _SupplierId As Integer
        Private ReadOnly Property SupplierId As Integer
            Get
                Return _SupplierId
            End Get
        End Property

        Private _ProductTypeId As Integer
        Private ReadOnly Property ProductTypeId As Integer
            Get
                Return _ProductTypeId
            End Get
        End Property

        Private _ProductId As Integer
        Private ReadOnly Property ProductId As Integer
            Get
                Return _ProductId
            End Get
        End Property

        Private _CurrencyId As Integer
        Private ReadOnly Property CurrencyId As Integer
            Get
                Return _CurrencyId
            End Get
        End Property

        ''' <summary>
        ''' Quantity and UnitCost are the only settable values. SetProperty marks the line dirty,
        ''' which makes the parent include it in the save.
        ''' </summary>
        Private Shared _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)
        Public Property Quantity() As Decimal
            Get
                Return GetProperty(_QuantityProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_QuantityProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Maps to the Value column on both read and write.
        ''' </summary>
        Private Shared _UnitCostProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitCost)
        Public Property UnitCost() As Decimal
            Get
                Return GetProperty(_UnitCostProperty)
            End Get
            Set(value As Decimal)
                SetProperty(_UnitCostProperty, value)
            End Set
        End Property

#End Region


#Region "Data Access"

        ''' <summary>
        ''' Called by the list once per reader row, so the reader must already be positioned on that
        ''' row.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As ProductSupplierSpecialPriceLine
            Return DataPortal.FetchChild(Of ProductSupplierSpecialPriceLine)(edr)
        End Function

        ''' <summary>
        ''' Reads only the current row and never advances the reader, since the list does that.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            _Id = edr.GetInteger("SpecialPriceDetailId")
            _SpecialPriceId = edr.GetInteger("SpecialPriceId")
            _SupplierCode = edr.GetString("Code")
            _SupplierName = edr.GetString("Name")
            _Telephone1 = edr.GetString("Telephone1")
            _Telephone2 = edr.GetString("Telephone2")
            _Email = edr.GetString("Email")
            _Website = edr.GetString("Website")
            _Title = edr.GetString("Title")
            _Description = edr.GetString("Description")
            _StartDate = edr.GetDateTime("StartDate")
            _EndDate = edr.GetDateTime("EndDate")
            _UnitOfMeasureCode = edr.GetString("UnitOfMeasureCode")
            _UnitOfMeasureDescription = edr.GetString("UnitOfMeasureDescription")
            _SupplierPartNo = edr.GetString("SupplierPartNo")
            ' These two fields come from the base class and record who last changed the row and
            ' when.
            _LastModifiedBy = edr.GetString("LastModifiedBy")
            _LastModifiedDateTime = edr.GetDateTime("LastModifiedOn")

            _SupplierTypeId = edr.GetInteger("SupplierType")
            _SupplierId = edr.GetInteger("SupplierId")
            _ProductTypeId = edr.GetInteger("ProductType")
            _ProductId = edr.GetInteger("ProductId")
            _CurrencyId = edr.GetInteger("CurrencyId")

            ' LoadProperty sets the values without running rules or marking the line dirty, so a
            ' freshly fetched line is clean.
            LoadProperty(_QuantityProperty, edr.GetDecimal("Quantity"))
            LoadProperty(_UnitCostProperty, edr.GetDecimal("Value"))

        End Sub

        ''' <summary>
        ''' Insert and update share DoInsertUpdate, so the merge procedure receives the same
        ''' parameters either way.
        ''' </summary>
        Protected Overrides Sub Child_Update()
            DoInsertUpdate()
        End Sub

        Protected Overrides Sub Child_Insert()
            DoInsertUpdate()
        End Sub


        ''' <summary>
        ''' Removes the stored row by its detail id, and nothing else about the line is sent.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()

            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[deleteSpecialPriceDetail]"
                    cmd.Parameters.AddWithValue("@SpecialPriceDetailId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using

        End Sub

        Private Sub DoInsertUpdate()
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = ctx.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[cr].[mergeSpecialPriceDetail]"
                    ' For a line prepared by CloneAsNew, this is the id it took from GetNextId.
                    cmd.Parameters.AddWithValue("@SpecialPriceDetailId", Id)
                    cmd.Parameters.AddWithValue("@SpecialPriceId", SpecialPriceId)
                    cmd.Parameters.AddWithValue("@SupplierType", SupplierTypeId)
                    cmd.Parameters.AddWithValue("@SupplierId", SupplierId)
                    cmd.Parameters.AddWithValue("@ProductType", ProductTypeId)
                    cmd.Parameters.AddWithValue("@ProductId", ProductId)
                    cmd.Parameters.AddWithValue("@CurrencyId", CurrencyId)
                    cmd.Parameters.AddWithValue("@Quantity", Quantity)
                    cmd.Parameters.AddWithValue("@Value", UnitCost)
                    ' The current user's name is stamped on every write.
                    cmd.Parameters.AddWithValue("@LastModifiedBy", Principal.CurrentPrincipal.UserName)
                    ' DateTime.Now only gives the output parameter a date type and a starting
                    ' value. The value read after execution is whatever the procedure leaves
                    ' there.
                    cmd.Parameters.AddWithValue("@LastModifiedOn", DateTime.Now).Direction = ParameterDirection.Output

                    cmd.ExecuteNonQuery()
                    ' Refreshes the local timestamp from the output parameter so the line reflects
                    ' what was written.
                    _LastModifiedDateTime = DirectCast(cmd.Parameters("@LastModifiedOn").Value, Date)
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Prepares the line to be saved as a copy. It takes a fresh id from GetNextId and loads a
        ''' quantity one higher without running rules, so 4 becomes 5. It then marks the line dirty
        ''' with change events suppressed.
        ''' </summary>
        Public Sub CloneAsNew() Implements ICloneAsNew.CloneAsNew
            _Id = GetNextId()
            LoadProperty(_QuantityProperty, Me.Quantity + 1)
            MarkDirty(True)
        End Sub
#End Region

    End Class
End Namespace
