' Holds the links of one sale and loads them through getSaleLinkInfo, creating one SaleLink per
' row. ParentId records the sale id set during Child_Fetch, and each SaleLink reads it through
' RootParent to stop a record being linked to itself. The three AddNew overloads turn an object
' type, a transaction type or a CLR type into a new SaleLink and add it to the list. Exists
' answers a separate yes or no question with a direct query.
Imports Csla
Imports Csla.Data
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Interfaces
Imports System.Data.SqlClient

Namespace ContactManagement
  ''' <summary>
  ''' Represents the list of sale link items.
  ''' </summary>
  <Serializable()>
  Public Class SaleLinkList
    Inherits CalvefenBusinessListBase(Of SaleLinkList, SaleLink)
    Implements ICRMLinkList

#Region " Properties "

    Public Overloads Overrides ReadOnly Property IsValid As Boolean Implements ICRMLinkList.IsValid
      Get
        ' Overridden so the list meets ICRMLinkList; it returns the base validity unchanged.
        Return MyBase.IsValid
      End Get
    End Property

    ''' <summary>
    ''' Represents the id of the item that the list related to
    ''' </summary>
    Public ReadOnly Property ParentId As Integer
      Get
        Return _ParentId
      End Get
    End Property
    ''' <summary>
    ''' Set only in Child_Fetch, so it stays 0 until a fetch runs.
    ''' </summary>
    Private _ParentId As Integer

#End Region

#Region " Methods "

    Public Function AddNew(ByVal ObjectId As Integer, ByVal ObjectType As Core.Enumerations.ObjectType) As Object Implements ICRMLinkList.AddNew
      ' The enum value is looked up in ObjectTypeInfoList and its Value is taken as a type name.
      ' First throws when no entry has that key, and Type.GetType returns Nothing rather than
      ' throwing when the name cannot be resolved.
      Return AddNew(ObjectId, Type.GetType(Core.Enumerations.ObjectTypeInfoList.GetList().First(Function(obj) obj.Key = ObjectType).Value, False, True))
    End Function

    Public Function AddNew(ByVal ObjectId As Integer, ByVal TransactionType As Core.Enumerations.TransactionType) As Object Implements ICRMLinkList.AddNew
      ' Uses the same mapping through TransactionTypeInfoList. The null-conditional returns
      ' Nothing only for an entry that is itself Nothing; First still throws when no key matches.
      Return AddNew(ObjectId, Type.GetType(Core.Enumerations.TransactionTypeInfoList.GetList().First(Function(obj) obj.Key = TransactionType)?.Value, False, True))
    End Function

    ''' <summary>
    ''' Adds a new link to the record with this id and type.
    ''' </summary>
    Public Function AddNew(ByVal ObjectId As Integer, ByVal ObjectType As Type) As SaleLink
        ' SaleLink.GetObject queries getLinkInfo for the record's code and description before the
        ' link is added to the list.
        Dim item As SaleLink = SaleLink.GetObject(ObjectId, ObjectType)
        Me.Add(item)
        Return item
    End Function

#End Region

#Region " Constructors "

    Private Sub New()
      'Enforce use of a factory method.
    End Sub

#End Region

#Region " Data Access "

    Friend Shared Function GetList(ByVal saleId As Integer) As SaleLinkList
      Return DataPortal.FetchChild(Of SaleLinkList)(saleId)
    End Function

    Friend Shared Function Exists(ByVal saleId As Integer, ByVal StageType As Core.Enumerations.StageType) As Boolean
      ' Returns True when either branch of the UNION ALL finds a row. The first branch finds any
      ' link of this sale whose linked record is not a Remark, Email, PhoneCall or Task
      ' transaction. The second finds any link row whose ParentId is this sale and whose type is
      ' Lead when StageType is Lead, or Opportunity for every other stage type. Only literal names
      ' are formatted into the text; saleId is bound as @ParentId and used in both branches.
      Return ScalarCommand.RecordExists(String.Format("SELECT NULL " & vbCrLf &
                                   "                                            FROM {0} " & vbCrLf &
                                   "                                           WHERE {1} = @ParentId" & vbCrLf &
                                   "                                             AND {2} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.Remark'" & vbCrLf &
                                   "                                             AND {3} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.Email'" & vbCrLf &
                                   "                                             AND {4} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.PhoneCall'" & vbCrLf &
                                   "                                             AND {5} <> 'Calvefen.Vision.Platform.ContactManagement.Transaction.Task'" & vbCrLf &
                                   "                                         UNION ALL" & vbCrLf &
                                   "                                          SELECT NULL " & vbCrLf &
                                   "                                            FROM {6} " & vbCrLf &
                                   "                                           WHERE {7} = @ParentId" & vbCrLf &
                                   "                                             AND {8} = '{9}'", _
                                   "[crm].[SaleLink]", _
                                   "SaleId", _
                                   "ParentTypeFullName", _
                                   "ParentTypeFullName", _
                                   "ParentTypeFullName", _
                                   "ParentTypeFullName", _
                                   "[crm].[SaleLink]", _
                                   "ParentId", _
                                   "ParentTypeFullName", _
                                   If(StageType = Core.Enumerations.StageType.Lead, "Calvefen.Vision.Platform.ContactManagement.Lead", "Calvefen.Vision.Platform.ContactManagement.Opportunity")), _
                                   "@ParentId", saleId)
    End Function

    Private Sub Child_Fetch(ByVal saleId As Integer)

      ' List-changed events are held back while rows are added and turned back on at the end.
      RaiseListChangedEvents = False
      ' The sale id is stored before any link is added, so RootParent.ParentId is already set for
      ' the links.
      _ParentId = saleId

      Using cm As ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

        Using cmd As SqlCommand = cm.Connection.CreateCommand()

          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = "[crm].[getSaleLinkInfo]"

          cmd.Parameters.AddWithValue("@SaleId", saleId)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader())
            While edr.Read()
              ' Each row becomes one SaleLink through its Child_Fetch; an empty result leaves the
              ' list empty.
              Me.Add(SaleLink.GetObject(edr))
            End While
          End Using
        End Using
      End Using

      RaiseListChangedEvents = True
    End Sub

#End Region

  End Class

End Namespace
