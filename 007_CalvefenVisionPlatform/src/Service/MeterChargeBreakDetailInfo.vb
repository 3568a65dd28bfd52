Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Service

    ''' <summary>
    ''' Represents the detail of a <see cref="MeterChargeBreak"/>
    ''' entry in the database.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class MeterChargeBreakDetailInfo
        Inherits CalvefenReadOnlyBase(Of MeterChargeBreakDetailInfo)

#Region " Business Methods "

#Region " Properties "

        ''' <summary>
        ''' Returns the unique identifier for the <see cref="MeterChargeBreak"/>
        ''' entry.
        ''' </summary>
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Returns the parent meter id.
        ''' </summary>
        Private ReadOnly Property MeterId As Integer
            Get
                Return GetProperty(_MeterIdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Loaded from the row but never exposed outside this class.
        ''' </summary>
        Private Shared ReadOnly _MeterIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.MeterId)

        ''' <summary>
        ''' Returns the quantity of the <see cref="MeterChargeBreak"/>
        ''' entry.
        ''' </summary>
        Public ReadOnly Property Quantity As Decimal
            Get
                ' Holds the value as stored. Unlike the editable line, nothing rounds it here.
                Return GetProperty(_QuantityProperty)
            End Get
        End Property
        Private Shared ReadOnly _QuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Quantity)

        ''' <summary>
        ''' Returns the charge of the <see cref="MeterChargeBreak"/>
        ''' entry.
        ''' </summary>
        Public ReadOnly Property Charge As Decimal
            Get
                Return GetProperty(_ChargeProperty)
            End Get
        End Property
        Private Shared ReadOnly _ChargeProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Charge)

        ''' <summary>
        ''' Gets the variance. This is the difference between the 
        ''' quantity which is the start of the range and the maximum quantity 
        ''' which can be manually entered while this line is in effect.
        ''' </summary>
        Public ReadOnly Property Variance As Decimal
            Get
                ' GetChargeBreakUnitCharge subtracts this from Quantity to move the line's start
                ' earlier. A line at 100 with variance 5 applies from 95.
                Return GetProperty(_VarianceProperty)
            End Get
        End Property
        Private Shared ReadOnly _VarianceProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.Variance)

        ''' <summary>
        ''' Returns the <see cref="MeterChargeBreak"/>
        ''' entry sort order.
        ''' </summary>
        Public ReadOnly Property SortOrder As Integer
            Get
                ' Holds the stored column value, read from the database. The editable
                ' MeterChargeBreak works its SortOrder out from list position instead.
                Return GetProperty(_SortOrderProperty)
            End Get
        End Property
        Private Shared ReadOnly _SortOrderProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SortOrder)

#End Region

#End Region

#Region " Construction "

        ''' <summary>
        ''' Creates a new instance of the <see cref="MeterChargeBreakDetailInfo"/>
        ''' type.
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

#Region " Child Data Access "

        ''' <summary>
        ''' Fetches an existing <see cref="MeterChargeBreakDetailInfo"/> entry
        ''' from the data reader.
        ''' </summary>
        Friend Shared Function GetObject(dr As ExtendedSafeDataReader) As MeterChargeBreakDetailInfo
            ' Reads only the current row of the reader; the caller advances it.
            Return DataPortal.FetchChild(Of MeterChargeBreakDetailInfo)(dr)
        End Function

        ''' <summary>
        ''' Loads an existing <see cref="MeterChargeBreakDetailInfo"/> entry
        ''' from the data reader.
        ''' </summary>
        Private Sub Child_Fetch(edr As ExtendedSafeDataReader)

            With edr
                ' The column names must match [sv].[MeterChargeBreak], because the list fetch uses
                ' SELECT *.
                LoadProperty(_IdProperty, .GetInteger("MeterChargeBreakId"))
                LoadProperty(_MeterIdProperty, .GetInteger("MeterId"))
                LoadProperty(_QuantityProperty, .GetDecimal("Quantity"))
                LoadProperty(_ChargeProperty, .GetDecimal("Charge"))
                LoadProperty(_VarianceProperty, .GetDecimal("Variance"))
                LoadProperty(_SortOrderProperty, .GetInteger("SortOrder"))
            End With

        End Sub

#End Region

#End Region

    End Class

End Namespace
