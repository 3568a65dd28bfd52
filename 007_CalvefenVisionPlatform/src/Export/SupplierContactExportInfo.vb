' Holds one read-only supplier contact row from the export: identity, supplier, name and contact
' details, plus Boolean flags for statements, purchase documents, payments and receipts. GetObject
' passes the current reader row to the CSLA data portal, which calls Child_Fetch. Child_Fetch
' copies each column into a registered property with LoadProperty, and the public properties only
' read those values back. SupplierContactExportInfoList calls GetObject once for each row while
' the reader is positioned on it.
Imports System.ComponentModel
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data


Namespace Export
    ''' <summary>
    ''' Type descriptor queries for this class, such as those made by data binding, are answered by
    ''' CalvefenTypeDescriptionProvider for this type instead of plain reflection.
    ''' </summary>
    <TypeDescriptionProvider(GetType(CalvefenTypeDescriptionProvider(Of SupplierContactExportInfo)))> _
    Public Class SupplierContactExportInfo
        Inherits CalvefenReadOnlyBase(Of SupplierContactExportInfo)

#Region " Business Methods "

#Region " Business Properties "

        'Contact Details
        Public Overrides ReadOnly Property Id() As Integer
            Get
                ' This overrides the base class Id, and its value is the one Child_Fetch loads
                ' from the Code column.
                Return ReadProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Each PropertyInfo is registered once per type from a lambda that names its property, and
        ''' it is the key that ReadProperty and LoadProperty share. Because the lambda refers to the
        ''' property itself, the registered name follows any rename of the property.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property Code() As String
            Get
                ' Code has no field of its own and only formats the Id as text, so an Id of 1042
                ' reads as "1042".
                Return String.Format("{0}", ReadProperty(_IdProperty))
            End Get
        End Property

        ''' <summary>
        ''' The supplier is held as the text the export view supplies, not as an object reference.
        ''' </summary>
        Public ReadOnly Property Supplier() As String
            Get
                Return ReadProperty(_SupplierProperty)
            End Get
        End Property
        Private Shared ReadOnly _SupplierProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Supplier)

        Public ReadOnly Property Salutation() As String
            Get
                Return ReadProperty(_SalutationProperty)
            End Get
        End Property
        Private Shared ReadOnly _SalutationProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Salutation)

        Public ReadOnly Property FirstName() As String
            Get
                Return ReadProperty(_FirstNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _FirstNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.FirstName)

        Public ReadOnly Property LastName() As String
            Get
                Return ReadProperty(_LastNameProperty)
            End Get
        End Property
        Private Shared ReadOnly _LastNameProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.LastName)

        Public ReadOnly Property IsPrimary() As Boolean
            Get
                Return ReadProperty(_isPrimary)
            End Get
        End Property
        Private Shared ReadOnly _isPrimary As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.IsPrimary)

        Public ReadOnly Property Email() As String
            Get
                Return ReadProperty(_EmailProperty)
            End Get
        End Property
        Private Shared ReadOnly _EmailProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Email)

        Public ReadOnly Property Telephone() As String
            Get
                Return ReadProperty(_TelephoneProperty)
            End Get
        End Property
        Private Shared ReadOnly _TelephoneProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Telephone)

        Public ReadOnly Property Fax() As String
            Get
                Return ReadProperty(_FaxProperty)
            End Get
        End Property
        Private Shared ReadOnly _FaxProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Fax)

        Public ReadOnly Property Mobile() As String
            Get
                Return ReadProperty(_MobileProperty)
            End Get
        End Property
        Private Shared ReadOnly _MobileProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Mobile)

        Public ReadOnly Property Position() As String
            Get
                Return ReadProperty(_PositionProperty)
            End Get
        End Property
        Private Shared ReadOnly _PositionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.Position)

        ''' <summary>
        ''' SendStatement and the flags after it are plain Booleans copied from columns of the same
        ''' name, and nothing in this class combines or checks them.
        ''' </summary>
        Public ReadOnly Property SendStatement() As Boolean
            Get
                Return ReadProperty(_SendStatement)
            End Get
        End Property
        Private Shared ReadOnly _SendStatement As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.SendStatement)

        Public ReadOnly Property PurchaseRequisition() As Boolean
            Get
                Return ReadProperty(_PurchaseRequisition)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseRequisition As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseRequisition)

        Public ReadOnly Property PurchaseOrder() As Boolean
            Get
                Return ReadProperty(_PurchaseOrder)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseOrder As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseOrder)

        Public ReadOnly Property PurchaseDelivery() As Boolean
            Get
                Return ReadProperty(_PurchaseDelivery)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseDelivery As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseDelivery)

        Public ReadOnly Property PurchaseInvoice() As Boolean
            Get
                Return ReadProperty(_PurchaseInvoice)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseInvoice As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseInvoice)

        Public ReadOnly Property PurchaseReturn() As Boolean
            Get
                Return ReadProperty(_PurchaseReturn)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseReturn As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseReturn)

        Public ReadOnly Property PurchaseCredit() As Boolean
            Get
                Return ReadProperty(_PurchaseCredit)
            End Get
        End Property
        Private Shared ReadOnly _PurchaseCredit As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.PurchaseCredit)

        Public ReadOnly Property Payment() As Boolean
            Get
                Return ReadProperty(_payment)
            End Get
        End Property
        Private Shared ReadOnly _payment As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Payment)

        Public ReadOnly Property Receipt() As Boolean
            Get
                Return ReadProperty(_Receipt)
            End Get
        End Property
        Private Shared ReadOnly _Receipt As PropertyInfo(Of Boolean) = RegisterProperty(Of Boolean)(Function(c) c.Receipt)

#End Region

#End Region

#Region " Child Creation "

        ''' <summary>
        ''' Factory method.  Creates a new SupplierContactExportInfo
        ''' </summary>
        ''' <returns>A reference to the created SupplierContactExportInfo</returns>
        Friend Shared Function GetObject(ByVal edr As ExtendedSafeDataReader) As SupplierContactExportInfo
            ' FetchChild creates the object as a child through the data portal and calls
            ' Child_Fetch with this same reader. The reader must therefore already sit on the row,
            ' and this call does not advance it.
            Return DataPortal.FetchChild(Of SupplierContactExportInfo)(edr)
        End Function


#End Region

#Region " Constructors "

        ''' <summary>
        ''' The data portal needs a parameterless constructor to create the instance before
        ''' Child_Fetch fills it.
        ''' </summary>
        Public Sub New()


        End Sub


#End Region

#Region " Data Access "


        ''' <summary>
        ''' Reads each column by name from the current row, so the order of the LoadProperty calls
        ''' does not matter. LoadProperty sets values without the authorization and rule checks that
        ''' a setter would run, which is how these read-only properties receive their data.
        ''' </summary>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            With edr
                ' The column is named Code but feeds Id, and the Code property then turns this
                ' integer back into text.
                LoadProperty(_IdProperty, .GetInteger("Code"))
                LoadProperty(_SupplierProperty, .GetString("Supplier"))
                LoadProperty(_FirstNameProperty, .GetString("FirstName"))
                LoadProperty(_LastNameProperty, .GetString("LastName"))

                LoadProperty(_isPrimary, .GetBoolean("IsPrimary"))
                LoadProperty(_SalutationProperty, .GetString("Salutation"))
                LoadProperty(_EmailProperty, .GetString("Email"))
                LoadProperty(_TelephoneProperty, .GetString("Telephone"))
                LoadProperty(_FaxProperty, .GetString("Fax"))
                LoadProperty(_MobileProperty, .GetString("Mobile"))
                LoadProperty(_PositionProperty, .GetString("Position"))
                LoadProperty(_SendStatement, .GetBoolean("SendStatement"))

                ' The purchase document flags, Payment and Receipt each map one to one onto a
                ' column of the same name.
                LoadProperty(_PurchaseRequisition, .GetBoolean("PurchaseRequisition"))
                LoadProperty(_PurchaseOrder, .GetBoolean("PurchaseOrder"))
                LoadProperty(_PurchaseDelivery, .GetBoolean("PurchaseDelivery"))
                LoadProperty(_PurchaseInvoice, .GetBoolean("PurchaseInvoice"))
                LoadProperty(_PurchaseReturn, .GetBoolean("PurchaseReturn"))
                LoadProperty(_PurchaseCredit, .GetBoolean("PurchaseCredit"))
                LoadProperty(_payment, .GetBoolean("Payment"))
                LoadProperty(_Receipt, .GetBoolean("Receipt"))

            End With
        End Sub


#End Region

    End Class
End Namespace
