' Holds one sales template as a read-only summary row, filled from a data reader that the caller
' has already positioned on a row. GetObject hands the reader to the CSLA data portal, which
' builds the object through the private constructor and calls Child_Fetch to copy the current
' row's columns into the registered properties. Nothing here reads ahead, advances or closes the
' reader, so the caller owns the reader and its loop.
Option Strict On
Option Explicit On
Imports Csla
Imports System.Data
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Common

Namespace Debtors

    <Serializable()> _
    Public Class SalesTemplateInfo
        Inherits CalvefenReadOnlyBase(Of SalesTemplateInfo)

#Region "Properties"

        ''' <summary>
        ''' Id overrides the base class member and is filled from the SalesTemplateId column, not
        ''' from a column named Id.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Private Shared ReadOnly _TemplateNumberProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.TemplateNumber)
        Public ReadOnly Property TemplateNumber() As String
            Get
                Return GetProperty(_TemplateNumberProperty)
            End Get
        End Property

        Private Shared ReadOnly _ReferenceProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Reference)
        Public ReadOnly Property Reference() As String
            Get
                Return GetProperty(_ReferenceProperty)
            End Get
        End Property

        Private Shared ReadOnly _DescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Description)
        Public ReadOnly Property Description() As String
            Get
                Return GetProperty(_DescriptionProperty)
            End Get
        End Property

        ''' <summary>
        ''' Customer holds the customer's numeric key, taken from the CustomerId column of the same
        ''' row that supplies the template values.
        ''' </summary>
        Private Shared ReadOnly _CustomerProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Customer)
        Public ReadOnly Property Customer() As Integer
            Get
                Return GetProperty(_CustomerProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerCode)
        Public ReadOnly Property CustomerCode() As String
            Get
                Return GetProperty(_CustomerCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CustomerNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.CustomerName)
        Public ReadOnly Property CustomerName() As String
            Get
                Return GetProperty(_CustomerNameProperty)
            End Get
        End Property

        Private Shared ReadOnly _IsActiveProperty As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsActive)
        Public ReadOnly Property IsActive() As Boolean
            Get
                Return GetProperty(_IsActiveProperty)
            End Get
        End Property

#End Region


#Region "Factory Methods"

        ''' <summary>
        ''' Private so that instances come only from GetObject through the data portal, which can
        ''' still reach a non-public constructor.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Meant to be called once per row while a list loader walks a reader: the caller calls
        ''' Read first, then GetObject; FetchChild builds the result as a child object, not a root.
        ''' </summary>
        Public Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SalesTemplateInfo
            Return DataPortal.FetchChild(Of SalesTemplateInfo)(edr)
        End Function

#End Region

#Region "Client Operations"
        ''' <summary>
        ''' Reads values by column name from the current row, so the query feeding the reader must
        ''' return all eight columns named here; CustomerCode and CustomerName come from plain Code
        ''' and Name columns, which the query must supply for the customer.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As Calvefen.Vision.Platform.Core.Data.ExtendedSafeDataReader)
            With edr
                LoadProperty(_IdProperty, .GetInteger("SalesTemplateId"))
                LoadProperty(_TemplateNumberProperty, .GetString("SalesTemplateNumber"))
                LoadProperty(_ReferenceProperty, .GetString("Reference"))
                LoadProperty(_DescriptionProperty, .GetString("Description"))
                LoadProperty(_CustomerProperty, .GetInteger("CustomerId"))
                LoadProperty(_CustomerCodeProperty, .GetString("Code"))
                LoadProperty(_CustomerNameProperty, .GetString("Name"))
                LoadProperty(_IsActiveProperty, .GetBoolean("IsActive"))
            End With
        End Sub
#End Region

    End Class

End Namespace
