' Defines the platform's exception types, each deriving from one abstract base that only passes a
' message up to System.Exception. Callers can catch the base type to handle all of them at once,
' or a specific type for one condition. Each type takes a message from the caller, uses fixed
' text, or builds the text from arguments, such as a type's friendly name or an object type and a
' user name. None of them takes an inner exception. One type also carries a list of failed license
' constraints.
Imports Calvefen.Vision.Platform.Extensions
Namespace Core.Exception

#Region " Base Exception "

''' <summary>
''' Abstract, so it is only ever thrown as a derived type; it adds nothing beyond the message
''' constructor.
''' </summary>
<Serializable()> Public MustInherit Class CalvefenBaseException
    Inherits System.Exception

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

End Class
#End Region

#Region " CalvefenInformation "

<Serializable()> Public Class CalvefenInformationException
    Inherits CalvefenBaseException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
#End Region

#Region " Calvefen Warning "
<Serializable()> Public Class CalvefenWarningException
    Inherits CalvefenBaseException

#Region " Constructors "

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

#End Region

End Class
#End Region

#Region " Back to back order processing "

<Serializable()> Public Class BackToBackOrderingProcessingException
    Inherits CalvefenBaseException

#Region " Constructor "

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

#End Region

End Class
#End Region

#Region " HasReferences "
<Serializable()> Public Class HasReferencesException
    Inherits CalvefenBaseException

#Region " Constructors "

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

#End Region

End Class
#End Region

#Region " DoesNotExist "

<Serializable()> Public Class DoesNotExistException
    Inherits CalvefenBaseException

#Region " Constructors "

    ''' <summary>
    ''' The message comes from the type's Name passed through the ToFriendlyName extension, so
    ''' callers pass the type of the missing object rather than text. The item must not be Nothing,
    ''' or reading Name fails.
    ''' </summary>
    Public Sub New(ByVal item As Type)
        MyBase.New(String.Format("This {0} does not exist", item.Name.ToFriendlyName))
    End Sub

#End Region

End Class
#End Region

#Region " InvalidLock "

<Serializable()> Public Class InvalidLockException
    Inherits CalvefenBaseException

#Region " Constructors "

    ''' <summary>
    ''' Used when another user holds the lock: ObjectType goes into the first placeholder and
    ''' UserName into the second.
    ''' </summary>
    Public Sub New(ByVal ObjectType As String, ByVal UserName As String)
        MyBase.New(String.Format("This {0} is currently locked by {1}", ObjectType, UserName))
    End Sub

#End Region

    ''' <summary>
    ''' Used when the caller's own lock has become invalid; the message is fixed text and ObjectType
    ''' is not inserted into it.
    ''' </summary>
    Public Sub New(ByVal ObjectType As String)
        MyBase.New(String.Format("The lock you had on this object is now invalid."))
    End Sub

End Class
#End Region

#Region " Processed "

<Serializable()> Public Class ProcessedException
    Inherits CalvefenBaseException

#Region " Constructors "

    ''' <summary>
    ''' The object type fills the first placeholder and the user who processed it the second.
    ''' </summary>
    Public Sub New(ByVal ObjectType As String, ByVal UserName As String)
        MyBase.New(String.Format("This {0} has already been processed by {1}", ObjectType, UserName))
    End Sub

#End Region

End Class
#End Region

#Region " BlockPeriod "

<Serializable()> Public Class BlockPeriodException
    Inherits CalvefenBaseException

#Region " Constructors "

    Public Sub New()
        MyBase.New(String.Format("This period is blocked and the transaction cannot be processed"))
    End Sub

#End Region

End Class
#End Region

#Region " Turnover Limit "

<Serializable()> Public Class TurnoverLimitExceededException
    Inherits CalvefenBaseException

#Region " Constructors "

    Public Sub New()
        MyBase.New(String.Format("The turnover limit has been exceeded and the transaction cannot be processed"))
    End Sub

#End Region

End Class
#End Region

#Region " User Problems "

Public Class UnableToProcessTransactionException
    Inherits CalvefenBaseException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

#End Region

#Region " TrackingItem can not be successfully added as serial number exists "

<Serializable()> Public Class UnabletoOffsetTransactionException
    Inherits CalvefenBaseException

#Region " Constructors "

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

#End Region

End Class


#End Region

#Region " Invalid Site License "

Public Class InvalidSiteLicenseException
    Inherits CalvefenBaseException

    Public Sub New()
        MyBase.New("The Site License file is invalid")
    End Sub

End Class

#End Region

#Region " Site License Constraints Invalid "

Public Class SiteLicenseConstraintsInvalidException
    Inherits CalvefenBaseException

    ''' <summary>
    ''' Stays Nothing unless the list constructor is used, so handlers should check for Nothing
    ''' before iterating the property.
    ''' </summary>
    Private _InvalidConstraintInfoList As List(Of Licensing.InvalidSiteLicenseConstraint)

    Public ReadOnly Property InvalidConstraintInfoList() As List(Of Licensing.InvalidSiteLicenseConstraint)
        Get
            Return Me._InvalidConstraintInfoList
        End Get
    End Property

    Public Sub New()
        MyBase.New("One or more Site License constraints are invalid.")
    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New(Message)
    End Sub

    ''' <summary>
    ''' Stores a reference to the caller's list rather than a copy, so later changes to that list
    ''' show through the property. The message is the same fixed text as the parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal InvalidConstraintInfoList As List(Of Licensing.InvalidSiteLicenseConstraint))
        MyBase.New("One or more Site License constraints are invalid.")
        Me._InvalidConstraintInfoList = InvalidConstraintInfoList
    End Sub

End Class

#End Region

#Region " Number of Users exceeded "

Public Class NumberOfUsersExceededException
    Inherits CalvefenBaseException

    Public Sub New()
        MyBase.New("The maximum number of users is being used.")
    End Sub

End Class

#End Region

#Region " Number of Databases exceeded "

Public Class NumberOfDatabasesExceededException
    Inherits CalvefenBaseException

    Public Sub New()
        MyBase.New("The maximum number of databases is being used.")
    End Sub

End Class

#End Region

#Region " No Site License "

Public Class NoSiteLicenseException
    Inherits CalvefenBaseException

    Public Sub New()
        MyBase.New("There is no Site License")
    End Sub

End Class

#End Region

#Region " Invalid Version "

Public Class InvalidVersionException
    Inherits CalvefenBaseException

    Public Sub New()
        MyBase.New("The database or application version is incorrect.")
    End Sub

End Class

#End Region

End Namespace
