' Loads a read-only list of DocumentStoreInfo entries for one parent object, identified by an
' integer id together with the parent's .NET Type. GetList wraps both values in a private criteria
' object and hands it to the CSLA data portal. The data portal then calls DataPortal_Fetch, which
' runs a stored procedure and turns each returned row into a child through
' DocumentStoreInfo.GetObject. The list is unlocked, and its change notifications are held back,
' only while those rows are added.
Imports System.Data.SqlClient
Imports System.Xml.Serialization
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data.ConnectionManager
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry

    ''' <summary>
    ''' The self-referencing type parameter lets each derived list class inherit GetList and still
    ''' get back its own concrete type.
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class DocumentStoreInfoList(Of T As DocumentStoreInfoList(Of T))
        Inherits Calvefen.Vision.Platform.Core.CalvefenReadOnlyListBase(Of T, DocumentStoreInfo)

#Region " Business Methods "

#Region " Properties "

#End Region

#Region " Constructors "

        Protected Sub New()
            'Force Factory Methods
        End Sub

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Returns a collection of DocumentStore objects based on a particular ParentId and Type
        ''' </summary>
        ''' <param name="ParentId">The parent object Id</param>
        ''' <param name="type">The type of Parent</param>
        Friend Shared Function GetList(ByVal ParentId As Integer, ByVal type As Type) As T
            ' The data portal picks the DataPortal_Fetch overload that matches the criteria type,
            ' so this call ends up in the private fetch method below.
            Return DataPortal.Fetch(Of T)(New DocumentStoreCriteria(ParentId, type))
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Populates a collection of DocumentStoreInfos
        ''' </summary>
        ''' <param name="criteria">The document store search criteria</param>
        Private Overloads Sub DataPortal_Fetch(ByVal criteria As DocumentStoreCriteria)

            ' A read-only list rejects Add. The list is unlocked here and locked again once
            ' loading ends, and no ListChanged events are raised for each row meanwhile.
            Me.IsReadOnly = False
            RaiseListChangedEvents = False
            Using CM As Csla.Data.ConnectionManager(Of SqlConnection) = GetCompanyManager(ConnectionType.Platform)
                Using cmd As SqlCommand = CM.Connection.CreateCommand
                    With cmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandText = "[cm].[getDocumentInfo]"
                        .Parameters.AddWithValue("@ParentId", criteria.ParentId)
                        ' Type.FullName includes the namespace. A parent id therefore only matches
                        ' documents stored against that exact parent class.
                        .Parameters.AddWithValue("@Type", criteria.Type.FullName)

                        Using edr As New ExtendedSafeDataReader(.ExecuteReader)
                            ' Rows are added in the order the procedure returns them. An empty
                            ' result leaves an empty, locked list.
                            While edr.Read
                                Me.Add(DocumentStoreInfo.GetObject(edr))
                            End While
                        End Using
                    End With
                End Using
            End Using
            Me.IsReadOnly = True
            RaiseListChangedEvents = True

        End Sub

#End Region

#Region " Nested Classes "
        ''' <summary>
        ''' The criteria class is marked serializable because the data portal may carry it across a
        ''' process boundary to run the fetch.
        ''' </summary>
        <Serializable()> _
        Private Class DocumentStoreCriteria

            Private _parentId As Integer
            Private _type As Type

            Public ReadOnly Property ParentId As Integer
                Get
                    Return _parentId
                End Get
            End Property

            Public ReadOnly Property Type As Type
                Get
                    Return _type
                End Get
            End Property

            Public Sub New(ByVal ParentId As Integer, ByVal type As Type)
                _parentId = ParentId
                _type = type
            End Sub
        End Class

#End Region

#End Region

    End Class

End Namespace
