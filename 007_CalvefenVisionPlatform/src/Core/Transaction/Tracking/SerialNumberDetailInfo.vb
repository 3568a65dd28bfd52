' Fetches one read-only record of a serial number's movement details from the platform database by
' its id, and exposes each column as a CSLA registered property. The shared GetObject factory
' wraps the id in a single-value criteria and passes it to the data portal. The data portal then
' calls DataPortal_Fetch, which builds a SELECT against [ic].[SerialNumber], runs it with the id
' as a parameter, and loads the columns into the properties through LoadProperty. The private
' constructor means instances are only created along this factory path. When no row matches the
' id, the object is returned with none of its properties loaded.
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Extensions


Namespace Core.Transaction.Tracking

    ''' <summary>
    ''' Holds serial number details.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class SerialNumberDetailInfo
        Inherits CalvefenReadOnlyBase(Of SerialNumberDetailInfo)
#Region " Business Properties & Methods "
#Region " Properties "
        ''' <summary>
        ''' Gets the value of the Serial Number Id.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' The value comes from the field manager, keyed by _IdProperty. It is set only in
                ' DataPortal_Fetch, from the SerialNumberId column, and it overrides the base
                ' class's Id.
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' The lambda registers the property under the name of the member it points at, so a rename
        ''' keeps the registration in step. These shared PropertyInfo fields are the keys that both
        ''' GetProperty and LoadProperty use.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        ''' <summary>
        ''' Gets the value of the SourceId
        ''' </summary>
        Public ReadOnly Property SourceId() As Integer
            Get
                Return GetProperty(_SourceIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceId)

        ''' <summary>
        ''' Gets the value of the SerialNumber
        ''' </summary>
        Public ReadOnly Property SerialNumber() As String
            Get
                Return GetProperty(_SerialNumberProperty)
            End Get
        End Property
        Private Shared ReadOnly _SerialNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SerialNumber)

        ''' <summary>
        ''' Gets the value of the SourceProductId
        ''' </summary>
        Public ReadOnly Property SourceProductId() As Integer
            Get
                Return GetProperty(_SourceProductIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceProductId)

        ''' <summary>
        ''' Gets the value of the SourceLocationId
        ''' </summary>
        Public ReadOnly Property SourceLocationId() As Integer
            Get
                Return GetProperty(_SourceLocationIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _SourceLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.SourceLocationId)

        ''' <summary>
        ''' Gets the value of the DestinationLocationId
        ''' </summary>
        Public ReadOnly Property DestinationLocationId() As Integer
            Get
                Return GetProperty(_DestinationLocationIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _DestinationLocationIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.DestinationLocationId)

        ''' <summary>
        ''' Gets the value of the TransactionType
        ''' </summary>
        Public ReadOnly Property TransactionType() As TransactionType
            Get
                ' The column holds a number, but it is exposed as the TransactionType enumeration.
                ' The conversion happens in DataPortal_Fetch through GetEnum on the
                ' TransactionTypeId column.
                Return GetProperty(_TransactionTypeProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionTypeProperty As PropertyInfo(Of TransactionType) = RegisterProperty(Of TransactionType)(Function(c) c.TransactionType)

        ''' <summary>
        ''' Gets the value of the TransactionLineId
        ''' </summary>
        Public ReadOnly Property TransactionLineId() As Integer
            Get
                Return GetProperty(_TransactionLineIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _TransactionLineIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.TransactionLineId)

        ''' <summary>
        ''' Gets the value of the LotNumberId
        ''' </summary>
        Public ReadOnly Property LotNumberId() As Integer?
            Get
                ' This is the only nullable property. It is read with GetNullableInteger, so a row
                ' can report having no lot instead of forcing a number.
                Return GetProperty(_LotNumberIdProperty)
            End Get
        End Property
        Private Shared ReadOnly _LotNumberIdProperty As PropertyInfo(Of Integer?) = RegisterProperty(Of Integer?)(Function(c) c.LotNumberId)

        ''' <summary>
        ''' Gets the value of the IsAvailable
        ''' </summary>
        Public ReadOnly Property IsAvailable() As Boolean
            Get
                Return GetProperty(_IsAvailableProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsAvailableProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsAvailable)

        ''' <summary>
        ''' Gets the value of the IsSaved. If Saved, it means that the 
        ''' transaction has been approved.
        ''' </summary>
        Public ReadOnly Property IsSaved() As Boolean
            Get
                Return GetProperty(_IsSavedProperty)
            End Get
        End Property
        Private Shared ReadOnly _IsSavedProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsSaved)

#End Region
#Region " Factory Methods "

        Private Sub New()
            ' require use of factory methods
        End Sub

        Public Shared Function GetObject(id As Integer) As SerialNumberDetailInfo
            ' DataPortal.Fetch creates the instance, which it can do despite the private
            ' constructor. It routes to the DataPortal_Fetch overload whose parameter type matches
            ' this criteria. For example, GetObject(42) runs the query with @SerialNumberId set to
            ' 42.
            Return DataPortal.Fetch(Of SerialNumberDetailInfo)(New SingleCriteria(Of SerialNumberDetailInfo, Integer)(id))
        End Function
#End Region
#End Region

#Region " Data Access "

        Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of SerialNumberDetailInfo, Integer))
            ' The nested Using blocks dispose the reader, then the command, then the connection
            ' manager, in the reverse order of creation. All of this happens once the fetch
            ' finishes or throws.
            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cm.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' String.Format fills thirteen placeholders: eleven selected column names, the
                    ' table name at {11}, and SerialNumberId again at {12} for the WHERE clause.
                    ' Only literal names are formatted in, while the id travels as a parameter. To
                    ' add a column, add a placeholder, a matching argument and a LoadProperty
                    ' line, and keep the indexes aligned.
                    cmd.CommandText = String.Format("SELECT {0}, {1}, " & vbNewLine &
                                                    "{2}, {3}, " & vbNewLine &
                                                    "{4}, {5}, " & vbNewLine &
                                                    "{6}, " & vbNewLine &
                                                    "{7}, {8}, " & vbNewLine &
                                                    "{9}, {10} " & vbNewLine &
                                                    "FROM {11} " & vbNewLine &
                                                    "WHERE {12} = @SerialNumberId",
                                                    "SerialNumberId", "SourceId",
                                                    "SerialNumber", "SourceProductId",
                                                    "SourceLocationId", "DestinationLocationId",
                                                    "LotNumberId",
                                                    "TransactionTypeId", "TransactionLineId",
                                                    "IsAvailable", "IsSaved",
                                                    "[ic].[SerialNumber]",
                                                    "SerialNumberId")

                    ' AddWithValue infers the SQL parameter type from the Integer criteria value.
                    cmd.Parameters.AddWithValue("@SerialNumberId", criteria.Value)
                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader())
                        With dr
                            ' Only the first returned row is read. If the id matches nothing, Read
                            ' returns False and no property is loaded.
                            If .Read Then
                                ' Each string passed to the reader must match a column name listed
                                ' in the SELECT above. A mismatch fails at run time, not at
                                ' compile time.
                                LoadProperty(_IdProperty, .GetInteger("SerialNumberId"))
                                LoadProperty(_SourceIdProperty, .GetInteger("SourceId"))
                                LoadProperty(_SerialNumberProperty, .GetString("SerialNumber"))
                                LoadProperty(_SourceProductIdProperty, .GetInteger("SourceProductId"))
                                LoadProperty(_SourceLocationIdProperty, .GetInteger("SourceLocationId"))
                                LoadProperty(_DestinationLocationIdProperty, .GetInteger("DestinationLocationId"))
                                LoadProperty(_LotNumberIdProperty, .GetNullableInteger("LotNumberId"))
                                ' The integer TransactionTypeId column is turned into the
                                ' TransactionType enumeration by the reader's GetEnum.
                                LoadProperty(_TransactionTypeProperty, .GetEnum(Of TransactionType)("TransactionTypeId"))
                                LoadProperty(_TransactionLineIdProperty, .GetInteger("TransactionLineId"))
                                ' The order of these loads does not matter, because each call
                                ' writes only its own property.
                                LoadProperty(_IsSavedProperty, .GetBoolean("IsSaved"))
                                LoadProperty(_IsAvailableProperty, .GetBoolean("IsAvailable"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub

#End Region

    End Class
End Namespace
