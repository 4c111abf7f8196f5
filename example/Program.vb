Option Explicit On

''' <summary>
''' A loader's part: opens the settings beside BririNo.dll, stores the scenario name given on the
''' command line, saves, and prints what it reads back.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim oConfig As New Main200()

        If args.Length > 0 Then oConfig.SetAttributeAtEnum(eSaveNames.eScenarioName, args(0))
        oConfig.Save()
        oConfig.Load()

        Console.WriteLine("Scenario name:     " & oConfig.sGetAttributeAtEnum(eSaveNames.eScenarioName))
        Console.WriteLine("Column header row: " & oConfig.sGetAttributeAtEnum(eSaveNames.eColumnHeaderRow))
        Console.WriteLine("Ask scan:          " & oConfig.AskScan.ToString())
        Console.WriteLine("Spreadsheets:      " & oConfig.sGetAttributeAtEnum(eSaveNames.eNumberOfSheets))
    End Sub
End Module
