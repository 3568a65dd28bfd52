' Carries one archived statement for a customer: its date, the stored file bytes, whether it was
' printed or emailed, and the email address. Values are kept in plain fields filled once by
' Child_Fetch, which the data portal runs when GetObject is given a reader positioned on a row.
' The Customer text is looked up again each time it is read.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla

Namespace Debtors.Enquiry
<Serializable()>
Public Class StatementInfo
    Inherits CalvefenReadOnlyBase(Of StatementInfo)

#Region " Business Methods "

    Private _Id As Integer
    Public Overrides ReadOnly Property Id() As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _customerId As Integer

    Public ReadOnly Property CustomerId() As Integer
        Get
            Return _customerId
        End Get
    End Property
    ''' <summary>
    ''' Example: a customer with code C1 and name Main gives "C1 (Main)". An empty string is
    ''' returned when the lookup yields Nothing. Each read makes a new CustomerDetailInfo.GetObject
    ''' call.
    ''' </summary>
    Public ReadOnly Property Customer() As String
        Get
            Dim result As String
            Dim customerInfo As CustomerDetailInfo = CustomerDetailInfo.GetObject(Me.CustomerId)
            If customerInfo IsNot Nothing Then
                result = String.Format("{0} ({1})", customerInfo.Code, customerInfo.Name)
            Else
                result = String.Empty
            End If
            Return result
        End Get
    End Property

    Private _StatementDateProperty As Date
    Public ReadOnly Property StatementDate() As Date
        Get
            Return _StatementDateProperty
        End Get
    End Property

    Private _FileDataProperty As Byte()
    ''' <summary>
    ''' Returns the stored array itself, so any caller that changes its bytes changes what this
    ''' object holds.
    ''' </summary>
    Public ReadOnly Property FileData() As Byte()
        Get
            Return _FileDataProperty
        End Get
    End Property

    Private _PrintedProperty As Boolean
    Public ReadOnly Property Printed() As Boolean
        Get
            Return _PrintedProperty
        End Get
    End Property

    Private _EmailedProperty As Boolean
    Public ReadOnly Property Emailed() As Boolean
        Get
            Return _EmailedProperty
        End Get
    End Property

    Private _EmailAddressProperty As String
    Public ReadOnly Property EmailAddress() As String
        Get
            Return _EmailAddressProperty
        End Get
    End Property

#End Region

#Region " Factory Methods "


    Private Sub New()
        ' require use of factory methods
    End Sub

    Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As StatementInfo

        Return DataPortal.FetchChild(Of StatementInfo)(edr)

    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Copies each column into its field. StatementArchiveId becomes Id, and FileData is cast from
    ''' the raw column value to a byte array.
    ''' </summary>
    Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            _Id = .GetInteger("StatementArchiveId")
            _customerId = .GetInteger("CustomerId")
            _StatementDateProperty = .GetDateTime("StatementDate")
            _FileDataProperty = CType(.GetValue("FileData"), Byte())
            _PrintedProperty = .GetBoolean("Printed")
            _EmailedProperty = .GetBoolean("Emailed")
            _EmailAddressProperty = .GetString("EmailAddress")
        End With

    End Sub

#End Region


End Class
End Namespace
