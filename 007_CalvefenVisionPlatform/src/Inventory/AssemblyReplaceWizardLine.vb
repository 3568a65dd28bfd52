' Loads the candidate lines of an assembly replace wizard as display lines, each with an include
' tick and an editable quantity and item type. AssemblyReplaceWizardLineList.GetList passes the
' product, group and sort-code filters and an integer productFrom value to the
' [ic].[getAssemblyReplaceWizardList] stored procedure. For each returned row it calls
' AssemblyReplaceWizardLine.GetObject, which goes through the data portal into the line's
' Child_Fetch. Lines are built only from reader rows and have no save code here, so edits to them
' stay in memory for whatever code reads the list.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.ListOfValues
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Extensions
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory
<Serializable()> _
Public Class AssemblyReplaceWizardLine
    Inherits Core.CalvefenGeneralBusinessBase(Of AssemblyReplaceWizardLine)


#Region " Business Methods "

    ''' <summary>
    ''' Id is loaded from the AssemblyComponentId column of the fetched row.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of System.Int32) = RegisterProperty(Of System.Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As System.Int32
        Get
            Return GetProperty(_IdProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductCodeAndDescriptionProperty As PropertyInfo(Of System.String) = RegisterProperty(Of System.String)(Function(c) c.ProductCodeAndDescription)
    Public ReadOnly Property ProductCodeAndDescription() As System.String
        Get
            Return GetProperty(_ProductCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _IncludeProperty As PropertyInfo(Of System.Boolean) = RegisterProperty(Of System.Boolean)(Function(c) c.Include)
    Public Property Include() As System.Boolean
        Get
            Return GetProperty(_IncludeProperty)
        End Get
        Set(ByVal value As System.Boolean)
            ' SuppressException turns a write the user is not allowed to make into a silent no-op
            ' instead of an exception, so the tick simply keeps its old value.
            SetProperty(_IncludeProperty, value, Csla.Security.NoAccessBehavior.SuppressException)
        End Set
    End Property

    Private Shared ReadOnly _ProductSortCodeAndDescriptionProperty As PropertyInfo(Of System.String) = RegisterProperty(Of System.String)(Function(c) c.ProductSortCodeAndDescription)
    Public ReadOnly Property ProductSortCodeAndDescription() As System.String
        Get
            Return GetProperty(_ProductSortCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ProductGroupCodeAndDescriptionProperty As PropertyInfo(Of System.String) = RegisterProperty(Of System.String)(Function(c) c.ProductGroupCodeAndDescription)
    Public ReadOnly Property ProductGroupCodeAndDescription() As System.String
        Get
            Return GetProperty(_ProductGroupCodeAndDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of System.Decimal) = RegisterProperty(Of System.Decimal)(Function(c) c.Quantity)
    Public Property Quantity() As System.Decimal
        Get
            Return GetProperty(_QuantityProperty)
        End Get
        Set(ByVal Value As System.Decimal)
            SetProperty(_QuantityProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' ItemType is stored as the enum but arrives from the database as the integer
    ''' ComponentItemTypeId, converted by LoadPropertyConvert in Child_Fetch.
    ''' </summary>
    Private Shared ReadOnly _ItemTypeProperty As PropertyInfo(Of ComponentItemType) = RegisterProperty(Of ComponentItemType)(Function(c) c.ItemType)
    <[Required]()>
    Public Property ItemType() As ComponentItemType
        Get
            Return GetProperty(_ItemTypeProperty)
        End Get
        Set(ByVal Value As ComponentItemType)
            SetProperty(_ItemTypeProperty, Value)
        End Set
    End Property


    Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
        Return MyBase.CanWriteProperty(propertyName)
    End Function

    Protected Overrides Sub AddBusinessRules()
        MyBase.AddBusinessRules()
    End Sub

#End Region

#Region " Constructors "
    Private Sub New()
    End Sub

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' The list's Child_Fetch calls this once per reader row, after dr.Read has already positioned
    ''' the reader on that row.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AssemblyReplaceWizardLine
        Return DataPortal.FetchChild(Of AssemblyReplaceWizardLine)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current row only and never advances the reader; LoadProperty sets values without
    ''' running rules or marking the line dirty, so a freshly fetched line counts as unchanged.
    ''' </summary>
    Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
        With dr
            LoadProperty(_IdProperty, .GetInteger("AssemblyComponentId"))
            ' Example: Code 'P100', Description 'Bolt' and AssemblyCode 'A7' give 'P100 (Bolt) -
            ' A7'.
            LoadProperty(_ProductCodeAndDescriptionProperty, String.Format("{0} ({1}) - {2}", .GetString("Code"), .GetString("Description"), .GetString("AssemblyCode")))
            ' A row with no sort code shows an empty string rather than ' ()'; only SortCodeCode
            ' is tested for DBNull, so SortCodeDescription is read whenever the code is present.
            LoadProperty(_ProductSortCodeAndDescriptionProperty, If(.IsDBNull("SortCodeCode"), String.Empty, String.Format("{0} ({1})", .GetString("SortCodeCode"), .GetString("SortCodeDescription"))))
            LoadProperty(_ProductGroupCodeAndDescriptionProperty, String.Format("{0} ({1})", .GetString("GroupCode"), .GetString("GroupDescription")))
            LoadPropertyConvert(Of ComponentItemType, Integer)(_ItemTypeProperty, .GetInteger("ComponentItemTypeId"))
            LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
            ' Every fetched line starts ticked, so the user unticks the ones to leave out.
            LoadProperty(_IncludeProperty, True)
        End With
    End Sub

#End Region


End Class

<Serializable()> _
Public Class AssemblyReplaceWizardLineList
    Inherits Core.CalvefenBusinessListBase(Of AssemblyReplaceWizardLineList, AssemblyReplaceWizardLine)

#Region " Business Methods "


#End Region

#Region " Constructor "
    Private Sub New()
        ' require use of factory methods
    End Sub

#End Region

#Region "Factory Methods"

    Public Shared Function GetList(ByVal products As String, ByVal groups As String, ByVal sortcodes As String, ByVal productFrom As Integer) As AssemblyReplaceWizardLineList
        Return DataPortal.FetchChild(Of AssemblyReplaceWizardLineList)(products, groups, sortcodes, productFrom)
    End Function

#End Region

#Region "Data Access"
    Private Sub Child_Fetch(ByVal products As String, ByVal groups As String, ByVal sortcodes As String, ByVal productFrom As Integer)

        ' List change events are switched off while rows are added so bound views are not notified
        ' once per Add; the last statement switches them back on after the reader is closed.
        Me.RaiseListChangedEvents = False
        Using mgr = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = mgr.Connection.CreateCommand
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[ic].[getAssemblyReplaceWizardList]"
                ' The three filter strings go through the AddTableParameter extension, while
                ' productFrom is sent as a plain scalar.
                cmd.Parameters.AddTableParameter("@ProductId", products)
                cmd.Parameters.AddTableParameter("@GroupId", groups)
                cmd.Parameters.AddTableParameter("@SortCodeId", sortcodes)
                cmd.Parameters.AddWithValue("@ProductFrom", productFrom)

                Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())

                    While dr.Read

                        ' Rows are appended in the order the procedure returns them; an empty
                        ' result leaves an empty list.
                        Me.Add(AssemblyReplaceWizardLine.GetObject(dr))

                    End While

                End Using
            End Using
        End Using

        Me.RaiseListChangedEvents = True

    End Sub

#End Region


End Class

End Namespace
