' Gives one account's saved transaction lines over a date range, using the Id, StartDate and
' EndDate it inherits. The list is fetched on the first read of LineList and then cached in the
' property field. InvalidateData empties that cache, so the next read fetches again with whatever
' Id and dates are current at that point.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core.Attributes


Namespace GeneralLedger.Enquiry

    ''' <summary>
    ''' The transaction history for an account
    ''' </summary>    
    <Serializable>
    Public NotInheritable Class AccountSavedTransactionHistory : Inherits AccountTransactionHistory(Of AccountSavedTransactionHistory)

#Region " Business Properties "


        Public ReadOnly Property LineList As AccountSavedTransactionLineInfoList
            Get
                ' Fetch when the field was never loaded or was reset to Nothing by InvalidateData,
                ' so later reads reuse the cached list instead of going back to the database.
                If Not FieldManager.FieldExists(_LineListProperty) OrElse ReadProperty(_LineListProperty) Is Nothing Then
                    LoadProperty(_LineListProperty, AccountSavedTransactionLineInfoList.GetList(Me.Id, Me.StartDate, Me.EndDate))
                End If

                Return GetProperty(_LineListProperty)
            End Get
        End Property
        Private Shared ReadOnly _LineListProperty As Csla.PropertyInfo(Of AccountSavedTransactionLineInfoList) = RegisterProperty(GetType(AccountSavedTransactionHistory), New Csla.PropertyInfo(Of AccountSavedTransactionLineInfoList)("LineList"))

#End Region

#Region " Constructor "

        ''' <summary>
        ''' Constructs a <see cref="AccountSavedTransactionHistory" /> object.
        ''' </summary>
        Public Sub New()
            ' New business logic
        End Sub

#End Region

#Region " Child Loaders "

        Public Overrides Sub InvalidateData()

            LoadProperty(_LineListProperty, Nothing)

        End Sub

#End Region

    End Class

End Namespace
