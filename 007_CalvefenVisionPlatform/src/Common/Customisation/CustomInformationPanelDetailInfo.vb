Imports System.ComponentModel.DataAnnotations
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Attributes
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Core.Data
Imports System.Xml.Linq

Namespace Common.Customisation

  ''' <summary>
  ''' This class returns an assoicated custom information panel object based on its type.
  ''' </summary>
  <Serializable()>
  Public Class CustomInformationPanelDetailInfo
    Inherits CalvefenReadOnlyBase(Of CustomInformationPanelDetailInfo)

#Region " Business and Validation Rules "

#Region " Properties "

    Public Overrides ReadOnly Property Id As Int32
      Get
        Return _Id
      End Get
    End Property
    Private _Id As Integer

    ''' <summary>
    ''' After system check for the object type we can call.
    ''' </summary>
    Public ReadOnly Property ObjectType As ObjectType
      Get
        Return _ObjectType
      End Get
    End Property
    Private _ObjectType As ObjectType

    ''' <summary>
    ''' BCBS description - property not used internally but up to other apps (may be xml doc name etc)
    ''' </summary>
    Public ReadOnly Property Description As String
      Get
        Return _Description
      End Get
    End Property
    Private _Description As String

    ''' <summary>
    ''' doc data source
    ''' </summary>
    Public ReadOnly Property DataSourceXML As XElement
      Get
        Return _DataSourceXML
      End Get
    End Property
    Private _DataSourceXML As XElement

    ''' <summary>
    ''' Default layout data
    ''' </summary>
    Public ReadOnly Property DefaultLayout As Byte()
      Get
        Return _DefaultLayout
      End Get
    End Property
    Private _DefaultLayout As Byte()

#End Region

#Region " Web Methods "

#End Region

#End Region

#Region " Factory Methods "

    ''' <summary>
    ''' Get CustomInformationPanel by ID
    ''' </summary>
    ''' <param name="id">Id</param>
    ''' <returns>Information Panel data object</returns>
    Public Shared Function GetObject(ByVal id As Integer) As CustomInformationPanelDetailInfo
      ' Uses a root DataPortal.Fetch, not FetchChild, so this object can be loaded on its own.
      Return DataPortal.Fetch(Of CustomInformationPanelDetailInfo)(New SingleCriteria(Of CustomInformationPanelDetailInfo, Int32)(id))
    End Function

    ''' <summary>
    ''' Get CustomInformationPanel by type ID
    ''' </summary>
    ''' <param name="type">object type</param>
    ''' <returns>Information Panel data object</returns>
    Public Shared Function GetObject(type As ObjectType) As CustomInformationPanelDetailInfo
      ' Finds the id of the active CustomDataLookup row for the object type, then loads that row
      ' through the id overload.
      Return GetObject(ScalarCommand.Execute(Of Int32)(String.Format("SELECT {0} FROM {1} WHERE {2}=@ObjectTypeId AND {3}=1", "CustomDataLookupId", "[admin].[CustomDataLookup]", "ObjectTypeId", "IsActive"), "@ObjectTypeId", Convert.ToInt32(type)))
    End Function

#End Region

#Region " Data Access "

    ''' <summary>
    ''' Only the first row returned is read. If no row comes back, every field keeps its default
    ''' value, for example Id stays 0.
    ''' </summary>
    Private Overloads Sub DataPortal_Fetch(criteria As SingleCriteria(Of CustomInformationPanelDetailInfo, Int32))
      Const sProc As String = "[admin].[getCustomDataLookup]"

      Using cm = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)
        Using cmd = cm.Connection.CreateCommand
          cmd.CommandType = CommandType.StoredProcedure
          cmd.CommandText = sProc

          cmd.Parameters.AddWithValue("@CustomDataLookupId", criteria.Value)

          Using edr As New ExtendedSafeDataReader(cmd.ExecuteReader)
            If edr.Read Then
              With edr
                Me._Id = .GetInteger("CustomDataLookupId")
                Me._Description = edr.GetString("Description")
                ' QueryXML must hold well-formed XML. XElement.Parse throws otherwise, and the
                ' fetch fails.
                Me._DataSourceXML = XElement.Parse(edr.GetString("QueryXML"))
                ' GetValue returns Object, so this is a late-bound conversion to Byte(). The
                ' column must hold binary data, or the cast fails at run time.
                Me._DefaultLayout = .GetValue("DefaultLayout")
              End With
            End If
          End Using
        End Using
      End Using
    End Sub

#End Region

  End Class


End Namespace
