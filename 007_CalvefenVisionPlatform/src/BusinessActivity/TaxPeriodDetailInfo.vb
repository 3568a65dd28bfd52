' Loads one tax period, together with the description of its tax year, into a read-only
' serializable object through the CSLA data portal. GetObject wraps the id in a SingleCriteria and
' calls DataPortal.Fetch, which creates the object with the private constructor and runs
' DataPortal_Fetch. That method joins TaxPeriod to TaxYear in the platform database and copies the
' matching row into the private fields. The properties only return those fields, and IsValid shows
' whether a row was found.
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Csla

Namespace BusinessActivity

''' <summary>
''' The data portal needs the object to be serializable so it can move it between the client and the
''' server side.
''' </summary>
<Serializable()>
Public Class TaxPeriodDetailInfo
    Inherits CalvefenReadOnlyBase(Of TaxPeriodDetailInfo)

#Region " Descriptive properties "
    Private _Id As Integer
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return _Id
        End Get
    End Property

    Private _TaxYearId As Integer
    Public ReadOnly Property TaxYearId() As Integer
        Get
            Return _TaxYearId
        End Get
    End Property

    ''' <summary>
    ''' Holds the TaxYear row's Description column, read through the TaxYearDescription alias, not a
    ''' number parsed from dates.
    ''' </summary>
    Private _Year As String
    Public ReadOnly Property Year() As String
        Get
            Return _Year
        End Get
    End Property

    Private _Description As String
    Public ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

#End Region

    Private _StartDate As Date
    Public ReadOnly Property StartDate() As Date
        Get
            Return _StartDate
        End Get
    End Property

    Private _EndDate As Date
    Public ReadOnly Property EndDate() As Date
        Get
            Return _EndDate
        End Get
    End Property

    Private _IsClosed As Boolean
    Public ReadOnly Property IsClosed() As Boolean
        Get
            Return _IsClosed
        End Get
    End Property

    Private _Tax As Boolean
    Public ReadOnly Property Tax() As Boolean
        Get
            Return _Tax
        End Get
    End Property

    Private _Payroll As Boolean
    Public ReadOnly Property Payroll() As Boolean
        Get
            Return _Payroll
        End Get
    End Property

    Private _WithHolding As Boolean
    Public ReadOnly Property WithHolding() As Boolean
        Get
            Return _WithHolding
        End Get
    End Property

    Private _PeriodNumber As Integer
    Public ReadOnly Property PeriodNumber() As Integer
        Get
            Return _PeriodNumber
        End Get
    End Property

    ''' <summary>
    ''' Set only inside the read loop, so it stays False when no row matches the id; the other
    ''' fields then keep their defaults (0, Nothing, False and the minimum Date).
    ''' </summary>
    Private _IsValid As Boolean = False
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _IsValid
        End Get
    End Property

    ''' <summary>
    ''' Private, so instances come only from GetObject through the data portal.
    ''' </summary>
    Private Sub New()
        ' make fetch / direct create only
    End Sub

    ''' <summary>
    ''' For example, GetObject(42) fetches TaxPeriodId 42. A missing id comes back as an object with
    ''' IsValid False.
    ''' </summary>
    Public Shared Function GetObject(ByVal Id As Integer) As TaxPeriodDetailInfo
        Return DataPortal.Fetch(Of TaxPeriodDetailInfo)(New SingleCriteria(Of TaxPeriodDetailInfo, Integer)(Id))
    End Function


#Region " Data Access "


    ''' <summary>
    ''' Retrieves the read only info object
    ''' </summary>
    ''' <param name="criteria"></param>
    ''' <remarks></remarks>
    Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of TaxPeriodDetailInfo, Integer))

        Using cn = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cm = cn.Connection.CreateCommand
                cm.CommandType = CommandType.Text
                ' Description and TaxYearId are prefixed with TP because both joined tables have
                ' those columns. The year's Description is aliased to TaxYearDescription so the
                ' reader can tell it apart from the period's own Description.
                cm.CommandText = String.Format("SELECT {0},TP.{1},{2},{3}," &
                            "{4},{5},{6},{7}, " &
                            "TP.{8},TP.{9}," &
                            "TY.{10} AS TaxYearDescription " &
                            "FROM {11} TP" &
                            " INNER JOIN {12} TY " &
                            "  ON TY.{13} = TP.{14}" &
                            " WHERE {15}=@Id",
                            "TaxPeriodId",
                            "Description",
                            "StartDate",
                            "EndDate",
                            "IsClosed",
                            "Tax",
                            "Payroll",
                            "WithHolding",
                            "TaxYearId",
                            "PeriodNumber",
                            "Description",
                            "[ba].[TaxPeriod]",
                            "[ba].[TaxYear]",
                            "TaxYearId",
                            "TaxYearId",
                            "TaxPeriodId")

                ' The id is passed as a parameter instead of being formatted into the SQL text.
                cm.Parameters.AddWithValue("@Id", criteria.Value)

                Using dr As New ExtendedSafeDataReader(cm.ExecuteReader)
                    ' Each row overwrites the fields, so if more than one row came back, the last
                    ' one would win. Filtering on the period id normally gives at most one row.
                    While dr.Read
                        _IsValid = True
                        _Id = dr.GetInteger("TaxPeriodId")
                        _TaxYearId = dr.GetInteger("TaxYearId")
                        _Year = dr.GetString("TaxYearDescription")
                        _Description = dr.GetString("Description")
                        _PeriodNumber = dr.GetInteger("PeriodNumber")
                        _StartDate = dr.GetDateTime("StartDate")
                        _EndDate = dr.GetDateTime("EndDate")
                        _IsClosed = dr.GetBoolean("IsClosed")
                        _Tax = dr.GetBoolean("Tax")
                        _Payroll = dr.GetBoolean("Payroll")
                        _WithHolding = dr.GetBoolean("WithHolding")
                    End While
                End Using

            End Using
        End Using

    End Sub


#End Region

End Class

End Namespace
