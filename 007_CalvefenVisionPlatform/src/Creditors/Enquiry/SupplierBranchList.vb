' Lists the branches of a head-office supplier as read-only rows of code and name.
' SupplierBranchInfoList.GetList starts a child fetch that selects suppliers whose HeadOfficeId
' matches the given parent id. Each reader row becomes a SupplierBranchInfo through GetObject. A
' parent id of zero or less skips the query, which leaves the list empty.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Creditors.Enquiry

    ''' <summary>
    ''' A branch is itself a supplier row, identified by its SupplierId.
    ''' </summary>
    <Serializable()>
    Public Class SupplierBranchInfo
        Inherits CalvefenReadOnlyBase(Of SupplierBranchInfo)

#Region " Business Methods and Properties "

        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _CodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Code, "Code")
        Public ReadOnly Property Code As String
            Get
                Return GetProperty(_CodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _NameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Name, "Name")
        Public ReadOnly Property Name As String
            Get
                Return GetProperty(_NameProperty)
            End Get
        End Property

        ''' <summary>
        ''' Not a registered property: it is computed on every read from Code and Name by
        ''' CommonCommands.FormatCodeAndDescription.
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                Return Commands.CommonCommands.FormatCodeAndDescription(Code, Name)
            End Get
        End Property

#End Region

#Region " Constructors "

        Private Sub New()
        End Sub

#End Region

#Region " Data Access "

#Region " Shared Methods "

        ''' <summary>
        ''' Reads the reader's current row only, so it must be called between Read calls.
        ''' </summary>
        Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As SupplierBranchInfo
            Return DataPortal.FetchChild(Of SupplierBranchInfo)(dr)
        End Function

#End Region

#Region " Data Portal "

        ''' <summary>
        ''' Column names here must match the three columns selected in
        ''' SupplierBranchInfoList.Child_Fetch.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
            LoadProperty(_IdProperty, edr.GetInteger("SupplierId"))
            LoadProperty(_CodeProperty, edr.GetString("Code"))
            LoadProperty(_NameProperty, edr.GetString("Name"))
        End Sub

#End Region

#End Region

    End Class

    <Serializable()>
    Public Class SupplierBranchInfoList
        Inherits CalvefenReadOnlyListBase(Of SupplierBranchInfoList, SupplierBranchInfo)

#Region " Factory Methods "

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Passes the head-office supplier id through to Child_Fetch, where values of zero or less
        ''' give an empty list.
        ''' </summary>
        Friend Shared Function GetList(ByVal parentId As Integer) As SupplierBranchInfoList
            Return DataPortal.FetchChild(Of SupplierBranchInfoList)(parentId)
        End Function

#End Region

#Region " Data Access "

#Region " Fetch "

        ''' <summary>
        ''' Uses the same unlock, load and relock sequence as other read-only lists, so Add is
        ''' allowed only inside this method.
        ''' </summary>
        Private Sub Child_Fetch(ByVal parentId As Integer)

            Me.IsReadOnly = False
            Me.RaiseListChangedEvents = False

            Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd = cm.Connection.CreateCommand

                    cmd.CommandType = CommandType.Text

                    ' Guards against ids of zero or less, so the query runs only for a real
                    ' head-office id.
                    If parentId > 0 Then

                        ' Produces "SELECT SupplierId, Code, Name FROM [cr].[Supplier] WHERE
                        ' HeadOfficeId = @HeadOfficeId". Every format argument is a fixed literal,
                        ' so the parent id reaches the query only through the parameter.
                        cmd.CommandText = String.Format(
                            "SELECT {0}," & vbNewLine &
                            "                                       {1}," & vbNewLine &
                            "                                       {2}" & vbNewLine &
                            "                                  FROM {3} " & vbNewLine &
                            "                                 WHERE {4} = @HeadOfficeId ",
                            "SupplierId", "Code", "Name", "[cr].[Supplier]", "HeadOfficeId")

                        cmd.Parameters.AddWithValue("@HeadOfficeId", parentId)

                        Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                            Do While dr.Read
                                Me.Add(SupplierBranchInfo.GetObject(dr))
                            Loop
                        End Using
                    End If

                End Using

            End Using

            ' Runs whether or not the query ran, so an empty list is still locked and raises
            ' events again.
            Me.IsReadOnly = True
            Me.RaiseListChangedEvents = True

        End Sub

#End Region

#End Region

    End Class

End Namespace
