' Provides read-only details of a debtor industry (id, code, description and active flag), loaded
' from the dr.Industry table. An instance can be obtained by id, or by code, which first looks up
' the id and then fetches by that id. IsValid tells callers whether a matching row was found,
' because a missing row still returns an object.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient

Namespace Debtors

    <Serializable()>
    Public Class IndustryDetailInfo
        Inherits CalvefenReadOnlyBase(Of IndustryDetailInfo)

#Region " Shared Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = _
      RegisterProperty(Of Integer)(Function(c) c.Id)

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = _
         RegisterProperty(Of String)(Function(c) c.Code)

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = _
                            RegisterProperty(Of String)(Function(c) c.Description)

        Private Shared ReadOnly _ActiveProperty As PropertyInfo(Of Boolean) = _
                                    RegisterProperty(Of Boolean)(Function(c) c.Active)

#End Region

#Region " Properties "

        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' Stays False unless DataPortal_Fetch reads a row. It is the only way to tell a missing
        ''' industry from a real one.
        ''' </summary>
        Private _isValid As Boolean = False
        Public ReadOnly Property Code() As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' When this is False, Id is 0, Code and Description hold the default for String, and
        ''' Active is False.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property
        Public ReadOnly Property Active() As Boolean
            Get
                Return GetProperty(_ActiveProperty)
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
            'require use of factory methods
        End Sub

#End Region

#Region " Shared Factory Methods "

        Public Shared Function GetObject(ByVal Id As Integer) As IndustryDetailInfo

            ' An id with no matching row still returns an object, with IsValid set to False.
            Return DataPortal.Fetch(Of IndustryDetailInfo)(New SingleCriteria(Of IndustryDetailInfo, Integer)(Id))

        End Function
        Public Shared Function GetObject(ByVal code As String) As IndustryDetailInfo

            ' Looks up the id for the code with a parameterised query. When no row matches, the
            ' Nothing result becomes 0 and is fetched like any other id, so an unknown code
            ' returns an object with IsValid False, unless a row with IndustryId 0 exists. If
            ' several rows share the code, the id comes from whichever row the scalar command
            ' returns.
            Return GetObject(ScalarCommand.Execute(Of Integer?)(String.Format("SELECT {0} FROM {1}
                                                  WHERE {2} = @Code", "IndustryId", _
                                                  "[dr].[Industry]", "Code"), _
                                                  "@Code", code).GetValueOrDefault(0))

        End Function
#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(ByVal Criteria As SingleCriteria(Of IndustryDetailInfo, Integer))

            ' Industries are read through the Platform connection type of the company connection
            ' manager.
            Using ctx = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand()

                    cmd.CommandType = CommandType.Text


                    ' Selects every column but reads only the four it needs, by name. A column
                    ' rename in dr.Industry breaks the loads below.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @IndustryId", _
                                                    "[dr].[Industry]", "IndustryId")

                    cmd.Parameters.AddWithValue("@IndustryId", Criteria.Value)

                    Using sdr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                        With sdr
                            ' Reads only the first row. Since IndustryId is the filter, at most
                            ' one row is expected.
                            If .Read Then
                                _isValid = True
                                LoadProperty(_IdProperty, .GetInteger("IndustryId"))
                                LoadProperty(_CodeProperty, .GetString("Code"))
                                LoadProperty(_DescriptionProperty, .GetString("Description"))
                                LoadProperty(_ActiveProperty, .GetBoolean("IsActive"))
                            End If
                        End With

                    End Using

                End Using

            End Using

        End Sub

#End Region

    End Class

End Namespace
