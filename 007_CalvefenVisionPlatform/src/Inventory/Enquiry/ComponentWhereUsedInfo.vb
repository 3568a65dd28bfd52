Imports Csla
Imports Calvefen.Vision.Platform.Core

Namespace Inventory.Enquiry

    ''' <summary>
    ''' One parent-to-child usage row from the where-used procedure.
    ''' </summary>
    <Serializable()>
    Public Class ComponentWhereUsedInfo
        Inherits Core.CalvefenReadOnlyBase(Of ComponentWhereUsedInfo)

#Region " Properties Definition "

        ''' <summary>
        ''' Filled from ParentProductId, not from a row key.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)
        ''' <summary>
        ''' Friend and not ReadOnly, unlike the other field definitions, so code elsewhere in the
        ''' assembly can use the child-product field definition.
        ''' </summary>
        Friend Shared _ComponentProductIdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.ComponentProductId)
        ''' <summary>
        ''' Quantity of the child used by the parent, taken as stored. No unit conversion or wastage
        ''' is applied.
        ''' </summary>
        Private Shared ReadOnly _ComponentQuantityProperty As PropertyInfo(Of Decimal) = RegisterProperty(Of Decimal)(Function(c) c.ComponentQuantity)
        Private Shared ReadOnly _AssemblyCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssemblyCode)
        Private Shared ReadOnly _AssemblyDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.AssemblyDescription)
        Private Shared ReadOnly _ComponentCodeProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ComponentCode)
        Private Shared ReadOnly _ComponentDescriptionProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.ComponentDescription)
        ''' <summary>
        ''' Formatted parent label, built at fetch from ParentCode and ParentDescription.
        ''' </summary>
        Private Shared ReadOnly _MainAssemblyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.MainAssembly)
        ''' <summary>
        ''' Formatted child label, built the same way from ChildCode and ChildDescription.
        ''' </summary>
        Private Shared ReadOnly _SubAssemblyProperty As PropertyInfo(Of String) = RegisterProperty(Of String)(Function(c) c.SubAssembly)

#End Region

#Region " Properties "

        ''' <summary>
        ''' Holds the parent product id rather than a row key. It repeats whenever the procedure
        ''' returns the same parent more than once.
        ''' </summary>
        Public Overrides ReadOnly Property Id() As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property

        Public ReadOnly Property ComponentProductId() As Integer
            Get
                Return GetProperty(_ComponentProductIdProperty)
            End Get
        End Property

        Public ReadOnly Property ComponentQuantity() As Decimal
            Get
                Return GetProperty(_ComponentQuantityProperty)
            End Get
        End Property

        Public ReadOnly Property AssemblyCode() As String
            Get
                Return GetProperty(_AssemblyCodeProperty)
            End Get
        End Property

        Public ReadOnly Property AssemblyDescription() As String
            Get
                Return GetProperty(_AssemblyDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property ComponentCode() As String
            Get
                Return GetProperty(_ComponentCodeProperty)
            End Get
        End Property

        Public ReadOnly Property ComponentDescription() As String
            Get
                Return GetProperty(_ComponentDescriptionProperty)
            End Get
        End Property

        Public ReadOnly Property MainAssembly() As String
            Get
                Return GetProperty(_MainAssemblyProperty)
            End Get
        End Property

        Public ReadOnly Property SubAssembly() As String
            Get
                Return GetProperty(_SubAssemblyProperty)
            End Get
        End Property

#End Region

#Region " Shared Methods "

        Friend Shared Function GetObject(ByVal dr As Core.Data.ExtendedSafeDataReader) As ComponentWhereUsedInfo
            ' Delegates to Child_Fetch through the data portal. The reader must already be on the
            ' row to load.
            Return DataPortal.FetchChild(Of ComponentWhereUsedInfo)(dr)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Column names must match what the stored procedure returns.
        ''' </summary>
        Private Overloads Sub Child_Fetch(ByVal edr As Core.Data.ExtendedSafeDataReader)
            With edr
                ' The parent id lands in Id, so rows are not unique by Id when one parent uses
                ' several children or the same child more than once.
                LoadProperty(_IdProperty, .GetInteger("ParentProductId"))
                LoadProperty(_ComponentProductIdProperty, .GetInteger("ChildProductId"))
                LoadProperty(_ComponentQuantityProperty, .GetDecimal("Quantity"))
                ' Raw codes and descriptions are kept alongside the formatted labels below, so
                ' callers can sort or filter on them separately.
                LoadProperty(_AssemblyCodeProperty, .GetString("ParentCode"))
                LoadProperty(_AssemblyDescriptionProperty, .GetString("ParentDescription"))
                LoadProperty(_ComponentCodeProperty, .GetString("ChildCode"))
                LoadProperty(_ComponentDescriptionProperty, .GetString("ChildDescription"))
                ' Display forms are built once at load as "(code) description". For example, code
                ' A100 with description Frame gives "(A100) Frame".
                LoadProperty(_MainAssemblyProperty, String.Format("({0}) {1}", .GetString("ParentCode"), .GetString("ParentDescription")))
                ' The same pattern for the child. For example, code B20 with description Bolt
                ' gives "(B20) Bolt". These labels are not rebuilt later, because the object is
                ' read-only.
                LoadProperty(_SubAssemblyProperty, String.Format("({0}) {1}", .GetString("ChildCode"), .GetString("ChildDescription")))
            End With
        End Sub

#End Region

    End Class

End Namespace
