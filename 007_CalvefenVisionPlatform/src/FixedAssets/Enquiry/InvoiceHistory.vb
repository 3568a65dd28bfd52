' Invoice history for a fixed asset. Its line list is loaded lazily on first read from the
' inherited StartDate, EndDate and Id. InvalidateData clears the list so that the next read of
' LineList fetches it again.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Enquiry
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace FixedAssets.Enquiry

    <Serializable()>
    Public Class InvoiceHistory
        Inherits FixedAssetTransactionHistory(Of InvoiceHistory)
        Implements IInvalidateViewData

#Region " Business methods & properties "

#Region " Properties "

        Private Shared ReadOnly _LineListProperty As PropertyInfo(Of InvoiceLineInfoList) = RegisterProperty(Of InvoiceLineInfoList)(Function(c) c.LineList)
        Public ReadOnly Property LineList() As InvoiceLineInfoList
            Get
                ' ReadProperty checks the field without an authorization check, so the fetch runs
                ' only while the list is Nothing; after that, the cached list is returned.
                If MyBase.ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, InvoiceLineInfoList.GetList(MyBase.StartDate, MyBase.EndDate, Id))
                End If
                Return MyBase.GetProperty(_LineListProperty)
            End Get
        End Property

#End Region


        Public Overrides Sub InvalidateData() Implements IInvalidateViewData.InvalidateData
            Me.LoadProperty(_LineListProperty, DirectCast(Nothing, InvoiceLineInfoList))
        End Sub


#End Region

    End Class

End Namespace
