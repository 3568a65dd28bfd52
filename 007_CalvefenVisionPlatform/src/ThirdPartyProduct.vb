' Registers and unregisters an external product under a code for a logged-in user. Both public
' methods first require a current principal with a non-empty user name. They then resolve the
' product's id by code through GetThirdPartyProductId and hand it to UpdateThirdPartyTool, which
' calls the MergeThirdPartyProduct stored procedure. Registering sends the details with status 1.
' Unregistering sends blank details with status 2 and rejects a code that has no row. Each helper
' opens its own connection from the common connection string, so one call makes two separate round
' trips.
Imports System.Data.SqlClient
Imports Calvefen.Vision.Platform.Core
Imports Calvefen.Vision.Platform.Security


Public Class ThirdPartyProduct

    ''' <summary>
    ''' This method will run within the context of a users login.
    ''' </summary>
    ''' <param name="code">Unique Identifier Code</param>
    ''' <param name="description">Display Name of the 3Rd party application</param>
    ''' <param name="version">Version of the 3rd Party tool</param>
    ''' <returns>True/False</returns>
    Public Shared Function RegisterProduct(ByVal code As String, ByVal description As String, ByVal version As String) As Boolean
        ' Stops before any database work when nobody is logged in or the user name is empty.
        If Principal.CurrentPrincipal() Is Nothing OrElse Principal.CurrentPrincipal().UserName = String.Empty Then
            Throw New System.Exception("You need to login to Calvefen Vision via your 3rd party application to use the 'RegisterProduct' function.")
        End If

        ' An unknown code gives id 0, which is passed to the merge procedure unchanged; a known
        ' code passes its existing id.
        UpdateThirdPartyTool(GetThirdPartyProductId(code), code, description, True, version)

        ' Returns True whenever it returns at all; failures come out as exceptions.
        Return True
    End Function

    ''' <summary>
    ''' This method will run within the context of a users login.
    ''' </summary>
    ''' <param name="code">Unique Identifier Code</param>
    Public Shared Function UnRegisterProduct(ByVal code As String) As Boolean
        If Principal.CurrentPrincipal() Is Nothing OrElse Principal.CurrentPrincipal().UserName = String.Empty Then
            Throw New System.Exception("You need to login to Calvefen Vision via your 3rd party application to use the 'UnRegisterProduct' function.")
        End If

        Dim id = GetThirdPartyProductId(code)

        ' Unlike RegisterProduct, an unknown code is an error here, not a new entry.
        If id = 0 Then
            Throw New Exception.DoesNotExistException(GetType(ThirdPartyProduct))
        End If

        ' Only the id identifies the row. Code, description and version go as empty strings with
        ' status 2.
        UpdateThirdPartyTool(id, "", "", False, "")

        Return True
    End Function

    ''' <summary>
    ''' Returns 0 when no row has the code. If several rows match, the last one read wins, because
    ''' each row overwrites ProductId.
    ''' </summary>
    Private Shared Function GetThirdPartyProductId(ByVal code As String) As Integer
        Dim ProductId As Integer = 0

        Using con As New SqlConnection
        With con
            .ConnectionString = Data.ConnectionManager.CommonConnection
            .Open()
        End With

        Dim cmd As SqlCommand
        cmd = New SqlCommand()
        With cmd
            .Connection = con
            .CommandText = "Select ThirdPartyProductId from [dbo].[ThirdPartyProduct] WHERE Code = @Code"
            ' A null code is sent as an empty string.
            .Parameters.AddWithValue("@Code", If(code, String.Empty))
        End With

        Using res As SqlDataReader = cmd.ExecuteReader()

        While res.Read
            Console.WriteLine(res(0).ToString)
            ProductId = res.GetInt16(0)
        End While

        End Using
        End Using

        Return ProductId
    End Function

    Private Shared Sub UpdateThirdPartyTool(id As Integer, ByVal code As String, ByVal description As String, ByVal isActive As Boolean, ByVal version As String)
        Using con As New SqlConnection
        With con
            .ConnectionString = Data.ConnectionManager.CommonConnection
            .Open()
        End With

        Dim cmd As SqlCommand
        cmd = New SqlCommand()
        With cmd
            .Connection = con
            .CommandType = CommandType.StoredProcedure
            .CommandText = "[dbo].[MergeThirdPartyProduct]"
            ' The id is declared input-output, so the procedure can also write to it.
            .Parameters.AddWithValue("@ThirdPartyProductId", id).Direction = ParameterDirection.InputOutput
            .Parameters.AddWithValue("@Code", code)
            .Parameters.AddWithValue("@Description", description)
            ' isActive True sends status 1; False sends status 2.
            If isActive Then
                .Parameters.AddWithValue("@Status", 1)
            ElseIf Not isActive Then
                .Parameters.AddWithValue("@Status", 2)
            End If
            .Parameters.AddWithValue("@Version", version)
            ' Also records the platform assembly version and, as LastModifiedBy, the machine name
            ' rather than the user name.
            .Parameters.AddWithValue("@CalvefenPlatformVersion", Security.VersionDetails.ApplicationAssemblyVersion)
            .Parameters.AddWithValue("@LastModifiedBy", Environment.MachineName)

            .ExecuteNonQuery()
        End With

        End Using
    End Sub
End Class
