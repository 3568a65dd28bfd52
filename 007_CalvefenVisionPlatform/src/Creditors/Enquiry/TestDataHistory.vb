' Supplier purchase history that lazily loads a header list and a line list for its Id and date
' range and caches them in CSLA managed fields. Each list is fetched on its first read, or after
' InvalidateData has cleared both to Nothing. The fetch uses the current Id, StartDate and
' EndDate, so a cached list keeps the values it was loaded with until InvalidateData runs. New
' instances default the date range to the last year.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Inventory

Namespace Creditors.Enquiry

    <Serializable()>
    Public Class TestDataHistory
        Inherits PurchaseTransactionHistory(Of TestDataHistory)

#Region " Business Methods "


        Private Shared ReadOnly _HeaderListProperty As PropertyInfo(Of TestDataHeaderInfoList) = _
            RegisterProperty(Of TestDataHeaderInfoList)(GetType(TestDataHistory), _
            New PropertyInfo(Of TestDataHeaderInfoList)("HeaderList"))
        ''' <summary>
        ''' Get the current associated <see cref="TestDataHistory">HeaderList</see>
        ''' </summary>
        Public ReadOnly Property HeaderList() As TestDataHeaderInfoList
            Get
                ' Refetches when the field was never loaded or has been cleared. Me.Id is passed
                ' as the supplier id.
                If Not FieldManager.FieldExists(_HeaderListProperty) OrElse ReadProperty(_HeaderListProperty) Is Nothing Then
                    LoadProperty(_HeaderListProperty, TestDataHeaderInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_HeaderListProperty)
            End Get
        End Property

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of TestDataLineInfoList) = _
            RegisterProperty(Of TestDataLineInfoList)(GetType(TestDataHistory), _
            New PropertyInfo(Of TestDataLineInfoList)("LineList"))
        ''' <summary>
        ''' Get the current associated <see cref="TestDataHistory">LineList</see>
        ''' </summary>
        Public ReadOnly Property LineList() As TestDataLineInfoList
            Get
                ' Same lazy pattern as HeaderList, fetching the line list for the same supplier
                ' and range.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, TestDataLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If
                Return GetProperty(_LineListProperty)
            End Get
        End Property

#End Region

#Region " Common "

#End Region

#Region " Factory Methods "
        Private Sub New()
            'limit direct creation
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastYear)
        End Sub

#End Region

#Region " Data Access "

        Protected Overrides Sub DataPortal_Create()
            ' Sets the default range before the base create runs, as the private constructor also
            ' does.
            LoadProperty(_DateRangeProperty, Enumerations.DateChoice.LastYear)
            MyBase.DataPortal_Create()
        End Sub

#End Region

        Public Overrides Sub InvalidateData()
            ' The typed Nothing selects the generic LoadProperty for each list field. The field
            ' stays present but empty, so the getters' Is Nothing test triggers a reload.
            LoadProperty(_HeaderListProperty, DirectCast(Nothing, TestDataHeaderInfoList))
            LoadProperty(_LineListProperty, DirectCast(Nothing, TestDataLineInfoList))
        End Sub

    End Class


End Namespace
