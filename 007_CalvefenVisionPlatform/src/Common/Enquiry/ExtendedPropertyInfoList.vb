' A read-only list of custom field definitions for an object type, each one able to carry a value
' for a single object. DataPortal_Fetch reads definitions and values from one stored procedure
' call. Child_Fetch instead clones definitions the caller already holds and fills them from the
' caller's reader row. Items are found by name through the default property, and Exists checks
' whether any fields are set up for an object type.
Imports Csla
Imports Calvefen.Vision.Platform.Core.ExtendedProperties
Imports System.Collections.Generic
Imports Calvefen.Vision.Platform.Core.Data

Namespace Common.Enquiry
<Serializable()> _
Public Class ExtendedPropertyInfoList(Of T As ExtendedPropertyInfoList(Of T))
    Inherits Core.CalvefenReadOnlyListBase(Of T, ExtendedPropertyInfo)

#Region "Business Methods"

#Region "Properties"

    ''' <summary>
    ''' A linear scan that compares names case-insensitively under the current culture. It returns
    ''' the first match, or Nothing when no item has that name.
    ''' </summary>
    Default Public ReadOnly Property Item(Name As String) As ExtendedPropertyInfo
        Get
            For Each c As ExtendedPropertyInfo In Me
                If c.Name.Equals(Name, StringComparison.CurrentCultureIgnoreCase) Then Return c
            Next
            Return Nothing

        End Get
    End Property

    Friend Shared Function Exists(ObjectType As String) As Boolean
        ' The table and column names are fixed text, and only the object type is passed as a
        ' parameter. The result is true when the FieldCount read back is above 0.
        Return ScalarCommand.Execute(Of Integer)(String.Format("SELECT {0} FROM {1} WHERE {2} = @ObjectType", "FieldCount", "[admin].[ExtendedPropertyTemplateExpanded]", "ObjectType"), "@ObjectType", ObjectType) > 0
    End Function


#End Region

#End Region

#Region "Factory Methods"

    Protected Sub New()
        ' require use of factory methods
    End Sub

    ''' <summary>
    ''' Unlike CustomFields.InitFields, this fetch keeps inactive definitions too.
    ''' </summary>
    Protected Overloads Sub DataPortal_Fetch(criteria As ExtendedPropertyInfoCriteria)

        ' Change events are muted and the list unlocked for the fill; both are restored at the
        ' end.
        RaiseListChangedEvents = False
        IsReadOnly = False

        Using cm = Calvefen.Vision.Platform.Core.Data.ConnectionManager.GetCompanyManager(Calvefen.Vision.Platform.Core.Data.ConnectionManager.ConnectionType.Platform)
            Using cmd = cm.Connection.CreateCommand

                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandText = "[admin].[getExtendedProperties]"
                cmd.Parameters.AddWithValue("@ObjectType", criteria.ObjectType)
                cmd.Parameters.AddWithValue("@ObjectId", criteria.ObjectId)

                Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)

                    ' Load the first result set and create the individual properties
                    Do While edr.Read()

                        ' Each row becomes an ExtendedPropertyInfo that keeps criteria.ObjectType
                        ' for its later lazy loading.
                        Me.Add(Csla.DataPortal.FetchChild(Of ExtendedPropertyInfo)(criteria.ObjectType, edr))

                    Loop

                    ' load results into properties if applicable
                    edr.NextResult()

                    ' Each row of the second result set overwrites the values of every item, so
                    ' when several rows come back the last one wins. With no value rows, the items
                    ' keep their defaults.
                    Do While edr.Read
                        ' set values appropriately


                        For Each item As ExtendedPropertyInfo In Me
                            ' Columns are looked up by field name, and a value of Nothing leaves
                            ' the default in place.
                            Dim val = edr.GetValue(item.Name)
                            If val IsNot Nothing Then
                                ' load the value unbacked only sends if dirty
                                item.InitialValue = val
                            End If
                        Next
                    Loop


                End Using
            End Using
        End Using

        RaiseListChangedEvents = True
        IsReadOnly = True
    End Sub

#End Region

#Region "Client-side Code"


#End Region

#Region "Server-side Code"

    ''' <summary>
    ''' Fills the list from definitions the caller already holds plus one value row from the
    ''' caller's reader, with no database call of its own.
    ''' </summary>
    Protected Sub Child_Fetch(propertyInfo As List(Of ExtendedPropertyInfo), edr As ExtendedSafeDataReader)
        RaiseListChangedEvents = False
        IsReadOnly = False

        ' work on copies so the shared definitions keep their values
        Dim info As ExtendedPropertyInfo
        For Each info In propertyInfo
            Me.Add(info.Clone())
        Next

        For Each item As ExtendedPropertyInfo In Me
            Try
                ' Reading a column that is missing for a field throws. The exception is swallowed,
                ' so that item keeps its default and the remaining items still load.
                Dim val = edr.GetValue(item.Name)
                If val IsNot Nothing Then
                    item.InitialValue = val
                End If
            Catch ex As Exception
                ' doesn't exist
            End Try
        Next

        RaiseListChangedEvents = True
        IsReadOnly = True
    End Sub

#End Region

#Region "Criteria"

#Region "Command Criteria"

    ''' <summary>
    ''' Criteria for the Load command.
    ''' </summary>
    <Serializable()> _
    Protected Class ExtendedPropertyInfoCriteria

        Private _objectType As String
        Public ReadOnly Property ObjectType() As String
            Get
                Return _objectType
            End Get
        End Property

        Private _objectId As Integer
        Public ReadOnly Property ObjectId() As Integer
            Get
                Return _objectId
            End Get
        End Property
        ''' <summary>
        ''' Create a new instance of <see cref="ExtendedPropertyInfoCriteria" /> object.
        ''' </summary>
        Public Sub New(objectType As String, objectId As Integer)
            _objectType = objectType
            _objectId = objectId
        End Sub

    End Class
#End Region

#End Region

End Class
End Namespace
