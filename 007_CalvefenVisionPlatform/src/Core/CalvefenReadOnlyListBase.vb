#Region " Using "

Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Csla
Imports Csla.Core
Imports Csla.Serialization
Imports Calvefen.Vision.Platform.Core.Cache
Imports System.Text
Imports System.Data
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data
Imports System.Linq

#End Region

Namespace Core
    ' ''' <summary>
    ' ''' Extension of CSLA ReadOnlyListBase class in that it exposes a key value pair dictionary, containing a list of objects where the key is the object ID
    ' ''' Used mainly on UI for filtering
    ' ''' NOTE that the CHILD and not the parent class holds the dictionary/cached properties
    ' ''' </summary>
    ' ''' <typeparam name="T">The parent list</typeparam>
    ' ''' <typeparam name="C">The child object</typeparam>
    <Serializable()> _
    Public Class CalvefenReadOnlyListBase(Of T As CalvefenReadOnlyListBase(Of T, C), C As CalvefenReadOnlyBase(Of C))
        Inherits Csla.ReadOnlyListBase(Of T, C)
        Implements ICachedLookupDictionary
        ''' <summary>
        ''' Access is checked against the full type name of the list type T, so every list type
        ''' needs its own permission entry.
        ''' </summary>
        Shared Function CanAccess() As Boolean
            Return CanAccess(Of T)()
        End Function

        Protected Shared Function CanAccess(Of S)() As Boolean
            Return Security.Principal.CurrentPrincipal().CanAccessObject(GetType(S).FullName)
        End Function


        Protected Overridable ReadOnly Property BypassSecurityChecks As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overridable ReadOnly Property UseCachedDictionary As Boolean
            Get
                ' must be overriden and set to True where cache dictionary is used
                Return False
            End Get
        End Property


        Public ReadOnly Property ObjectDictionary As Dictionary(Of Integer, Object) Implements ICachedLookupDictionary.ObjectDictionary
        ''' <summary>
        ''' Nothing means the list is not cached. RefreshList then refetches everything, and
        ''' AllowUICaching reports False.
        ''' </summary>
        Friend Overridable ReadOnly Property CacheProperities As CacheRepository
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' The shared field exists once per closed generic type, so each list type works out its
        ''' answer once.
        ''' </summary>
        Private Shared _allowUICaching As Boolean?
        Public Shared Function AllowUICaching() As Boolean
            If Not _allowUICaching.HasValue Then
                ' The True argument lets Activator reach the protected constructor. The instance
                ' is built only to read CacheProperities.
                Dim item As T = DirectCast(Activator.CreateInstance(GetType(T), True), T)
                _allowUICaching = item.CacheProperities IsNot Nothing
            End If
            Return _allowUICaching.Value
        End Function

        ''' <summary>
        ''' With a date, the fetch uses a Date? criteria so only records modified after it come
        ''' back, and no ObjectDictionary is built. Without a date, it falls back to the full
        ''' GetList.
        ''' </summary>
        Friend Overloads Shared Function GetList(modifiedAfter As Date?) As T
            If modifiedAfter.HasValue Then
                If Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "View", GetType(T).Name))
                Return DataPortal.Fetch(Of T)(New Csla.SingleCriteria(Of T, Date?)(modifiedAfter))
            Else
                Return GetList()
            End If
        End Function
        ''' <summary>
        ''' Returns the ids as comma-separated text, e.g. rows 12, 15 and 40 give "12,15,40". No
        ''' rows give an empty string.
        ''' </summary>
        Friend Overloads Shared Function GetListIds(modifiedAfter As Date) As String
            If Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "View", GetType(T).Name))
            Dim ids = New StringBuilder
            Using cnm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
                Using cmd = cnm.Connection.CreateCommand()
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandText = "[adm].[GetModifiedOrDeletedObjectIds]"
                    cmd.Parameters.AddWithValue("@BusinessObjectFullName", GetType(T).FullName)
                    cmd.Parameters.AddWithValue("@ModifiedAfter", modifiedAfter)

                    Using dr = New ExtendedSafeDataReader(cmd.ExecuteReader)
                        While dr.Read
                            ids.Append($"{dr.GetInteger("ObjectId")},")
                        End While
                    End Using
                    Return ids.ToString.TrimEnd(","c)
                End Using
            End Using
        End Function

        Friend Overloads Shared Function GetDictionary() As System.Collections.Generic.Dictionary(Of String, Integer)
            ' used to obtain just the dictionary from a specific list
            If GetType(C).GetInterface("ILookupInfo") IsNot Nothing Then
                ' Keys are upper-cased codes, so codes differing only in case collide and
                ' ToDictionary throws. GetList can also throw a SecurityException.
                Return GetList().Cast(Of ILookupInfo).ToList.ToDictionary(Function(k) k.Code.ToUpper, Function(e) e.Id)
            End If
            Return New Dictionary(Of String, Integer)
        End Function

        ''' <summary>
        ''' Override to supply ids that must leave the list besides those reported deleted from the
        ''' cache. These are removed from the list only, not from ObjectDictionary.
        ''' </summary>
        Protected Overridable Function ItemsRemovedFromCache(ByVal LastRetrievedOn As Date) As List(Of Integer)
            Return New List(Of Integer)
        End Function

        ''' <summary>
        ''' Re-executes get call to the server
        ''' </summary>
        ''' <remarks>
        ''' <example>ListObject.RefreshList()</example>
        ''' Use this when not calling a static GetList, as this doesn't change the context of the data
        ''' </remarks>
        Public Sub RefreshList()
            ' for full cached objects, just check modified dates and deleting/adding as necessary
            ' this routine should only be called from instance
            SyncLock Me
                Dim list As T
                ' The list has to be writable for Clear, Add and Remove. Events stay off until the
                ' whole refresh is done.
                Me.IsReadOnly = False
                Me.RaiseListChangedEvents = False
                Try

                ' this only works with non cached entities (such as user) or other special scenarios wherw the default call to the server is what is based on a date
                ' cached objects require a different signature for the criteria
                If Me.CacheProperities Is Nothing Then
                    list = DataPortal.Fetch(Of T)()
                    If list.UseCachedDictionary Then
                        Me._ObjectDictionary = list.ToDictionary(Function(obj) obj.Id, Function(obj) DirectCast(obj, Object))
                    End If

                    Me.Clear()
                    Me.AddRange(list)
                Else


                    ' When no refresh is required, the list is left exactly as it is.
                    If CacheHelper.RefreshRequired(CacheProperities) Then
                        Dim retrievedOn As Date = ScalarCommand.Execute(Of Date)("SELECT GETDATE()")
                        list = DataPortal.Fetch(Of T)(New Csla.SingleCriteria(Of T, Date?)(Me.CacheProperities.LastRetrievedOn))


                        ' Deleted and removed ids are read with the old LastRetrievedOn, so this
                        ' must happen before it is moved forward.
                        Dim deletedItems As List(Of Integer) = CacheHelper.ItemsDeletedFromCache(CacheProperities.CacheKey, CacheProperities.LastRetrievedOn)
                        Dim removedItems As List(Of Integer) = ItemsRemovedFromCache(CacheProperities.LastRetrievedOn)
                        ' The database server clock is used, so the next refresh compares against
                        ' server time rather than the client clock.
                        CacheProperities.LastRetrievedOn = retrievedOn

                        For Each removed In deletedItems
                            Remove(removed)
                            If Me.UseCachedDictionary AndAlso Me.ObjectDictionary.ContainsKey(removed) Then Me.ObjectDictionary.Remove(removed)
                        Next

                        For Each removed In removedItems
                            Remove(removed)
                        Next

                        ' if the returned records include every record in the collection then 
                        ' clear the list - this is simplest and most efficient
                        Dim returnedIds = New HashSet(Of Integer)(list.Select(Function(i) i.Id))
                        If list.Count >= Me.Count AndAlso Me.Count > 1 AndAlso Me.All(Function(existing) returnedIds.Contains(existing.Id)) Then
                            Me.Clear()
                            If list.UseCachedDictionary Then
                                Me._ObjectDictionary = list.ToDictionary(Function(obj) obj.Id, Function(obj) DirectCast(obj, Object))
                            End If

                            Me.AddRange(list)
                        Else
                            ' Each returned item replaces any item with the same id. Because Add
                            ' appends, updated items move to the end of the list.
                            For Each item As C In list
                                ' code to find items to delete and remove must be structured separately (and executed first) 
                                ' otherwise collection modified error will occur
                                Remove(item.Id)
                                Me.Add(item)
                                If Me.UseCachedDictionary Then
                                    If Me.ObjectDictionary.ContainsKey(item.Id) Then
                                        Me.ObjectDictionary(item.Id) = item
                                    Else
                                        Me.ObjectDictionary.Add(item.Id, item)
                                    End If
                                End If
                            Next
                        End If

                    End If
                End If

                Finally
                Me.IsReadOnly = True
                Me.RaiseListChangedEvents = True
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' The loop exits right after the removal, since modifying the collection inside For Each
        ''' would throw. An unknown id changes nothing.
        ''' </summary>
        Protected Overloads Sub Remove(ByVal Id As Integer)
            For Each Item As C In Me
                If Item.Id = Id Then
                    Me.Remove(Item)
                    Exit For
                End If
            Next
        End Sub

#Region " Data Access "

        Public Overloads Shared Function GetList() As T
            If Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "View", GetType(T).Name))
            Dim list = DataPortal.Fetch(Of T)()
            If list.UseCachedDictionary Then
                ' The dictionary is keyed by Id, so duplicate ids in the fetched list make
                ' ToDictionary throw.
                list._ObjectDictionary = list.ToDictionary(Function(obj) obj.Id, Function(obj) DirectCast(obj, Object))
            End If
            Return list
        End Function

        Public Overloads Shared Sub GetListAsync(callback As EventHandler(Of DataPortalResult(Of T)))
            If Not CanAccess() Then Throw New System.Security.SecurityException(String.Format("User not authorised to {0} a {1}", "View", GetType(T).Name))
            DataPortal.BeginFetch(Of T)(callback)
        End Sub

#End Region

        Protected Sub New()
        End Sub

    End Class
End Namespace
