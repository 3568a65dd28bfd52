Imports Csla
Imports System.ComponentModel.DataAnnotations
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Core.Data

Namespace Service

    ''' <summary>
    '''  List of ServiceModelProduct objects
    ''' </summary>
    ''' 
    <Serializable()>
    Public Class ServiceModelProductList
        Inherits CalvefenBusinessListBase(Of ServiceModelProductList, ServiceModelProduct)

#Region " Overrides "

        ''' <summary>
        ''' Creates and adds a new child element when AddNew is used in UI controls.
        ''' </summary>
        Protected Overrides Function AddNewCore() As Object
            ' CreateChild runs ServiceModelProduct.Child_Create, which gives the item a fresh Id
            ' so the duplicate-product rule can tell it apart.
            Dim item As ServiceModelProduct = DataPortal.CreateChild(Of ServiceModelProduct)()
            Add(item)
            Return item
        End Function

#End Region

#Region " Factory Methods "

        ''' <summary>
        ''' Prevents direct creation of objects.
        ''' </summary>
        Private Sub New()

            MyBase.New()
            ' prevent direct creation

        End Sub

        ''' <summary>
        ''' Factory method. Creates a new, empty instance of <see cref="ServiceModelProductList"/> object.
        ''' </summary>
        Friend Shared Function NewList() As ServiceModelProductList

            Return DataPortal.CreateChild(Of ServiceModelProductList)()

        End Function

        ''' <summary>
        ''' Factory method. Creates a new instance of <see cref="ServiceModelProductList"/> object, loading
        ''' it with default values from DB.
        ''' </summary>
        ''' <returns>A reference to the fetched <see cref="ServiceModelProductList"/> object.</returns>
        Friend Shared Function GetList(ByVal edr As ExtendedSafeDataReader) As ServiceModelProductList

            ' Open Child PipeLine
            Return DataPortal.FetchChild(Of ServiceModelProductList)(edr)

        End Function

        ''' <summary>
        ''' Creates a collection of Product objects based on 
        ''' the given DataReader.
        ''' </summary>
        ''' <param name="edr">The data reader to use.</param>
        ''' <remarks>Should only be called in code within the factory method. This can be done
        ''' using the <see cref="ExtendedSafeDataReader"/> class.</remarks>
        Private Sub Child_Fetch(ByVal edr As ExtendedSafeDataReader)

            Try
                ' Events are off while loading, and the Finally below turns them back on even if a
                ' row fails.
                RaiseListChangedEvents = False

                While edr.Read()
                    ' Items added here take their Id from the row, so stored products are compared
                    ' by their stored Ids in the uniqueness check.
                    Add(ServiceModelProduct.GetObject(edr))
                End While

            Finally
                RaiseListChangedEvents = True
            End Try

        End Sub

#End Region

    End Class

End Namespace
