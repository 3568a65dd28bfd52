Option Explicit On
Option Strict On

Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Csla
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data
Imports Calvefen.Vision.Platform.Commands

Namespace Creditors
    ''' <summary>
    ''' Read-only view of a supplier address of one AddressType. IsValid tells whether a stored row
    ''' was found.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class AddressDetailInfo
        Inherits CalvefenReadOnlyBase(Of AddressDetailInfo)


#Region "Business Methods"

#Region " Properties "

        ''' <summary>
        ''' Loads one supplier address, picked by supplier id and address type, from the
        ''' [cr].[Address] table into read-only CSLA managed properties. Control runs from GetObject
        ''' through the CSLA data portal's FetchChild, which creates the object through the private
        ''' constructor and calls Child_Fetch with the same two arguments. Child_Fetch opens a
        ''' platform connection, runs a parameterized query and loads the first matching row. Values
        ''' are set only through LoadProperty inside Child_Fetch, and the public getters only read
        ''' them back. ToString joins the five text fields into one formatted address.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Int32) = RegisterProperty(Of Int32)(Function(p) p.Id)
        ''' <summary>
        ''' Overrides the base Id. Here it holds the AddressId column, not the supplier id passed to
        ''' GetObject.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Int32
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        ''' <summary>
        ''' RegisterProperty takes the property name from the lambda, so each lambda must name the
        ''' public property declared just below its field.
        ''' </summary>
        Private Shared ReadOnly _StreetProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Street)
        Public ReadOnly Property Street() As String
            Get
                Return GetProperty(_StreetProperty)
            End Get
        End Property

        Private Shared ReadOnly _SuburbProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Suburb)
        Public ReadOnly Property Suburb() As String
            Get
                Return GetProperty(_SuburbProperty)
            End Get
        End Property

        Private Shared ReadOnly _StateProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.State)
        Public ReadOnly Property State() As String
            Get
                Return GetProperty(_StateProperty)
            End Get
        End Property

        Private Shared ReadOnly _PostCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.PostCode)
        Public ReadOnly Property PostCode() As String
            Get
                Return GetProperty(_PostCodeProperty)
            End Get
        End Property

        Private Shared ReadOnly _CountryProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(p) p.Country)
        Public ReadOnly Property Country() As String
            Get
                Return GetProperty(_CountryProperty)
            End Get
        End Property

        ''' <summary>
        ''' Filled from the fetch argument rather than a column, since the query's filter makes them
        ''' equal.
        ''' </summary>
        Private Shared ReadOnly _AddressTypeProperty As PropertyInfo(Of AddressType) = RegisterProperty(Of AddressType)(Function(p) p.AddressType)
        Public ReadOnly Property AddressType() As AddressType
            Get
                Return GetProperty(_AddressTypeProperty)
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Stays False unless Child_Fetch read a row; when False, no property has been loaded.
        ''' </summary>
        Private _isValid As Boolean = False
        ''' <summary>
        ''' Callers should check this before trusting any other property, because a missing row
        ''' raises no error.
        ''' </summary>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _isValid
            End Get
        End Property

        ''' <summary>
        ''' Formats whatever is loaded and does not check IsValid.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Arguments go in street, suburb, state, postcode, country order, which differs from
            ' the order Child_Fetch loads them.
            Return CommonCommands.FormatAddress(Street, Suburb, State, PostCode, Country)
        End Function

#Region " Data Access "

        ''' <summary>
        ''' Private, so code outside the class gets instances only through GetObject and the data
        ''' portal.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Always queries, even for a parentId of 0 or less, unlike Address.GetObject, which
        ''' creates a blank address in that case.
        ''' </summary>
        Friend Shared Function GetObject(ByVal parentId As Integer, ByVal addressType As AddressType) As AddressDetailInfo
            ' FetchChild calls the Child_Fetch overload whose parameters match (Integer,
            ' AddressType), so GetObject(42, t) runs Child_Fetch(42, t) on a fresh instance.
            Return DataPortal.FetchChild(Of AddressDetailInfo)(parentId, addressType)
        End Function


        ''' <summary>
        ''' Reads the same table and filter as Address.Child_Fetch, so both see the same row.
        ''' </summary>
        Private Sub Child_Fetch(ByVal parentId As Integer, ByVal addressType As AddressType)
            Using ctx As Csla.Data.ConnectionManager(Of SqlConnection) = ConnectionManager.GetCompanyManager(ConnectionManager.ConnectionType.Platform)

                Using cmd As SqlCommand = ctx.Connection.CreateCommand
                    cmd.CommandType = CommandType.Text
                    ' Only fixed literals are formatted in, giving "SELECT * FROM [cr].[Address]
                    ' WHERE SupplierId = @SupplierId AND AddressTypeId = @AddressTypeId". The
                    ' caller's values reach the query only through the parameters below.
                    cmd.CommandText = String.Format("SELECT * FROM {0} WHERE {1} = @SupplierId AND {2} = @AddressTypeId", "[cr].[Address]", "SupplierId", "AddressTypeId")
                    cmd.Parameters.AddWithValue("@SupplierId", parentId)
                    ' The AddressType enum value itself is passed and matched against the
                    ' AddressTypeId column.
                    cmd.Parameters.AddWithValue("@AddressTypeId", addressType)

                    Using dr As New ExtendedSafeDataReader(cmd.ExecuteReader)
                        With dr
                            ' Only the first matching row is read. With no row the object keeps
                            ' its unloaded values, AddressType included.
                            If .Read Then
                                ' Set only on this branch, so an empty result leaves IsValid
                                ' False.
                                _isValid = True
                                ' The row's own key becomes Id; the supplier id is used only as a
                                ' filter and is not stored.
                                LoadProperty(_IdProperty, .GetInteger("AddressId"))
                                LoadProperty(_AddressTypeProperty, addressType)
                                LoadProperty(_StreetProperty, .GetString("Street"))
                                LoadProperty(_SuburbProperty, .GetString("Suburb"))
                                LoadProperty(_StateProperty, .GetString("State"))
                                LoadProperty(_CountryProperty, .GetString("Country"))
                                LoadProperty(_PostCodeProperty, .GetString("PostCode"))
                            End If
                        End With
                    End Using
                End Using
            End Using
        End Sub


#End Region

#End Region

    End Class
End Namespace
