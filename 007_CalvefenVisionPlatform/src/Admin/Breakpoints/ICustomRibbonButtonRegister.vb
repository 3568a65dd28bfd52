' Contract for adding a custom button to the application ribbon, given its key, style, tooltip
' text, small and large glyphs and target page index, alongside lookups for the ribbon page names
' and a page's index.
Imports Csla.Server.Hosts
Imports System.Drawing

Namespace Admin.Breakpoints
  Public Interface ICustomRibbonButtonRegister

    Sub RegisterCustomRibbonButton(Key As String, Description As String, Style As CustomRibbonButtonStyle, ToolTipTitle As String,
                                   ToolTipDescription As String, Glyph As Image, LargeGlyph As Image, BeginGroup As Boolean,
                                   RibbonPageIndex As Integer)

    ReadOnly Property RibbonPages As List(Of String)

    Function GetRibbonPageIndex(RibbonPage As String) As Integer

  End Interface
End Namespace
