' Represents one row of a transaction search result, loaded from a data reader and exposed
' read-only apart from a Selected flag the user can toggle. GetObject fetches the row as a child
' through the data portal, which calls Child_Fetch to map the reader's current row onto the
' managed properties. Two display values, TransactionTypeName and Reference, are computed from
' other properties rather than loaded.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Extensions

Namespace ContactManagement.Transaction

    <Serializable()>
    Public Class TransactionFinderInfo
        Inherits CalvefenGeneralBusinessBase(Of TransactionFinderInfo)

#Region " Business Properties and Methods "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Loaded from the TransactionId column.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of Enumerations.TransactionType) = RegisterProperty(Of Enumerations.TransactionType)(Function(c) c.TransactionType)
        Public ReadOnly Property TransactionType() As Enumerations.TransactionType
            Get
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property

        Public ReadOnly Property TransactionTypeName As String
            Get
                ' The "g" format turns the enum value into its member name, or into its number
                ' when the value is not a defined member; ToFriendlyName then reshapes that text
                ' for display.
                Return String.Format("{0:g}", Me.TransactionType).ToFriendlyName
            End Get
        End Property

        Private Shared ReadOnly _AccountProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Account)
        Public ReadOnly Property Account() As String
            Get
                Return GetProperty(_AccountProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionDateProperty As PropertyInfo(Of Date?) = RegisterProperty(Of Date?)(Function(c) c.TransactionDate)
        Public ReadOnly Property TransactionDate() As Date?
            Get
                Return GetProperty(_TransactionDateProperty)
            End Get
        End Property

        Private Shared ReadOnly _TransactionNumber As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TransactionNumber)
        Public ReadOnly Property TransactionNumber As String
            Get
                Return GetProperty(_TransactionNumber)
            End Get
        End Property

        <Obsolete("Use Description property")>
        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)

        ''' <summary>
        ''' Returns Description; the registered reference field is never loaded by Child_Fetch, so
        ''' reading it directly would give nothing useful.
        ''' </summary>
        Public ReadOnly Property Reference() As String
            Get
                Return Me.Description
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        Private Shared ReadOnly _TotalProperty As PropertyInfo(Of Decimal?) = RegisterProperty(Of Decimal?)(Function(c) c.Total)
        Public ReadOnly Property Total() As Decimal?
            Get
                Return GetProperty(_TotalProperty)
            End Get
        End Property

        Private Shared ReadOnly _SelectedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Selected)
        ''' <summary>
        ''' The only writable property; SetProperty marks the row changed and raises a change
        ''' notification, so a bound list sees the toggle.
        ''' </summary>
        Public Property Selected() As Boolean
            Get
                Return GetProperty(_SelectedProperty)
            End Get
            Set(value As Boolean)
                SetProperty(_SelectedProperty, value)
            End Set
        End Property


#End Region

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Called once per reader row by TransactionFinderInfoList while it loops, so the reader
        ''' must already be positioned on the row to read.
        ''' </summary>
        Friend Shared Function GetObject(edr As ExtendedSafeDataReader) As TransactionFinderInfo
            Return DataPortal.FetchChild(Of TransactionFinderInfo)(edr)
        End Function

        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                LoadProperty(_IdProperty, .GetInteger("TransactionId"))
                ' A null AccountCode gives an empty Account. Otherwise code and description are
                ' joined, so AccountCode "C100" with AccountDescription "Cash" gives "C100
                ' (Cash)".
                LoadProperty(_AccountProperty, If(edr.IsDBNull("AccountCode"), "", String.Format("{0} ({1})", .GetString("AccountCode"), .GetString("AccountDescription"))))
                LoadProperty(_TransactionTypeProperty, .GetEnum(Of Enumerations.TransactionType)("TransactionTypeId"))
                ' Description feeds both the Description property and the Reference property.
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                ' Date and total go into nullable properties, so rows without them keep Nothing
                ' rather than a default value.
                LoadProperty(_TransactionDateProperty, .GetNullableDateTime("TransactionDate"))
                LoadProperty(_TotalProperty, .GetNullableDecimal("TransactionTotal"))
                LoadProperty(_TransactionNumber, .GetString("TransactionNumber"))
            End With

        End Sub

#End Region

    End Class

End Namespace
