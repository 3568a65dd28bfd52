' Loads one row of [ic].[PriceScale] by id as a read-only object exposing its id, description,
' active flag and currency. GetObject routes through the data portal to DataPortal_Fetch, which
' runs a parameterised SELECT. If a row comes back, it loads the properties, sets IsValid and
' keeps the currency id. The currency object itself is fetched only on the first read of Currency,
' using that stored id.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Inventory
<Serializable()>
Public Class PriceScaleDetailInfo
    Inherits CalvefenReadOnlyBase(Of PriceScaleDetailInfo)

#Region " Business Methods "

#Region " Properties "

    Private Shared ReadOnly IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return GetProperty(IdProperty)
        End Get
    End Property

    Private Shared ReadOnly DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
    Public ReadOnly Property Description As String
        Get
            Return GetProperty(DescriptionProperty)
        End Get
    End Property

    ''' <summary>
    ''' Set by DataPortal_Fetch and consumed by Currency's lazy load. It stays 0 when no row was
    ''' found.
    ''' </summary>
    Private _CurrencyId As Integer
    Private Shared ReadOnly CurrencyProperty As PropertyInfo(Of Common.CurrencyDetailInfo) = RegisterProperty(Of Common.CurrencyDetailInfo)(Function(c) c.Currency)
    Public ReadOnly Property Currency As Common.CurrencyDetailInfo
        Get
            ' FieldExists is false until the first read, so CurrencyDetailInfo.GetObject runs once
            ' and later reads return the loaded object.
            If Not FieldManager.FieldExists(CurrencyProperty) Then
                LoadProperty(CurrencyProperty, Common.CurrencyDetailInfo.GetObject(_CurrencyId))
            End If
            Return GetProperty(CurrencyProperty)
        End Get
    End Property

    ''' <summary>
    ''' Stays False when no row matches the id, letting callers tell a found scale from an empty
    ''' object whose properties keep their defaults.
    ''' </summary>
    Private _isValid As Boolean = False
    Public ReadOnly Property IsValid As Boolean
        Get
            Return _isValid
        End Get
    End Property

    Private Shared ReadOnly ActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Active)
    Public ReadOnly Property Active As Boolean
        Get
            Return GetProperty(ActiveProperty)
        End Get
    End Property

#End Region

#End Region

#Region " Constructors and Methods "

    Private Sub New()
        ' Prevent direct creation
    End Sub


#End Region

#Region " Shared Methods "

    Friend Shared Function GetObject(Id As Integer) As PriceScaleDetailInfo
        ' The id is wrapped in SingleCriteria so the data portal routes the call to the matching
        ' DataPortal_Fetch overload.
        Return DataPortal.Fetch(Of PriceScaleDetailInfo)(New SingleCriteria(Of PriceScaleDetailInfo, Integer)(Id))
    End Function

    Private Sub DataPortal_Fetch(criteria As SingleCriteria(Of PriceScaleDetailInfo, Integer))
        Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd = ctx.Connection.CreateCommand()
                cmd.CommandType = CommandType.Text
                ' Table and column names are fixed literals formatted into the text. The id itself
                ' is sent as the @PriceScaleId parameter.
                cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @PriceScaleId", "[ic].[PriceScale]", "PriceScaleId")
                cmd.Parameters.AddWithValue("@PriceScaleId", criteria.Value)

                Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                    With dr
                        ' Only the first row is read, and any further rows are ignored.
                        If .Read Then
                            _isValid = True
                            LoadProperty(IdProperty, .GetInteger("PriceScaleId"))
                            LoadProperty(DescriptionProperty, .GetString("Description"))
                            LoadProperty(ActiveProperty, .GetBoolean("IsActive"))
                            _CurrencyId = .GetInteger("CurrencyId")
                        End If
                    End With
                End Using
            End Using
        End Using
    End Sub

#End Region

End Class
End Namespace
