' Holds one read-only export row that pairs a service item with a contract, with descriptions for
' both and a start and end date. The list's fetch passes its open reader to GetObject, which goes
' through the CSLA child data portal to Child_Fetch. Child_Fetch loads every registered property
' from the current row, and the public properties only read those stored values back.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Csla.Data

Namespace Export
<TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of ServiceItemContractExportInfo)))>
Public Class ServiceItemContractExportInfo
    Inherits CalvefenReadOnlyBase(Of ServiceItemContractExportInfo)

#Region " Business Methods "

#Region " Properties "


    ''' <summary>
    ''' Registered once per type and overriding the base Id; Child_Fetch fills it from the
    ''' ServiceItemContractId column, not from an Id column.
    ''' </summary>
    Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
    Public Overrides ReadOnly Property Id As Integer
        Get
            Return ReadProperty(_IdProperty)
        End Get
    End Property

    ''' <summary>
    ''' Derived rather than stored, so it always tracks Id: an Id of 42 gives the Code "42".
    ''' </summary>
    Public ReadOnly Property Code As String
        Get
            Return Id.ToString()
        End Get
    End Property


    Private Shared ReadOnly _serviceItemProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItem)
    Public ReadOnly Property ServiceItem As String
        Get
            Return ReadProperty(_serviceItemProperty)
        End Get
    End Property

    Private Shared ReadOnly _ServiceItemDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ServiceItemDescription)
    Public ReadOnly Property ServiceItemDescription As String
        Get
            Return ReadProperty(_ServiceItemDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _ContractProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Contract)
    Public ReadOnly Property Contract As String
        Get
            Return ReadProperty(_ContractProperty)
        End Get
    End Property


    Private Shared ReadOnly _ContractDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ContractDescription)
    Public ReadOnly Property ContractDescription As String
        Get
            Return ReadProperty(_ContractDescriptionProperty)
        End Get
    End Property

    Private Shared ReadOnly _StartDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.StartDate)
    Public ReadOnly Property StartDate As Date
        Get
            Return ReadProperty(_StartDateProperty)
        End Get
    End Property
    Private Shared ReadOnly _EndDateProperty As PropertyInfo(Of Date) = RegisterProperty(Of Date)(Function(c) c.EndDate)

    Public ReadOnly Property EndDate As Date
        Get
            Return ReadProperty(_EndDateProperty)
        End Get
    End Property

#End Region

#End Region

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Data Access "

    ''' <summary>
    ''' The list calls this once per row while the reader sits on that row; FetchChild routes to
    ''' Child_Fetch with the same reader and returns the loaded child.
    ''' </summary>
    Friend Shared Function GetObject(ByVal dr As ExtendedSafeDataReader) As ServiceItemContractExportInfo
        Return DataPortal.FetchChild(Of ServiceItemContractExportInfo)(dr)
    End Function

    ''' <summary>
    ''' Reads only the current row and never calls Read, so the caller's loop owns the reader
    ''' position. LoadProperty sets values directly, which is how these getter-only properties
    ''' receive data.
    ''' </summary>
    Private Overloads Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

        With edr
            LoadProperty(_IdProperty, .GetInteger("ServiceItemContractId"))
            LoadProperty(_serviceItemProperty, .GetString("ServiceItem"))
            LoadProperty(_ServiceItemDescriptionProperty, .GetString("ServiceItemDescription"))
            LoadProperty(_ContractProperty, .GetString("Contract"))
            LoadProperty(_ContractDescriptionProperty, .GetString("ContractDescription"))
            LoadProperty(_StartDateProperty, .GetDateTime("StartDate"))
            LoadProperty(_EndDateProperty, .GetDateTime("EndDate"))

        End With
    End Sub

#End Region

End Class
End Namespace
