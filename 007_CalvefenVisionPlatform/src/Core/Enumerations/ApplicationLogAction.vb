Namespace Core.Enumerations
  ''' <summary>
  ''' Numbers are explicit, so a member added in the middle does not shift the others.
  ''' </summary>
  Public Enum ApplicationLogAction
    Add = 1
    Edit = 2
    Delete = 3
    Process = 4
    LogOn = 5
    LogOff = 6
    MassUpdateStarted = 7
    MassUpdateFinished = 8
    Correction = 9
    ClearChangeLog = 10
    ImportWizard = 11

  End Enum
End Namespace
