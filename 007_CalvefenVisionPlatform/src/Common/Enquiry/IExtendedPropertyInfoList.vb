' Gives a list access to its extended properties as custom fields.
Namespace Common.Enquiry
  Public Interface IExtendedPropertyInfoList

    ReadOnly Property ExtendedProperties As ICustomFields

  End Interface
End Namespace
