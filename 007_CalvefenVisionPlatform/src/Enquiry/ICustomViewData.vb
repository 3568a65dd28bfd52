' Returns a DataSet of custom view data for an external data viewer.
Imports System.Data

Namespace Enquiry

    Public Interface ICustomViewData

        Function GetCustomViewData(ByVal info As Admin.ExternalDataViewerInfo) As DataSet

    End Interface

End Namespace
