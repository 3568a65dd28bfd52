' Groups the financial detail of one fixed asset into a read-only object: its id, its insurance
' list and its depreciation book list. GetObject passes the asset id to the data portal as a child
' fetch. The portal builds the object with the private constructor and runs Child_Fetch, which
' stores the id and loads both lists at once, so they are ready before the object is returned.
Imports Csla
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.FixedAssets.Enquiry

Namespace FixedAssets

    ''' <summary>
    ''' Business object representing a parent object for the fixed asset financial detail
    ''' </summary>
    <Serializable()>
    Public NotInheritable Class FinancialInfo
        Inherits CalvefenReadOnlyBase(Of FinancialInfo)

        ''' <summary>
        ''' Shadows the base CanAccess and checks the current principal against this class's full
        ''' type name.
        ''' </summary>
        Public Shared Shadows Function CanAccess() As Boolean
            Return Security.Principal.CurrentPrincipal.CanAccessObject(GetType(FinancialInfo).FullName)
        End Function

#Region " Business Properties "

        Public Overrides ReadOnly Property Id As Integer
            Get
                Return GetProperty(_IdProperty)
            End Get
        End Property
        ''' <summary>
        ''' Registered metadata that the Id getter reads through GetProperty and Child_Fetch writes
        ''' through LoadProperty.
        ''' </summary>
        Private Shared ReadOnly _IdProperty As PropertyInfo(Of Integer) = RegisterProperty(Of Integer)(Function(c) c.Id)

        Public ReadOnly Property InsuranceList As Enquiry.InsuranceInfoList
            Get
                Return GetProperty(_InsuranceListProperty)
            End Get
        End Property
        Private Shared ReadOnly _InsuranceListProperty As PropertyInfo(Of Enquiry.InsuranceInfoList) = RegisterProperty(Of Enquiry.InsuranceInfoList)(Function(c) c.InsuranceList)

        Public ReadOnly Property DepreciationBookList As DepreciationBookInfoList
            Get
                Return GetProperty(_DepreciationBookListProperty)
            End Get
        End Property
        Private Shared ReadOnly _DepreciationBookListProperty As PropertyInfo(Of DepreciationBookInfoList) = RegisterProperty(Of DepreciationBookInfoList)(Function(c) c.DepreciationBookList)

#End Region

#Region " Constructors "


#End Region

#Region " Factory Methods "
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Factory method. Loads a <see cref="FinancialInfo">FinancialInfo</see> object
        ''' from the database.
        ''' </summary>
        Friend Shared Function GetObject(fixedAssetId As Integer) As FinancialInfo
            ' The asset id becomes the sole argument passed to Child_Fetch.
            Return DataPortal.FetchChild(Of FinancialInfo)(fixedAssetId)
        End Function

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Loads a <see cref="FinancialInfo">FinancialInfo</see> value.
        ''' </summary>
        Private Sub Child_Fetch(fixedAssetId As Integer)

            ' LoadProperty fills the registered fields directly, which is how a read-only object
            ' with no setters gets its values.
            LoadProperty(_IdProperty, fixedAssetId)
            ' Both lists are fetched eagerly with the same asset id, each through its own GetList
            ' call.
            LoadProperty(_InsuranceListProperty, Enquiry.InsuranceInfoList.GetList(fixedAssetId))
            LoadProperty(_DepreciationBookListProperty, DepreciationBookInfoList.GetList(fixedAssetId))

        End Sub

#End Region

    End Class

End Namespace
