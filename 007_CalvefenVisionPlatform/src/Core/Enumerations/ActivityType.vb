Namespace Core.Enumerations
  ''' <summary>
  ''' Values start at 1, so 0 is not a defined activity type.
  ''' </summary>
  Public Enum ActivityType

    ''' <summary>
    ''' Remark.
    ''' </summary>
    Remark = 1

    ''' <summary>
    ''' Email.
    ''' </summary>
    Email = 2

    ''' <summary>
    ''' Phone call.
    ''' </summary>
    PhoneCall = 3

    ''' <summary>
    ''' Task entered.
    ''' </summary>
    Task = 4

  End Enum
End Namespace
