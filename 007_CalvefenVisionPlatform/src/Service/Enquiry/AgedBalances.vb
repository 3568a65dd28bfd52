' Turns rows of an aged balance result set into read-only description and amount lines, and can
' also build stand-alone lines from computed decimals. AgedBalanceInfoList.GetList hands the
' caller's reader to its Child_Fetch, which calls AgedBalanceInfo.GetObject once per row; each
' item copies the Id, Description and Total columns of the current row. NewTotalBalanceLine and
' NewRemainingCreditLine reach the second Child_Fetch overload instead, so they never touch a
' reader.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla
Imports System.Text
Imports Calvefen.Vision.Platform.Core.Enumerations


Namespace Service.Enquiry
    <Serializable()> _
    Public Class AgedBalanceInfo
        Inherits CalvefenReadOnlyBase(Of AgedBalanceInfo)

#Region " Business Methods "
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Amount is nullable because the reader path reads the Total column with
        ''' GetNullableDecimal; the two built lines always carry a value.
        ''' </summary>
        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Nullable(Of Decimal)) = RegisterProperty(Of Nullable(Of Decimal))(Function(c) c.Amount)

        Public ReadOnly Property Amount() As Nullable(Of Decimal)
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property


#End Region

#Region " Constructor "

        Private Sub New()
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Reads only the reader's current row; moving the reader forward is left to the list's
        ''' loop.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As AgedBalanceInfo
            Return DataPortal.FetchChild(Of AgedBalanceInfo)(dr)
        End Function

        ''' <summary>
        ''' Supplies a fixed Id and label with the caller's amount; DataPortal.FetchChild routes the
        ''' three arguments to the Child_Fetch overload whose parameters match them.
        ''' </summary>
        Friend Shared Function NewTotalBalanceLine(ByVal value As Decimal) As AgedBalanceInfo
            Return DataPortal.FetchChild(Of AgedBalanceInfo)(5, "Total Balance", value)
        End Function

        Friend Shared Function NewRemainingCreditLine(ByVal value As Decimal) As AgedBalanceInfo
            Return DataPortal.FetchChild(Of AgedBalanceInfo)(7, "Remaining Credit", value)
        End Function

#End Region

#Region " Data Access "

        Private Sub Child_Fetch(ByVal dr As ExtendedSafeDataReader)
            With dr
                LoadProperty(_IdProperty, .GetInteger("Id"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_AmountProperty, .GetNullableDecimal("Total"))
            End With
        End Sub

        ''' <summary>
        ''' Loads the same three properties as the reader overload, so built lines and data rows
        ''' look alike to consumers.
        ''' </summary>
        Private Sub Child_Fetch(ByVal Id As Integer, ByVal Description As String, ByVal value As Decimal)
            LoadProperty(_IdProperty, Id)
            LoadProperty(_DescriptionProperty, Description)
            LoadProperty(_AmountProperty, value)
        End Sub

#End Region

    End Class

    <Serializable()> _
    Public Class AgedBalanceInfoList
        Inherits CalvefenReadOnlyListBase(Of AgedBalanceInfoList, AgedBalanceInfo)

#Region " Constructor "

        Private Sub New()
            'Do not allow new instances of this class
        End Sub

        ''' <summary>
        ''' Reads the current result set of the service request's financial enquiry; the caller
        ''' owns the reader and its position.
        ''' </summary>
        Friend Shared Function GetList(ByVal serviceRequestId As Integer, ByVal edr As ExtendedSafeDataReader) As AgedBalanceInfoList
            Return DataPortal.FetchChild(Of AgedBalanceInfoList)(edr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Unlocks the list for Add and mutes per-item change notifications while loading, then
        ''' restores both; an empty result set leaves the list empty and locked again.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            ' Read stops at the end of the current result set and never moves to the next one, so
            ' the caller decides which set this list consumes.
            While edr.Read()
                Me.Add(AgedBalanceInfo.GetObject(edr))
            End While

            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True
        End Sub

#End Region

    End Class
End Namespace
