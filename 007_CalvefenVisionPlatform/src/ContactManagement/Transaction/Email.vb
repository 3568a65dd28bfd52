' Builds an email activity from mail parts and optionally saves it. CreateEmail chooses a starting
' object, resolves each address into a contact through AddContacts, records attachments as
' document references, and copies the subject and bodies. It then checks rules and saves if asked.
' The DataPortal_Create overloads seed category, priority and status, either from platform
' defaults or from an unsaved email, before base creation runs.
Imports Csla
Imports Calvefen.Vision.Platform.Core.Enumerations
Imports Calvefen.Vision.Platform.Security

Namespace ContactManagement.Transaction
    <Serializable()> _
    Public Class Email
        Inherits Activity(Of Email)

#Region " Public Properties "

        Public Overrides ReadOnly Property ActivityType() As Calvefen.Vision.Platform.Core.Enumerations.ActivityType
            Get
                Return Calvefen.Vision.Platform.Core.Enumerations.ActivityType.Email
            End Get
        End Property

        ''' <summary>
        ''' DueOn is never writable on an email; all other properties follow the base rules.
        ''' </summary>
        Public Overrides Function CanWriteProperty(ByVal propertyName As String) As Boolean
            If propertyName.Equals(_DueOnProperty.Name) Then
                Return False
            Else
                Return MyBase.CanWriteProperty(propertyName)
            End If
        End Function

        ''' <summary>
        ''' There are three starting points. When current is Nothing, a new email gets default
        ''' category, priority and status. When current has an Id of 0 or less, a new email copies
        ''' those three values from it. Any positive Id reloads the stored email and deletes its
        ''' existing contacts so they are rebuilt below. emailTo, emailCC, emailBCC and attachments
        ''' are used without a Nothing check, so they must be lists, even if empty; emailFrom may be
        ''' Nothing.
        ''' </summary>
        Public Shared Function CreateEmail(ByVal current As Email, _
                                           ByVal emailFrom As String, _
                                           ByVal emailTo As List(Of String), _
                                           ByVal emailCC As List(Of String), _
                                           ByVal emailBCC As List(Of String), _
                                           ByVal attachments As List(Of String), _
                                           ByVal subject As String, _
                                           ByVal bodyHTML As String, _
                                           ByVal bodyPlain As String, _
                                           ByVal insert As Boolean) As Email

            Dim result As Email = Nothing

            If current Is Nothing Then
                result = New Email
                result.DataPortal_Create()
            ElseIf current.Id <= 0 Then
                result = New Email
                result.DataPortal_Create(current)
            Else
                result = GetObject(current.Id)

                'Delete Current Contacts
                result.Contacts.DeleteContacts()
            End If


            ' Add contact based on the email address
            Dim fromAddresses As List(Of String) = New List(Of String)
            If emailFrom IsNot Nothing Then fromAddresses.Add(emailFrom)
            If fromAddresses.Count > 0 Then result.AddContacts(fromAddresses, ActivityContact.EmailRecipientType.FROM)
            If emailTo.Count > 0 Then result.AddContacts(emailTo, ActivityContact.EmailRecipientType.TO)
            If emailCC.Count > 0 Then result.AddContacts(emailCC, ActivityContact.EmailRecipientType.CC)
            If emailBCC.Count > 0 Then result.AddContacts(emailBCC, ActivityContact.EmailRecipientType.BCC)

            ' Generate docoument Reference record to point to the attachments folder.
            For Each attachment As String In attachments
                result.Documents.AddNew(attachment)
            Next

            ' Subject and both bodies overwrite whatever a reloaded email held.
            result.Subject = subject
            result.Description = bodyPlain
            result.DescriptionHTML = bodyHTML

            ' Add Default User and Role
            result.User = Principal.CurrentPrincipal.UserId
            result.Role = 1

            ' Rules are checked before any save, so the returned object carries broken-rule state
            ' even when insert is False.
            result.CheckRules()

            If insert Then
                ' Save returns the saved instance, so result is replaced rather than kept.
                result = result.Save
            End If

            Return result

        End Function

        ''' <summary>
        ''' Opens one connection and command for all addresses and adds contacts in list order. An
        ''' address matched by [crm].[getEmailContact] becomes a contact built from the returned
        ''' row; any other becomes a contact holding just the raw address.
        ''' </summary>
        Private Sub AddContacts(ByVal emails As List(Of String), ByVal recipientType As ActivityContact.EmailRecipientType)
            Using con As Csla.Data.ConnectionManager(Of SqlClient.SqlConnection) = Core.Data.ConnectionManager.GetCompanyManager(Core.Data.ConnectionManager.ConnectionType.Platform)
                Using command As SqlClient.SqlCommand = con.Connection.CreateCommand
                    command.CommandType = CommandType.StoredProcedure
                    command.CommandText = "[crm].[getEmailContact]"

                    For Each address As String In emails
                        ' The parameters are cleared after each address so that every execution
                        ' carries exactly one @Email; without the clear, a second address would
                        ' add a duplicate parameter name.
                        command.Parameters.AddWithValue("@Email", address)

                        Using edr As New Core.Data.ExtendedSafeDataReader(command.ExecuteReader)
                            If edr.Read Then
                                Me.Contacts.Add(ActivityContact.NewObject(edr, recipientType))
                            Else
                                Me.Contacts.Add(ActivityContact.NewObject(address, recipientType))
                            End If

                        End Using

                        'Reset Parameters
                        command.Parameters.Clear()

                    Next

                End Using
            End Using
        End Sub

#End Region

#Region " Data Access "

        ''' <summary>
        ''' Starts a brand-new email from the CRM email defaults before base creation.
        ''' </summary>
        Protected Overrides Sub DataPortal_Create()
            LoadProperty(_CategoryProperty, Defaults.CRM.EmailCategory)
            LoadProperty(_PriorityProperty, Defaults.CRM.EmailPriority)
            LoadProperty(_StatusProperty, Defaults.CRM.EmailStatus)
            MyBase.DataPortal_Create()
        End Sub

        ''' <summary>
        ''' Copies category, priority and status from an unsaved email, then still runs the
        ''' parameterless base create.
        ''' </summary>
        Protected Overloads Sub DataPortal_Create(ByVal current As Email)
            LoadProperty(_CategoryProperty, current.Category)
            LoadProperty(_PriorityProperty, current.Priority)
            LoadProperty(_StatusProperty, current.Status)
            MyBase.DataPortal_Create()
        End Sub

#End Region

    End Class
End Namespace
