' Loads and saves the current user's saved analytic layouts for one business object type, or for
' one custom pivot, as a CSLA list of AnalyticState children. GetList picks the fetch overload by
' argument type. Each fetch records the type name, and the custom id, in fields that children
' later read on export and receive on save. AddNew imports a file written by AnalyticState.Export,
' checks its type against the list's, gives it a description not yet in use and appends it as a
' new child.
Imports Csla

Namespace Common.Enquiry

    ''' <summary>
    ''' Represents a collection of AnalyticState business objects.
    ''' </summary>
    <Serializable()>
    Public Class AnalyticStateList
        Inherits CalvefenBusinessListBase(Of AnalyticStateList, AnalyticState)


        ''' <summary>
        ''' Full type name of the business object the layouts belong to. Either fetch sets it, and
        ''' it is used for the import type check, for Export's Type element and as the
        ''' BusinessObjectName saved with each child.
        ''' </summary>
        Friend _analyticTypeFullName As String = Nothing


        ''' <summary>
        ''' Custom pivot id passed to every child save; it stays zero for lists fetched by type.
        ''' </summary>
        Friend _customAnalyticId As Integer = 0


        ''' <summary>
        ''' Missing child elements leave their defaults: an empty description, Nothing layouts and a
        ''' hidden chart. A missing Type element skips the type check. Returns this same list, and
        ''' the added item is stored only when the list is saved.
        ''' </summary>
        Public Function AddNew(sFileName As String) As AnalyticStateList

            Dim tr As IO.TextReader = New IO.StreamReader(sFileName)

            Dim xdoc As New Xml.XmlDocument()

            ' The reader is closed even when the file is not well-formed XML.
            Try
                xdoc.LoadXml(tr.ReadToEnd())
            Finally
                tr.Close()
            End Try

            Dim Xnode As Xml.XmlNode = xdoc.SelectSingleNode("/PiviotLayoutObject")

            Dim Description As String = String.Empty

            Dim pivotLayout As Byte() = Nothing

            Dim chartLayout As Byte() = Nothing

            Dim isChartvisible As Boolean = False

            If Xnode Is Nothing Then
                Throw New IO.InvalidDataException("Expected data not available")
            End If
            Dim subNode As Xml.XmlNode = Xnode.SelectSingleNode("Type/text()")
            If subNode IsNot Nothing Then
                ' A layout exported from a different type is rejected before anything is added.
                If subNode.Value.ToString() <> _analyticTypeFullName Then Throw New IO.InvalidDataException(String.Format("Pivot Layout is of type {0} and should be {1}", subNode.Value.ToString(), _analyticTypeFullName))
            End If
            subNode = Xnode.SelectSingleNode("Description/text()")
            If subNode IsNot Nothing Then
                Description = GetDescription(Convert.ToString(subNode.Value))
            End If
            subNode = Xnode.SelectSingleNode("PivotState/text()")
            If subNode IsNot Nothing Then
                pivotLayout = System.Text.Encoding.UTF8.GetBytes(Convert.ToString(subNode.Value))
            End If
            subNode = Xnode.SelectSingleNode("ChartState/text()")
            If subNode IsNot Nothing Then
                chartLayout = System.Text.Encoding.UTF8.GetBytes(Convert.ToString(subNode.Value))
            End If
            subNode = Xnode.SelectSingleNode("ChartVisible/text()")
            If subNode IsNot Nothing Then
                isChartvisible = Convert.ToBoolean(subNode.Value)
            End If

            Dim toAdd As AnalyticState = AnalyticState.NewObject(Description, pivotLayout, chartLayout, isChartvisible)
            Me.Add(toAdd)
            Return Me
        End Function

        ''' <summary>
        ''' Loops until the candidate matches no item's description. Example: with Sales and Sales -
        ''' Copy in the list, Sales first becomes Sales - Copy (count 1). That also matches and
        ''' contains - Copy, so it becomes Sales - Copy (2) (count 2), which matches nothing and is
        ''' returned. With only Sales in the list, the result is Sales - Copy.
        ''' </summary>
        Private Function GetDescription(ByVal Description As String) As String
            Dim bStarted As Boolean = True
            Dim newDescription As String = Description
            Dim OriginalDescription As String = Description
            Dim count As Integer = 0


            Do While bStarted
                bStarted = False
                For Each item As AnalyticState In Me
                    If item.Description = newDescription Then
                        ' check if description is "Copy"
                        If newDescription.Contains(" - Copy") Then
                            count += 1
                            newDescription = String.Format("{0} - Copy ({1})", OriginalDescription, count)
                            bStarted = True
                        Else
                            count += 1
                            newDescription = String.Format("{0} - Copy", item.Description)
                            bStarted = True
                        End If
                        ' Exit For restarts the scan from the first item with the new candidate,
                        ' since an earlier item may match it.
                        Exit For
                    End If
                Next
            Loop
            Return newDescription
        End Function


        Private Sub New()
            ' require use of factory method
        End Sub


        ''' <summary>
        ''' The two GetList overloads are told apart by argument type, which also selects the
        ''' matching DataPortal_Fetch overload.
        ''' </summary>
        Public Shared Function GetList(ByVal analyticType As Type) As AnalyticStateList
            Return DataPortal.Fetch(Of AnalyticStateList)(New SingleCriteria(Of AnalyticStateList, Type)(analyticType))
        End Function


        Public Shared Function GetList(ByVal customAnalyticId As Integer) As AnalyticStateList
            Return DataPortal.Fetch(Of AnalyticStateList)(New SingleCriteria(Of AnalyticStateList, Integer)(customAnalyticId))
        End Function


        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AnalyticStateList, Type))
            _analyticTypeFullName = criteria.Value.FullName
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Only table and column names are formatted into the text. The type name and
                    ' user id go in as parameters, so the list holds only the current user's rows
                    ' for this type.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1}=@Type AND {2}=@UserId", "[admin].[AnalyticState]", "BusinessObjectName", "UserId")
                    cmd.Parameters.AddWithValue("@Type", _analyticTypeFullName)
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)

                    Using sdr As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While sdr.Read
                            Add(AnalyticState.GetObject(sdr))
                        Loop
                    End Using
                End Using
            End Using
        End Sub

        Private Overloads Sub DataPortal_Fetch(ByVal criteria As SingleCriteria(Of AnalyticStateList, Integer))
            ' Custom pivot layouts are stored under the CustomPivotDetailInfo type name and
            ' further filtered by the custom pivot id.
            _analyticTypeFullName = GetType(Customisation.CustomPivotDetailInfo).FullName
            _customAnalyticId = criteria.Value
            Using ctx As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlClient.SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    cmd.CommandText = String.Format("SELECT * FROM {0} 
WHERE {1}=@Type 
AND {2}=@UserId 
AND {3}=@CustomPivotId", "[admin].[AnalyticState]", "BusinessObjectName", "UserId", "CustomPivotId")

                    cmd.Parameters.AddWithValue("@Type", _analyticTypeFullName)
                    cmd.Parameters.AddWithValue("@UserId", Security.Principal.CurrentPrincipal.UserId)
                    cmd.Parameters.AddWithValue("@CustomPivotId", _customAnalyticId)

                    Using sdr As Core.Data.ExtendedSafeDataReader = New Core.Data.ExtendedSafeDataReader(cmd.ExecuteReader)
                        Do While sdr.Read
                            Add(AnalyticState.GetObject(sdr))
                        Loop
                    End Using
                End Using
            End Using
        End Sub


        ''' <summary>
        ''' Child_Update saves the children inside one transaction scope and passes the type name
        ''' and custom id on to each child's insert or update method, so the changes either all
        ''' commit or all roll back.
        ''' </summary>
        <Transactional(TransactionalTypes.TransactionScope)>
        Protected Overrides Sub DataPortal_Update()
            Child_Update(_analyticTypeFullName, _customAnalyticId)
        End Sub

    End Class
End Namespace
