' Holds one read-only aged balance line with an integer Id, a description and an amount. Lines are
' built either from the current data reader row through GetObject, or from fixed values for the
' two summary lines. Both routes call DataPortal.FetchChild, which runs the Child_Fetch overload
' whose parameters match the arguments. That overload fills the properties with LoadProperty,
' since they have no setters.
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Extensions
Imports CSLA

Namespace Debtors.Enquiry

    <Serializable()> _
    Public Class AgedBalanceInfo
        Inherits CalvefenReadOnlyBase(Of AgedBalanceInfo)

#Region "Constructors"

        ''' <summary>
        ''' Private so that instances come only from the data portal factories below, which need a
        ''' parameterless constructor.
        ''' </summary>
        Private Sub New()

            ' To be called from Object Factory methods

        End Sub

#End Region

#Region "Properties"

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each registered PropertyInfo backs one property, and GetProperty and LoadProperty read
        ''' and write the stored value through it.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Description As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property
        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)

        Public ReadOnly Property Amount As Decimal
            Get
                Return GetProperty(_AmountProperty)
            End Get
        End Property
        Private Shared ReadOnly _AmountProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Amount)

#End Region

#Region "Factory Methods"

        ''' <summary>
        ''' Reads only the current row, so the caller must already have advanced the reader with
        ''' Read.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As AgedBalanceInfo

            Return DataPortal.FetchChild(Of AgedBalanceInfo)(dr)

        End Function

#End Region

#Region "Child Data Access"

        ''' <summary>
        ''' Builds the summary line with Id 5. AgedBalanceInfoList passes in the sum of the lines
        ''' whose Id is 4 or less.
        ''' </summary>
        Friend Shared Function NewTotalBalanceLine(ByVal value As Decimal) As AgedBalanceInfo

            Return DataPortal.FetchChild(Of AgedBalanceInfo)(5, "Total Balance", value)

        End Function

        Friend Shared Function NewRemainingCreditLine(ByVal value As Decimal) As AgedBalanceInfo

            Return DataPortal.FetchChild(Of AgedBalanceInfo)(7, "Remaining Credit", value)

        End Function

        Private Sub Child_Fetch(dr As ExtendedSafeDataReader)

            ' Load all properties
            With dr
                ' Maps the AgePeriod, AgeDescription and OutstandingTotal columns to Id,
                ' Description and Amount.
                LoadProperty(_IdProperty, .GetInteger("AgePeriod"))
                LoadProperty(_DescriptionProperty, .GetString("AgeDescription"))
                LoadProperty(_AmountProperty, .GetDecimal("OutstandingTotal"))
            End With

        End Sub

        Private Sub Child_Fetch(Id As Integer, Description As String, value As Decimal)

            ' Load the properties
            LoadProperty(_IdProperty, Id)
            LoadProperty(_DescriptionProperty, Description)
            LoadProperty(_AmountProperty, value)

        End Sub

#End Region

    End Class

End Namespace
