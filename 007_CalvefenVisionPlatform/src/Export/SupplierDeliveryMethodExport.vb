Imports Calvefen.Vision.Platform.Import
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Export
''' <summary>
''' Supplier delivery method export. Each read of ImportClass builds a new
''' SupplierDeliveryMethodImportBase.
''' </summary>
Public Class SupplierDeliveryMethodExport
    Inherits CalvefenExportBase(Of SupplierDeliveryMethodExportInfoList, SupplierDeliveryMethodExportInfo)

    Public Overrides ReadOnly Property ImportClass() As ImportBase
        Get
            Return New SupplierDeliveryMethodImportBase()
        End Get
    End Property

    Public Overrides ReadOnly Property CanAccessView() As Boolean
        Get
            ' Access is checked against the full name of SupplierExport rather than this class, so
            ' the permission for supplier export decides whether this view is shown.
            Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(SupplierExport).FullName)
        End Get
    End Property
End Class

''' <summary>
''' Read-only row for one supplier delivery method, described to the component model through
''' CalvefenTypeDescriptionProvider.
''' </summary>
<System.ComponentModel.TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of SupplierDeliveryMethodExportInfo)))> _
Public Class SupplierDeliveryMethodExportInfo
    Inherits CalvefenReadOnlyBase(Of SupplierDeliveryMethodExportInfo)

#Region " Business Properties & Methods "

    ''' <summary>
    ''' Only Id is a registered managed property. The remaining values are plain private fields
    ''' filled directly in Child_Fetch.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property

    Private _Supplier As String
    Public ReadOnly Property Supplier() As String
        Get
            Return _Supplier
        End Get
    End Property

    Private _SupplierName As String
    Public ReadOnly Property SupplierName() As String
        Get
            Return _SupplierName
        End Get
    End Property

    Private _DeliveryMethod As String
    Public ReadOnly Property DeliveryMethod() As String
        Get
            Return _DeliveryMethod
        End Get
    End Property

    Private _DeliveryMethodDescription As String
    Public ReadOnly Property DeliveryMethodDescription() As String
        Get
            Return _DeliveryMethodDescription
        End Get
    End Property

    Private _AccountNumber As String
    Public ReadOnly Property AccountNumber() As String
        Get
            Return _AccountNumber
        End Get
    End Property

    Private _Priority As Integer
    Public ReadOnly Property Priority() As Integer
        Get
            Return _Priority
        End Get
    End Property

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Public parameterless constructor; rows are built from a reader through GetObject.
    ''' </summary>
    Public Sub New()
    End Sub

    ' Used for our DataView Cursor Selection
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierDeliveryMethodExportInfo
        ' FetchChild creates the row and calls Child_Fetch with the same reader. The reader must
        ' already be positioned on a row, which the list's Read loop guarantees.
        Return DataPortal.FetchChild(Of SupplierDeliveryMethodExportInfo)(dr)
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Reads the current record by column name. A view whose column names differ from these will
    ''' fail here.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
        With edr
            ' The row's Id comes from the SupplierDeliveryMethodId column.
            LoadProperty(_IdProperty, .GetInteger("SupplierDeliveryMethodId"))
            _Supplier = .GetString("Supplier")
            _SupplierName = .GetString("SupplierName")
            _DeliveryMethod = .GetString("DeliveryMethod")
            _DeliveryMethodDescription = .GetString("DeliveryMethodDescription")
            _AccountNumber = .GetString("AccountNumber")
            ' Priority is read as an integer, unlike the other values, which are all strings.
            _Priority = .GetInteger("Priority")
        End With
    End Sub

#End Region

End Class

''' <summary>
''' Read-only list holding one SupplierDeliveryMethodExportInfo per row of
''' [cr].[SupplierDeliveryMethodExport].
''' </summary>
Public Class SupplierDeliveryMethodExportInfoList
    Inherits CalvefenReadOnlyListBase(Of SupplierDeliveryMethodExportInfoList, SupplierDeliveryMethodExportInfo)

#Region " Methods "
    ''' <summary>
    ''' Private constructor, so the list is created only by the data portal.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region " Data Access "

    ''' <summary>
    ''' The list is unlocked and change notifications are suppressed while rows are added, so bound
    ''' views receive no per-row events.
    ''' </summary>
    Private Sub DataPortal_Fetch()
        ' call base to initialise the list
        MyBase.IsReadOnly = False
        MyBase.RaiseListChangedEvents = False
        Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

            Using cmd = cm.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Uses the report timeout, because the whole export view is read in one query.
                cmd.CommandTimeout = Database.DefaultReportCommandTimeOut

                cmd.CommandText = String.Format("SELECT * from {0}", "[cr].[SupplierDeliveryMethodExport]")
                ' Each Read advances the wrapped reader, so every GetObject call sees exactly one
                ' record.
                Using edr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                    While edr.Read()
                        Me.Add(SupplierDeliveryMethodExportInfo.GetObject(edr))
                    End While
                End Using

            End Using
        End Using
        ' The list is locked again and notifications are restored only after the last row is
        ' added.
        MyBase.IsReadOnly = True
        MyBase.RaiseListChangedEvents = True

    End Sub
#End Region

End Class
End Namespace
