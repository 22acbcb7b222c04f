''' <summary>
''' Passes the SED3VExcelSheets entry, with its fixed arguments, to AddNewServiceCompanyAndUser for
''' cash-desk type DTD2V, using EANSNone.
''' </summary>
Module Convert_21_00_00

  'Convert from V.20.0.0 to V.21.0.0
  Private Const VERSION As String = "21.0.0"

  Public Sub Conversion_21_00_00()
    Trace("AddNewServices")
    AddNewServiceCompanyAndUser("SED3VExcelSheets", "00010000000000000000000000000200", 282, GDeclaration.ECashDeskType.DTD2V, True, GDeclaration.EAddNewService.EANSNone, "")
  End Sub

End Module
