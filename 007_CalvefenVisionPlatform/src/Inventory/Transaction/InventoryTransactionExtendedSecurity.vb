' Answers whether the current user may correct stock transfers and manufacture issues, returns and
' orders by passing the current principal a key built from this class's full type name and a check
' name, so each correction is permissioned separately.
Namespace Inventory.Transaction

#Region " Security constructs for the Inventory.Transaction namespace "

  Public Class InventoryTransactionExtendedSecurity

    Private Sub New()
      ' dont allow this directy instanced 
    End Sub

    Public Shared Function CanCorrectStockTransfer() As Boolean
      ' The key is FullName plus ".CanCorrectStockTransfer"; the literal forms part of the key, so
      ' changing it makes the check ask about a different object.
      Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(
      String.Format("{0}.{1}", GetType(InventoryTransactionExtendedSecurity).FullName, "CanCorrectStockTransfer"))
    End Function

    Public Shared Function CanCorrectManufactureIssue() As Boolean
      Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(
   String.Format("{0}.{1}", GetType(InventoryTransactionExtendedSecurity).FullName, "CanCorrectManufactureIssue"))
    End Function

    Public Shared Function CanCorrectManufactureReturn() As Boolean
      Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(
    String.Format("{0}.{1}", GetType(InventoryTransactionExtendedSecurity).FullName, "CanCorrectManufactureReturn"))
    End Function
    Public Shared Function CanCorrectManufactureOrder() As Boolean
      ' As with the other checks, the literal here must stay in step with whatever key permissions
      ' were granted against.
      Return Calvefen.Vision.Platform.Security.Principal.CurrentPrincipal.CanAccessObject(
    String.Format("{0}.{1}", GetType(InventoryTransactionExtendedSecurity).FullName, "CanCorrectManufactureOrder"))
    End Function

  End Class

#End Region

End Namespace
