Imports Csla

Namespace FixedAssets
    ''' <summary>
    ''' Read-only snapshot of a saved depreciation method line.
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class DepreciationMethodLineDetailInfo
        Inherits Core.CalvefenReadOnlyBase(Of DepreciationMethodLineDetailInfo)

#Region " Properties "

        ''' <summary>
        ''' Id overrides the base member and is filled from the DepreciationMethodLineId column, so
        ''' it identifies the line row rather than the method it belongs to.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Unlike the editable line, the period number here is the stored column, not a position in
        ''' a list.
        ''' </summary>
        Private Shared ReadOnly _PeriodNumberProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.PeriodNumber)
        Public ReadOnly Property PeriodNumber As Integer
            Get
                Return GetProperty(_PeriodNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _UnitsInPeriodProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.UnitsInPeriod)
        ''' <summary>
        ''' Units are loaded as a Decimal exactly as stored; no rounding or range check is applied
        ''' on the way in.
        ''' </summary>
        Public ReadOnly Property UnitsInPeriod As Decimal
            Get
                Return GetProperty(_UnitsInPeriodProperty)
            End Get
        End Property

        Private Shared ReadOnly _DepreciationPercentageProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.DepreciationPercentage)
        ''' <summary>
        ''' The percentage is likewise taken verbatim from its column, so any scale it uses is the
        ''' one the table stores.
        ''' </summary>
        Public ReadOnly Property DepreciationPercentage As Decimal
            Get
                Return GetProperty(_DepreciationPercentageProperty)
            End Get
        End Property
#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' The private constructor means instances are created only by the data portal through
        ''' GetObject.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The portal runs Child_Fetch on whatever row the reader is on now, so the caller must
        ''' call Read first; this method never advances the reader.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As DepreciationMethodLineDetailInfo
            Return DataPortal.FetchChild(Of DepreciationMethodLineDetailInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Columns are read by name from a SELECT *, so renaming them in DepreciationMethodLine
        ''' breaks this fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            ' LoadProperty sets the fields directly, which a read-only object needs because it
            ' exposes no setters.
            With edr
                LoadProperty(_IdProperty, .GetInteger("DepreciationMethodLineId"))
                LoadProperty(_PeriodNumberProperty, .GetInteger("PeriodNumber"))
                LoadProperty(_UnitsInPeriodProperty, .GetDecimal("UnitsInPeriod"))
                LoadProperty(_DepreciationPercentageProperty, .GetDecimal("DepreciationPercentage"))
            End With
        End Sub

#End Region

    End Class


End Namespace
