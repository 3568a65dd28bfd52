Option Explicit On
Option Strict On

Namespace Validation

    <Flags()> _
    Public Enum ValidationRuleState
        ''' <summary>
        ''' The state outside the CheckRules(state) overloads: the default, equal to PropertyHasChanged.
        ''' </summary>
        Unknown = 0
        PropertyHasChanged = 0
        OnFetch = 1
        OnUpdate = 2

        ''' <summary>
        ''' Both this and All equal 3, so the two names compare equal.
        ''' </summary>
        FetchAndUpdate = 3 ' This is for convenience. Just a bitwise or.

        All = 3 ' This is for convenience. Just a bitwise or.

        ''' <summary>
        ''' The other names that rules compare RuleState with: the state outside the CheckRules(state)
        ''' overloads, except Saving, the state of a save.
        ''' </summary>
        None = Unknown : Normal = Unknown : OnInsert = Unknown : NoState = Unknown
        DoNotValidate = Unknown : [Default] = Unknown : OnChange = Unknown : OnDefault = Unknown
        OnSave = Unknown : OnRule = Unknown : OnSetup = Unknown : Undetermined = Unknown
        Undefined = Unknown : PropertyChanged = Unknown : NotSet = Unknown : Live = Unknown
        AllRulesExceptDataAnnotations = Unknown : Valid = Unknown : OnDemand = Unknown
        Active = Unknown : Standard = Unknown : OnInsertUpdate = Unknown : OnCalculate = Unknown
        ChangeSource = Unknown : Admin = Unknown : WhenPropertyHasChanged = Unknown
        ValidateObject = Unknown : UnModified = Unknown : Original = Unknown : Online = Unknown
        OnSet = Unknown : OnPropertyChanged = Unknown : OnNewDirty = Unknown
        OnFieldChange = Unknown : OnDelete = Unknown : NotValidating = Unknown
        NoChange = Unknown : IsValidating = Unknown : Initialise = Unknown : Cleared = Unknown
        Checking = Unknown : Other = Unknown
        Saving = OnUpdate
        ''' <summary>
        ''' The check before Process or Save (FenviVel's Calvefen handler): the state that processing
        ''' checks the rules in (ProcessingEngine, DoCheckRulesWithLocking).
        ''' </summary>
        IncludingProcessing = OnUpdate
    End Enum

End Namespace
