' Loads the orders to be cleansed for a set of filter values. GetList packs the filters into a
' serializable WizardCriteria and asks the CSLA data portal for a child fetch, which runs
' Child_Fetch. Child_Fetch calls the stored procedure [DR].[getOrdersToCleanse] and turns each
' returned row into a CleanseOrdersInfo item. The criteria object is the only thing carried
' between the two steps.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Extensions

Namespace Debtors

    <Serializable()> _
    Public Class CleanseOrdersInfoList
        Inherits BusinessListBase(Of CleanseOrdersInfoList, CleanseOrdersInfo)

#Region " Constructors "

        ''' <summary>
        ''' This signature takes territories before industries, but WizardCriteria's constructor
        ''' takes industries before territories. The call below swaps those two arguments to match,
        ''' so a change to either signature must keep each value going to the right slot.
        ''' OrderDateType arrives as an integer; for example, CleanseOrderDateType.Transaction
        ''' arrives as 0.
        ''' </summary>
        Public Shared Function GetList(ByVal Customers As String, ByVal Groups As String, ByVal SortCodes As String, ByVal Territories As String, ByVal Industries As String, ByVal OrderDateType As Integer, ByVal EndDate As Date, ByVal OrderStatus As String) As CleanseOrdersInfoList
            Return DataPortal.FetchChild(Of CleanseOrdersInfoList)(New WizardCriteria(Customers, Groups, SortCodes, Industries, Territories, OrderDateType, EndDate, OrderStatus))
        End Function

#End Region

#Region " Retrieval "

        Private Sub Child_Fetch(ByVal criteria As WizardCriteria)

            ' Change events are switched off while rows are added, so bound listeners are not
            ' notified once per row. They are switched back on after the reader, command and
            ' connection are disposed.
            RaiseListChangedEvents = False

            ' The connection manager, command and reader sit in nested Using blocks, so they are
            ' disposed in reverse order even when the procedure throws.
            Using MyConnectionManager = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using command As SqlCommand = MyConnectionManager.Connection.CreateCommand()
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[DR].[getOrdersToCleanse]"

                    ' The six string filters go through the platform's AddTableParameter
                    ' extension, each exactly as held by the criteria. Defaults such as "-2"
                    ' seeded by the wizard therefore reach the procedure unchanged.
                    command.Parameters.AddTableParameter("@CustomerId", criteria.Customers)
                    command.Parameters.AddTableParameter("@GroupId", criteria.Groups)
                    command.Parameters.AddTableParameter("@SortCodeId", criteria.SortCodes)
                    command.Parameters.AddTableParameter("@IndustryId", criteria.Industries)
                    command.Parameters.AddTableParameter("@TerritoryId", criteria.Territories)
                    command.Parameters.AddTableParameter("@OrderStatus", criteria.OrderStatus)

                    ' Date type and end date are passed as plain values, and the end date keeps
                    ' any time of day it carries.
                    command.Parameters.AddWithValue("@DateType", criteria.DateType)
                    command.Parameters.AddWithValue("@EndDate", criteria.EndDate)

                    Using edr As New ExtendedSafeDataReader(command.ExecuteReader)
                        ' Each row read becomes one item in read order. An empty result leaves the
                        ' list empty rather than Nothing.
                        Do While edr.Read()
                            Add(CleanseOrdersInfo.GetObject(edr))
                        Loop
                    End Using
                End Using
            End Using

            RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Supporting functions, subs, and classes "

        ''' <summary>
        ''' Immutable holder for the filter values. It is serializable so it can travel through the
        ''' data portal with the fetch request, and its fields are set only by the constructor.
        ''' </summary>
        <Serializable()> _
        Private Class WizardCriteria
            Inherits CriteriaBase

            Private _customers As String
            Public ReadOnly Property Customers() As String
                Get
                    Return _customers
                End Get
            End Property

            Private _groups As String
            Public ReadOnly Property Groups() As String
                Get
                    Return _groups
                End Get
            End Property

            Private _sortcodes As String
            Public ReadOnly Property SortCodes() As String
                Get
                    Return _sortcodes
                End Get
            End Property

            Private _territories As String
            Public ReadOnly Property Territories() As String
                Get
                    Return _territories
                End Get
            End Property

            Private _industries As String
            Public ReadOnly Property Industries() As String
                Get
                    Return _industries
                End Get
            End Property

            Private _datetype As Integer
            Public ReadOnly Property DateType() As Integer
                Get
                    Return _datetype
                End Get
            End Property

            Private _enddate As Date
            Public ReadOnly Property EndDate() As Date
                Get
                    Return _enddate
                End Get
            End Property

            Private _orderstatus As String
            Public ReadOnly Property OrderStatus() As String
                Get
                    Return _orderstatus
                End Get
            End Property

            ''' <summary>
            ''' Arguments are matched by position, so callers must pass industry before territory,
            ''' as GetList does.
            ''' </summary>
            Public Sub New(ByVal Customer As String, ByVal Group As String, ByVal SortCode As String, ByVal Industry As String, ByVal Territory As String, ByVal OrderDateType As Integer, ByVal OrderEndDate As Date, ByVal OrderStatus As String)
                _customers = Customer
                _groups = Group
                _sortcodes = SortCode
                _territories = Territory
                _industries = Industry
                _datetype = OrderDateType
                _enddate = OrderEndDate
                _orderstatus = OrderStatus
            End Sub
        End Class
#End Region

    End Class
End Namespace
