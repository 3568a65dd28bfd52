Namespace Core.Data.Constants
    Partial Public Class FA
        Partial Public Class TABLES
            ''' <summary>
            ''' A code table with the shared column set. Both asset views return LocationCode and
            ''' LocationDescription alongside LocationId.
            ''' </summary>
            Public Class LOCATION
                ''' <summary>
                ''' The file name lacks the FA. prefix of its neighbours, yet the class is still
                ''' nested in FA.TABLES and names the [fa] schema.
                ''' </summary>
                Public Const TABLE_NAME As String = "[fa].[Location]"

                Public Class FIELDS
                    Public Const LOCATION_ID As String = "LocationId"
                    Public Const CODE As String = "Code"
                    Public Const DESCRIPTION As String = "Description"
                    Public Const IS_ACTIVE As String = "IsActive"
                    Public Const CREATED_BY As String = "CreatedBy"
                    Public Const CREATED_ON As String = "CreatedOn"
                    Public Const LAST_MODIFIED_BY As String = "LastModifiedBy"
                    Public Const LAST_MODIFIED_ON As String = "LastModifiedOn"
                    Public Const RECORD_STAMP As String = "RecordStamp"
                End Class
            End Class
        End Class
    End Class
End Namespace
