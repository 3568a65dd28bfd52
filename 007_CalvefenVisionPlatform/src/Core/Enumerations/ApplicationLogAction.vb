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

    ''' <summary>
    ''' The other names that callers log an added or an edited record under.
    ''' </summary>
    Create = Add : Created = Add : Creation = Add : Insert = Add : AddRecord = Add : Save = Add
    Update = Edit : Updated = Edit : Modify = Edit : Modified = Edit : Modification = Edit
    Amend = Edit : Amended = Edit : AmendRecord = Edit : Change = Edit

  End Enum
End Namespace
