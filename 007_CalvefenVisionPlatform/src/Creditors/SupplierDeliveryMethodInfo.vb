' Read-only CSLA child object that describes one delivery method offered by a supplier and is
' built from a single data reader row. SupplierDeliveryMethodInfoList calls GetObject for each
' row. The data portal routes that call to Child_Fetch, which loads every property from a named
' column. In that list's query, Code, Description and CutOffTime come from the joined delivery
' method table. The cut-off time is kept both as a nullable TimeSpan and as a formatted display
' string.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core

Namespace Creditors

    <Serializable()> _
    Public NotInheritable Class SupplierDeliveryMethodInfo : Inherits CalvefenReadOnlyBase(Of SupplierDeliveryMethodInfo)
#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Id is loaded from the DeliveryMethodId column, so it always equals DeliveryMethod.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Supplier)
        Public ReadOnly Property Supplier As Integer
            Get
                Return GetProperty(_SupplierProperty)
            End Get
        End Property

        Private Shared ReadOnly _AccountNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AccountNumber)
        Public ReadOnly Property AccountNumber As String
            Get
                Return GetProperty(_AccountNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _DeliveryMethodProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DeliveryMethod)
        Public ReadOnly Property DeliveryMethod As Integer
            Get
                Return GetProperty(_DeliveryMethodProperty)
            End Get
        End Property

        Private Shared _PriorityProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Priority)
        Public ReadOnly Property Priority As Integer
            Get
                Return GetProperty(_PriorityProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code)
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Holds no value when the row's CutOffTime is DBNull.
        ''' </summary>
        Private Shared ReadOnly _CutOffTimeProperty As PropertyInfo(Of Nullable(Of TimeSpan)) = RegisterProperty(Of Nullable(Of TimeSpan))(Function(c) c.CutOffTime)
        Public ReadOnly Property CutOffTime As Nullable(Of TimeSpan)
            Get
                Return GetProperty(_CutOffTimeProperty)
            End Get
        End Property

        ''' <summary>
        ''' Loaded only when CutOffTime is present; for a null cut-off this property is never set by
        ''' Child_Fetch.
        ''' </summary>
        Private Shared ReadOnly _CutOffTimeAsStringProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CutOffTimeAsString)
        Public ReadOnly Property CutOffTimeAsString As String
            Get
                Return GetProperty(_CutOffTimeAsStringProperty)
            End Get
        End Property

#End Region

#End Region

#Region " Constructor "

        Private Sub New()
            ' require use of factory methods
        End Sub

#End Region

#Region " Shared Factory Methods "

        ''' <summary>
        ''' The reader must already be positioned on a row; this object reads only that row and does
        ''' not advance the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierDeliveryMethodInfo
            Return DataPortal.FetchChild(Of SupplierDeliveryMethodInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Every column named here must be present in the caller's result set, or the read fails.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("DeliveryMethodId"))
            LoadProperty(_SupplierProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_AccountNumberProperty, edr.GetString("AccountNumber"))
            LoadProperty(_DeliveryMethodProperty, edr.GetInteger("DeliveryMethodId"))
            LoadProperty(_PriorityProperty, edr.GetInteger("Priority"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_DescriptionProperty, edr.GetString("Description"))
            LoadProperty(_CutOffTimeProperty, edr.GetNullableTimeSpan("CutOffTime"))

            ' The string form is built only for a non-null cut-off, so GetValueOrDefault below
            ' never falls back to zero.
            If Not edr.IsDBNull("CutOffTime") Then
                ' The TimeSpan is added to today's midnight to get a DateTime that can use the
                ' time format; a cut-off of 17:30 gives today at 17:30, which is then formatted
                ' with PlatformCultureInfo.CurrentTimeFormat.
                LoadProperty(_CutOffTimeAsStringProperty, DateTime.Today.Add(edr.GetNullableTimeSpan("CutOffTime").GetValueOrDefault).ToString(PlatformCultureInfo.CurrentTimeFormat))
            End If

        End Sub

#End Region

    End Class

End Namespace
