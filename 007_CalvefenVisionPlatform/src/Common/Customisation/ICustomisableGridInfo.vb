' Describes a customisable grid: captions and images, an XML data source, a default layout stored
' as bytes, and the names of the fields that hold object and transaction types and ids. Permission
' checks cover add, edit, delete and access per ObjectType, and edit, delete and access per
' TransactionType.
Imports System.Drawing
Imports Calvefen.Vision.Platform.Core.Enumerations

Namespace Common.Customisation
  Public Interface ICustomisableGridInfo

    ReadOnly Property Id As Integer
    ReadOnly Property Caption As String
    ReadOnly Property Title As String
    ReadOnly Property Image As Image
    ReadOnly Property LargeImage As Image
    ReadOnly Property DataSourceXML As XElement
    ReadOnly Property DefaultLayout As Byte()
    ReadOnly Property DefaultObjectType As ObjectType
    ReadOnly Property ObjectTypeFieldName As String
    ReadOnly Property ObjectIdFieldName As String
    ReadOnly Property TransactionTypeFieldName As String
    ReadOnly Property TransactionIdFieldName As String
    ReadOnly Property AllowExport As Boolean

    Function CanAddItem(value As ObjectType) As Boolean
    Function CanEditItem(value As ObjectType) As Boolean
    Function CanDeleteItem(value As ObjectType) As Boolean
    Function CanAccessItem(value As ObjectType) As Boolean
    Function CanEditTransaction(value As TransactionType) As Boolean
    Function CanDeleteTransaction(value As TransactionType) As Boolean
    Function CanAccessTransaction(value As TransactionType) As Boolean

  End Interface
End Namespace
