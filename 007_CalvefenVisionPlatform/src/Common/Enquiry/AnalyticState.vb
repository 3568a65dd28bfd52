' Holds one saved pivot and chart layout for an analytic view as a CSLA child object: a
' description, two layouts kept as byte arrays and a chart visibility flag. Instances come from
' NewObject or from a data reader supplied by the parent list. When the parent is saved, each
' instance goes to the merge or the delete stored procedure. Export writes the same fields to an
' XML file that AnalyticStateList.AddNew can read back. It takes the type name from the parent
' list, so an exported object must belong to an AnalyticStateList.
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

    <Serializable()>
    Public Class AnalyticState
        Inherits Core.CalvefenGeneralBusinessBase(Of AnalyticState)

#Region " Business Methods "


        ''' <summary>
        ''' Id is read-only to callers. It is loaded from GetNextId on create and from the
        ''' AnalyticStateId column on fetch, and it is replaced by the database value after the
        ''' first insert.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Gets the Id for the object.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        ''' <summary>
        ''' Gets or sets the Description property.
        ''' </summary>
        ''' <value>The value to set.</value>
        ''' <returns>The Description value.</returns>
        Public Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
            Set(ByVal value As String)
                SetProperty(_DescriptionProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The layouts are opaque byte arrays: this class only stores, saves and exports them and
        ''' never reads their contents.
        ''' </summary>
        Private Shared ReadOnly _PivotStateProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.PivotState)
        ''' <summary>
        ''' Gets or sets the PivotState property.
        ''' </summary>
        ''' <value>The value to set.</value>
        ''' <returns>The PivotState value.</returns>
        Public Property PivotState() As Byte()
            Get
                Return GetProperty(_PivotStateProperty)
            End Get
            Set(ByVal value As Byte())
                SetProperty(_PivotStateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChartStateProperty As PropertyInfo(Of Byte()) = RegisterProperty(Of Byte())(Function(c) c.ChartState)
        ''' <summary>
        ''' Gets or sets the ChartState property.
        ''' </summary>
        ''' <value>The value to set.</value>
        ''' <returns>The ChartState value.</returns>
        Public Property ChartState() As Byte()
            Get
                Return GetProperty(_ChartStateProperty)
            End Get
            Set(ByVal value As Byte())
                SetProperty(_ChartStateProperty, value)
            End Set
        End Property

        Private Shared ReadOnly _ChartVisibleProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.ChartVisible)

        Public Property ChartVisible() As Boolean
            Get
                Return GetProperty(_ChartVisibleProperty)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(_ChartVisibleProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Writes one PiviotLayoutObject element whose child element names are the ones AddNew
        ''' looks up, so renaming a tag here breaks import. The Type element comes from the parent
        ''' AnalyticStateList, so calling this on an object without such a parent fails.
        ''' </summary>
        Public Sub Export(sFileName As String)
            Using xmlOut As IO.TextWriter = New IO.StreamWriter(sFileName)
            Dim sNewtext As New System.Text.StringBuilder
            Dim xmlText As New System.Xml.XmlTextWriter(xmlOut)

            xmlText.Formatting = System.Xml.Formatting.Indented

            ' write containing tag
            xmlText.WriteStartDocument()
            xmlText.WriteStartElement("PiviotLayoutObject")
            ' first write the pivot layout properties
            xmlText.WriteElementString("Type", CType(Parent, AnalyticStateList)._analyticTypeFullName)
            xmlText.WriteElementString("Description", Description)
            ' The layout bytes are written as UTF-8 text, and AddNew turns that text back into
            ' bytes with the same encoding.
            xmlText.WriteElementString("PivotState", System.Text.Encoding.UTF8.GetString(PivotState))
            xmlText.WriteElementString("ChartState", System.Text.Encoding.UTF8.GetString(ChartState))
            ' Boolean.ToString gives True or False, which Convert.ToBoolean in AddNew parses back.
            xmlText.WriteElementString("ChartVisible", ChartVisible.ToString())

            ' end the start tag 
            xmlText.WriteEndElement()
            xmlText.WriteEndDocument()
            ' Flushing before Close pushes the buffered XML into the StreamWriter before the Using
            ' block disposes the file.
            xmlText.Flush()
            xmlText.Close()
            End Using
        End Sub

#End Region

#Region " Factory Methods "


        ''' <summary>
        ''' Private, so instances come only through GetObject, NewObject or the data portal.
        ''' </summary>
        Private Sub New()
            ' Require use of factory methods
        End Sub

        ''' <summary>
        ''' Called by the parent list once per reader row; the data portal passes the reader on to
        ''' Child_Fetch.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As AnalyticState
            Return DataPortal.FetchChild(Of AnalyticState)(edr)
        End Function


        ''' <summary>
        ''' Creates a new child through the data portal, which calls Child_Create with these four
        ''' arguments in this order. The object starts as new, so its first save inserts it.
        ''' </summary>
        Public Shared Function NewObject(Description As String, pivotLayout As Byte(), chartLayout As Byte(), IsChartVisible As Boolean) As AnalyticState
            Return DataPortal.CreateChild(Of AnalyticState)(Description, pivotLayout, chartLayout, IsChartVisible)
        End Function

        ''' <summary>
        ''' Exposes the protected MarkDirty so a caller can force this object to be written on the
        ''' next save even when no property changed.
        ''' </summary>
        Public Sub MarkAsDirty()
            MarkDirty()
        End Sub

#End Region

#Region " Criteria "


#End Region

#Region " Data Access "


        ''' <summary>
        ''' Child Object create. Called by Parent
        ''' </summary>
        Private Shadows Sub Child_Create(Description As String, pivotLayout As Byte(), chartLayout As Byte(), IsChartVisible As Boolean)
            ' This Id is sent to the merge procedure on the first save and then replaced by the
            ' value the procedure returns.
            LoadProperty(_IdProperty, GetNextId)
            LoadProperty(_DescriptionProperty, Description)
            LoadProperty(_PivotStateProperty, pivotLayout)
            LoadProperty(_ChartStateProperty, chartLayout)
            LoadProperty(_ChartVisibleProperty, IsChartVisible)
        End Sub

        ''' <summary>
        ''' Called by the parent
        ''' </summary>
        Protected Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("AnalyticStateId"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_ChartVisibleProperty, .GetBoolean("IsChartVisible"))
                ' The layout columns come back as raw values and are cast to byte arrays.
                LoadProperty(_PivotStateProperty, CType(.GetValue("PivotLayout"), Byte()))
                LoadProperty(_ChartStateProperty, CType(.GetValue("ChartLayout"), Byte()))
            End With
        End Sub

        ''' <summary>
        ''' called by the parent 
        ''' </summary>
        Protected Sub Child_Insert(ByVal AnalyticTypeFullName As String, ByVal customAnalyticId As Integer)
            ' Insert and update share DoInsertUpdate because a single merge procedure handles both
            ' cases.
            DoInsertUpdate(AnalyticTypeFullName, customAnalyticId)
        End Sub

        ''' <summary>
        ''' called by parent
        ''' </summary>
        Protected Sub Child_Update(ByVal AnalyticTypeFullName As String, ByVal customAnalyticId As Integer)
            DoInsertUpdate(AnalyticTypeFullName, customAnalyticId)
        End Sub

        ''' <summary>
        ''' Removes the row by Id through the delete procedure. The data portal calls this for
        ''' children that the parent list has marked as deleted.
        ''' </summary>
        Protected Overrides Sub Child_DeleteSelf()
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[deleteAnalyticState]"
                    cmd.Parameters.AddWithValue("@AnalyticStateId", Id)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Sends every field, the current user's id and the owning type name to the merge
        ''' procedure. The customPivotId argument is the list's custom analytic id, which is zero
        ''' when the list was fetched by type.
        ''' </summary>
        Private Sub DoInsertUpdate(ByVal AnalyticTypeFullName As String, customPivotId As Integer)
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[admin].[mergeAnalyticState]"
                    ' InputOutput lets the procedure return the stored key in this same parameter.
                    ' The key is read back below only while the object is new, so an existing row
                    ' keeps its Id.
                    cmd.Parameters.AddWithValue("@AnalyticStateId", Id).Direction = ParameterDirection.InputOutput
                    cmd.Parameters.AddWithValue("@BusinessObjectName", AnalyticTypeFullName)
                    cmd.Parameters.AddWithValue("@Description", Description)
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@IsChartVisible", ChartVisible)
                    cmd.Parameters.AddWithValue("@PivotLayout", PivotState)
                    cmd.Parameters.AddWithValue("@ChartLayout", ChartState)
                    cmd.Parameters.AddWithValue("@CustomPivotId", customPivotId)
                    cmd.ExecuteNonQuery()
                    If IsNew Then
                        LoadProperty(_IdProperty, Convert.ToInt32(cmd.Parameters("@AnalyticStateId").Value))
                    End If
                End Using
            End Using
        End Sub

#End Region

    End Class

End Namespace
