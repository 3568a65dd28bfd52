' Add, edit and delete permission checks, plus the parent's Type.
Namespace Common
  Public Interface IAppointmentSecurity
    Function CanAdd() As Boolean
    Function CanEdit() As Boolean
    Function CanDelete() As Boolean

    Function GetParentType() As Type
  End Interface
End Namespace
