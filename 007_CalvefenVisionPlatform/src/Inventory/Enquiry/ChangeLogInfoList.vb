' Serves one change log list class for both products and structured products. GetList stores the
' caller's choice in a shared flag and calls the base GetList while holding a lock. LogType reads
' that flag to pick StructuredProduct or Product.
Namespace Inventory.Enquiry

    Public Class ChangeLogInfoList
        Inherits Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList)

#Region " Properties Definition "

        Private Shared _StructuredProductProperty As Boolean = False

        Private Shared ReadOnly _GetListLock As New Object()

#End Region

#Region " Properties "

        Private Shared ReadOnly Property StructuredProductProperty() As Boolean
            Get
                Return _StructuredProductProperty
            End Get
        End Property

        Protected Overrides ReadOnly Property LogType() As Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).ChangeLogTypes
            Get
                If StructuredProductProperty Then
                    Return Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).ChangeLogTypes.StructuredProduct
                Else
                    Return Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).ChangeLogTypes.Product
                End If
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New()
            ' require use of shared factory methods
        End Sub

#End Region

#Region " Shared Methods "

        Public Shared Shadows Function GetList(ByVal Id As Integer, ByVal StructuredProduct As Boolean) As Enquiry.ChangeLogInfoList
            ' The flag is shared by every instance, so the lock stops one caller from changing it
            ' between another caller setting it and running its base fetch.
            SyncLock _GetListLock
                _StructuredProductProperty = StructuredProduct
                Return Common.Enquiry.ChangeLogInfoList(Of ChangeLogInfoList).GetList(Id)
            End SyncLock
        End Function

#End Region

    End Class

End Namespace
