Namespace Core.Enumerations
  ''' <summary>
  ''' Indicates the cost category of a job or service request.
  ''' </summary>
  Public Enum BaseCostCategory
    ''' <summary>
    ''' Purchases.
    ''' </summary>
    Purchases = 1
    ''' <summary>
    ''' Equipment.
    ''' </summary>
    Equipment
    ''' <summary>
    ''' Subcontractor.
    ''' </summary>
    Subcontractor
    ''' <summary>
    ''' Materials.
    ''' </summary>
    Materials
    ''' <summary>
    ''' Labour.
    ''' </summary>
    Labour
  End Enum
End Namespace
