' Provides a read-only lookup entry for a service action template, shaped for combo boxes, checked
' lists and web lookups through the three interfaces it implements. Its four fields are filled
' once in Child_Fetch from the same columns ServiceActionTemplateInfo reads. The list reaches
' Child_Fetch for each reader row by calling GetObject, which goes through the CSLA data portal.
' Each property backs matching members of several interfaces at once, so changing a property's
' type or meaning affects every lookup consumer.
Option Strict On
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Reporting

Namespace Service

    <Serializable()> _
    Public NotInheritable Class ServiceActionTemplateLookupInfo
        Inherits CalvefenReadOnlyBase(Of ServiceActionTemplateLookupInfo)
        Implements ILookupInfo, IComboCheckedList, IWebLookupInfo

#Region " Business Properties and Methods "

        Private _Id As Integer
        Private _Code As String
        Private _Description As String
        Private _Active As Boolean

        Public Overrides ReadOnly Property Id As Integer Implements _
            ILookupInfo.Id _
            , IComboCheckedList.Id _
            , IWebLookupInfo.Id
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Code As String Implements _
            ILookupInfo.Code _
            , IComboCheckedList.Code _
            , IWebLookupInfo.Code
            Get
                Return _Code
            End Get
        End Property

        Public ReadOnly Property Description As String Implements _
            ILookupInfo.Description _
            , IComboCheckedList.Description _
            , IWebLookupInfo.Description
            Get
                Return _Description
            End Get
        End Property

        ''' <summary>
        ''' Only IComboCheckedList and IWebLookupInfo map to Active; ILookupInfo is not among its
        ''' Implements targets.
        ''' </summary>
        Public ReadOnly Property Active As Boolean Implements _
            IComboCheckedList.Active _
            , IWebLookupInfo.Active
            Get
                Return _Active
            End Get
        End Property

#End Region

#Region " Constructor "

        Private Sub New()
            ' Prevent direct creation
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Expects the reader to be on a row already, because the list's loop advances it.
        ''' </summary>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As ServiceActionTemplateLookupInfo

            Return DataPortal.FetchChild(Of ServiceActionTemplateLookupInfo)(edr)

        End Function

        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                _Id = .GetInteger("ServiceActionTemplateId")
                ' The code value comes from the ServiceActionTemplateNumber column.
                _Code = .GetString("ServiceActionTemplateNumber")
                _Description = .GetString("Description")
                _Active = .GetBoolean("IsActive")
            End With

        End Sub

#End Region

    End Class

End Namespace
