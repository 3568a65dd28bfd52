' Editable child object for one segment of a product structure, held in a
' ProductStructureSegmentList whose RootParent is a ProductStructure. A segment is either created
' with a generated id or loaded from a reader row, and a rule checks its structure type against
' its sibling segments. It is saved through a merge procedure, which receives its parent id and a
' sort order taken from its position in the list, and deleted through a delete procedure. Once the
' root reports that the structure is in use, CanWriteProperty blocks edits.
Option Strict On
Imports Calvefen.Vision.Platform.Core
Imports Csla
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Validation

Namespace Inventory

   <Serializable()> _
   Public NotInheritable Class ProductStructureSegment
      Inherits CalvefenGeneralBusinessBase(Of ProductStructureSegment)

      ''' <summary>
      ''' Unique identifier for produy structure
      ''' </summary>
      Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)


      Public Overrides ReadOnly Property Id() As Integer
         Get
            Return GetProperty(_IdProperty)
         End Get
      End Property

      ''' <summary>
      ''' Structure type id of the segment
      ''' </summary>
      Private Shared ReadOnly _StructureTypeIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.StructureTypeId)

      ''' <summary>
      ''' Structure type id of the segment
      ''' </summary>
      <Required> _
      Public Property StructureTypeId() As Integer
         Get
            Return GetProperty(_StructureTypeIdProperty)
         End Get
         Set(ByVal value As Integer)
            SetProperty(_StructureTypeIdProperty, value)
         End Set
      End Property

      ''' <summary>
      ''' Separator of the segment
      ''' </summary>
      Private Shared ReadOnly _SeparatorProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Separator)

      ''' <summary>
      ''' Separator of the segment
      ''' </summary>
      <StringLength(1)> _
      Public Property Separator() As String
         Get
            Return GetProperty(_SeparatorProperty)
         End Get
         Set(ByVal value As String)
            SetProperty(_SeparatorProperty, value)
         End Set
      End Property

      ''' <summary>
      ''' Sort Order of the segment
      ''' </summary>
        Public ReadOnly Property SortOrder() As Integer
            Get
                If Parent Is Nothing Then
                    Return Integer.MaxValue
                Else
                    ' Sort order is the segment's 1-based position in its parent list. For
                    ' example, the third segment has IndexOf 2 and so SortOrder 3. A segment with
                    ' no parent returns Integer.MaxValue.
                    Return CType(Parent, IList).IndexOf(Me) + 1
                End If

            End Get
        End Property
      ''' <summary>
      ''' SortOrder is computed, not stored, so moving a segment does not make it dirty. This lets
      ''' code in the assembly flag the segment for saving anyway.
      ''' </summary>
      Friend Sub MarkAsDirty()
         MarkDirty()
      End Sub

      ''' <summary>
      ''' While attached to a list that has a root, every property's writability depends only on
      ''' ProductStructureUsed(), and the base check is skipped. A detached segment falls back to
      ''' the base rules.
      ''' </summary>
      Public Overrides Function CanWriteProperty(propertyName As String) As Boolean
         If Me.Parent IsNot Nothing AndAlso CType(Me.Parent, ProductStructureSegmentList).RootParent IsNot Nothing Then
            Return Not CType(Me.Parent, ProductStructureSegmentList).RootParent.ProductStructureUsed()
         Else
            Return MyBase.CanWriteProperty(propertyName)
         End If
      End Function

#Region "Validation Rules"
      Protected Overrides Sub AddBusinessRules()
         MyBase.AddBusinessRules()

         ' The uniqueness rule is attached to StructureTypeId with priority 5, so it is evaluated
         ' when that property changes.
         ValidationRules.AddRule(Of ProductStructureSegment)(AddressOf CheckUniqueStructureType, _StructureTypeIdProperty, 5)

      End Sub


      ''' <summary>
      ''' Check unique values of structure type entered in grid. No duplicate structure type value in rows.
      ''' </summary>
      ''' <param name="target"></param>
      ''' <param name="e"></param>
      ''' <returns></returns>
      ''' <remarks></remarks>
      Private Shared Function CheckUniqueStructureType(ByVal target As ProductStructureSegment, ByVal e As Csla.Validation.RuleArgs) As Boolean
         ' Compares against every sibling, including this segment, which is excluded by Id. For
         ' example, with siblings of types 1 and 2, setting this segment to 2 fails the rule. A
         ' detached segment always passes.
         If target.Parent IsNot Nothing Then
            For Each segment As ProductStructureSegment In CType(target.Parent, ProductStructureSegmentList)
               If target.StructureTypeId = segment.StructureTypeId AndAlso target.Id <> segment.Id Then
                  e.Description = "Duplicate structure types are not allowed"
                  Return False
               End If
            Next
         End If
         Return True
      End Function
#End Region

#Region "Constructors & Factory"

      Private Sub New()
         DisableIEditableObject = True
      End Sub

      Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ProductStructureSegment
         Return DataPortal.FetchChild(Of ProductStructureSegment)(dr)
      End Function

      ''' <summary>
      ''' CreateChild runs Child_Create, which assigns a provisional id before the base creation
      ''' logic.
      ''' </summary>
      Friend Shared Function NewObject() As ProductStructureSegment
         Return DataPortal.CreateChild(Of ProductStructureSegment)()
      End Function

      Protected Overrides Sub Child_Create()
         ' A new segment needs an id before it is saved, so the duplicate check can tell it apart
         ' from its siblings. That id is then sent to the merge procedure, and DoInsertUpdate
         ' replaces it with the returned value.
         LoadProperty(_IdProperty, GetNextId())
         MyBase.Child_Create()
      End Sub

      ''' <summary>
      ''' LoadProperty sets the values without running rules or marking the object dirty, so a
      ''' fetched segment starts clean.
      ''' </summary>
      Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)
         With edr
            LoadProperty(_IdProperty, .GetInteger("ProductStructureSegmentId"))
            LoadProperty(_StructureTypeIdProperty, .GetInteger("StructureTypeId"))
            LoadProperty(_SeparatorProperty, .GetString("Separator"))
         End With

      End Sub

      ''' <summary>
      ''' Insert and update share one merge procedure. The procedure decides between them from the
      ''' id it receives.
      ''' </summary>
      Private Overloads Sub Child_Insert(ByVal parent As ProductStructure)
         DoInsertUpdate(parent)
      End Sub

      ''' <summary>
      ''' Same path as insert, so an existing segment also sends its current SortOrder.
      ''' </summary>
      Private Overloads Sub Child_Update(ByVal parent As ProductStructure)
         DoInsertUpdate(parent)
      End Sub

      ''' <summary>
      ''' Deletes by id only; the parent argument is not used.
      ''' </summary>
      Private Overloads Sub Child_DeleteSelf(ByVal parent As ProductStructure)
         Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand()
               cmd.CommandType = CommandType.StoredProcedure
               cmd.CommandText = "[ic].[deleteProductStructureSegment]"
               cmd.Parameters.AddWithValue("@ProductStructureSegmentId", ReadProperty(_IdProperty))
               cmd.ExecuteNonQuery()
            End Using

         End Using
      End Sub
#End Region

#Region " Object Methods "

      Private Sub DoInsertUpdate(ByVal parent As ProductStructure)
         Using cm As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
            Using cmd As SqlCommand = cm.Connection.CreateCommand()
               cmd.CommandType = CommandType.StoredProcedure
               cmd.CommandText = "[ic].[mergeProductStructureSegment]"

               ' InputOutput: the current id is sent in, and the value the procedure leaves in the
               ' parameter is read back after execution.
               Dim dp As New SqlParameter("@ProductStructureSegmentId", SqlDbType.Int)
                    dp.Direction = ParameterDirection.InputOutput
                    dp.Value = Id

               ' Lets the getters below read values without property access checks while the
               ' command parameters are built.
               Using BypassPropertyChecks
                  With cmd
                     .Parameters.Add(dp)
                     .Parameters.AddWithValue("@ProductStructureId", parent.Id)
                     .Parameters.AddWithValue("@StructureTypeId", StructureTypeId)
                     ' Taken from the segment's position in the list at save time, so the stored
                     ' order follows the current list order.
                     .Parameters.AddWithValue("@SortOrder", SortOrder)
                     .Parameters.AddWithValue("@Separator", Separator)
                     .ExecuteNonQuery()

                     ' Stores the database id so later updates and deletes address the saved row.
                     ' A DBNull value here would make Convert.ToInt32 throw.
                     LoadProperty(_IdProperty, Convert.ToInt32(dp.Value))
                  End With
               End Using

            End Using
         End Using

      End Sub

#End Region


   End Class

End Namespace
