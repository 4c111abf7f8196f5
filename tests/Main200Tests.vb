Option Explicit On

''' <summary>
''' One test a job of the loader's use of Main200. The class keeps its state in module variables,
''' so all tests stay in this one class, which xunit runs one test at a time.
''' </summary>
Public Class Main200Tests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder with a random name under the temp path, because xunit makes a
    ''' new instance of the class for every test; Dispose deletes that folder afterwards.
    ''' </summary>
    Private ReadOnly sFolder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    ' Writes both settings files into sSubFolder of the test's own folder, then points a new
    ' Main200 at them as a caller does.
    Private Function OpenFolder(ByVal sGlobal As String, ByVal sLocal As String, Optional ByVal sSubFolder As String = "a") As Main200
        ' The folder is built as sFolder plus sSubFolder, so two calls with different sSubFolder
        ' values give two independent sets of files within one test.
        Dim sPath As String = Path.Combine(sFolder, sSubFolder)
        Directory.CreateDirectory(sPath)
        ' The global text goes after an empty first section, directly under the sections element;
        ' the local text goes inside the single section. For example, sGlobal "<item/>" gives
        ' "<sections><section /><item/></sections>".
        File.WriteAllText(Path.Combine(sPath, "SP3DIConfig.xml"), "<sections><section />" & sGlobal & "</sections>")
        File.WriteAllText(Path.Combine(sPath, "SP3DILocCnf.xml"), "<sections><section>" & sLocal & "</section></sections>")
        Dim oConfig As New Main200()
        ' SetIniFileNames comes before Load so that Load reads the files just written rather than
        ' the default ones.
        oConfig.SetIniFileNames(sPath)
        oConfig.Load()
        Return oConfig
    End Function

    ''' <summary>
    ''' Reads back what Save wrote, so the tests can check the files on disk as well as the values
    ''' in memory.
    ''' </summary>
    Private Function ReadFile(ByVal sName As String, Optional ByVal sSubFolder As String = "a") As String
        Return File.ReadAllText(Path.Combine(sFolder, sSubFolder, sName))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The recursive delete also removes the subfolders and any files that Save wrote there.
        If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
    End Sub

    <Fact>
    Public Sub OpensTheShippedFiles()
        ' No folder is set here, so the expected values are those of the files beside the library:
        ' eYes, an empty header row and zero sheets.
        Dim oConfig As New Main200()

        Assert.Equal(eAskScan.eYes, oConfig.AskScan)
        Assert.Equal("", oConfig.sGetAttributeAtEnum(eSaveNames.eColumnHeaderRow))
        Assert.Equal("0", oConfig.sGetAttributeAtEnum(eSaveNames.eNumberOfSheets))
    End Sub

    <Fact>
    Public Sub ReadsASettingFromTheFileItsTableNames()
        ' The global file holds the header row, and the local file holds the scenario, an offset
        ' and two spreadsheet items, so the count read back is "2".
        Dim oConfig = OpenFolder("<item key=""iColumnHeaderRow"" value=""4"" />",
            "<item key=""sScenarioName"" value=""S1"" /><item key=""iNameColumnOffset"" value=""7"" />" &
            "<SpreadSheets><item value=""a.xls"" /><item value=""b.xls"" /></SpreadSheets>")

        Assert.Equal("4", oConfig.sGetAttributeAtEnum(eSaveNames.eColumnHeaderRow))
        Assert.Equal("S1", oConfig.sGetAttributeAtEnum(eSaveNames.eScenarioName))
        ' iNameColumnOffset belongs in the global file; the local one is not read for it.
        Assert.Equal("", oConfig.sGetAttributeAtEnum(eSaveNames.eNameColumnOffset))
        ' A key found in neither file reads as an empty string.
        Assert.Equal("", oConfig.sGetAttributeAtEnum(eSaveNames.eIcarusProject))
        Assert.Equal("2", oConfig.sGetAttributeAtEnum(eSaveNames.eNumberOfSheets))
    End Sub

    <Fact>
    Public Sub ChangesOrAddsASetting()
        Dim oConfig = OpenFolder("<item key=""iColumnHeaderRow"" value=""4"" />", "")

        oConfig.SetAttributeAtEnum(eSaveNames.eColumnHeaderRow, "5")
        oConfig.SetAttributeAtEnum(eSaveNames.eScenarioName, "S2")
        oConfig.SetAttributeAtEnum(eSaveNames.eNumberOfSheets, "9")
        oConfig.Save()

        Assert.Equal("5", oConfig.sGetAttributeAtEnum(eSaveNames.eColumnHeaderRow))
        Assert.Equal("S2", oConfig.sGetAttributeAtEnum(eSaveNames.eScenarioName))
        ' The value "9" set for eNumberOfSheets is not kept; the count follows the spreadsheet
        ' list, which is empty here.
        Assert.Equal("0", oConfig.sGetAttributeAtEnum(eSaveNames.eNumberOfSheets))
        Dim oGlobal = XDocument.Parse(ReadFile("SP3DIConfig.xml"))
        Dim oLocal = XDocument.Parse(ReadFile("SP3DILocCnf.xml"))
        Assert.Single(oGlobal.Root.Descendants("item"))
        Assert.Equal("sScenarioName", oLocal.Root.Element("section").Element("item").Attribute("key").Value)
        Assert.Null(oLocal.Root.Element("section").Element("SpreadSheets"))
    End Sub

    <Fact>
    Public Sub SetsAndListsTheSpreadsheets()
        ' Starts with one spreadsheet that carries both a fittings name and the multipleSheets
        ' flag.
        Dim oConfig = OpenFolder("", "<SpreadSheets><item value=""p.xls"" fittings=""spec"" multipleSheets=""True"" /></SpreadSheets>")

        Assert.Equal("spec", oConfig.sGetSpreadsheetName(0, eGetSheetType.eGetPipeSpecName))
        Assert.True(oConfig.bHasMultipleSheets(0))

        oConfig.SetAttributeAtEnum(eSaveNames.eWorksheetName, "a.xls")
        ' The second name replaces the first rather than adding to the list. The asserts also
        ' expect the replacement to drop the fittings and multipleSheets attributes, both in
        ' memory and in the saved file.
        oConfig.SetAttributeAtEnum(eSaveNames.eWorksheetName, "b.xls")
        oConfig.Save()

        Assert.Equal("b.xls", oConfig.sGetSpreadsheetName(0))
        Assert.False(oConfig.bHasMultipleSheets(0))
        Assert.Equal("", oConfig.sGetSpreadsheetName(0, eGetSheetType.eGetPipeSpecName))
        Assert.Equal("1", oConfig.sGetAttributeAtEnum(eSaveNames.eNumberOfSheets))
        ' Index 1 is past the end of the one-item list and is expected to give "" and False rather
        ' than an error.
        Assert.Equal("", oConfig.sGetSpreadsheetName(1))
        Assert.False(oConfig.bHasMultipleSheets(1))
        Assert.DoesNotContain("multipleSheets", ReadFile("SP3DILocCnf.xml"))
    End Sub

    <Fact>
    Public Sub SavesAndReloads()
        Dim oConfig = OpenFolder("", "")

        oConfig.SetAttributeAtEnum(eSaveNames.eScenarioName, "saved")
        oConfig.Save()
        oConfig.SetAttributeAtEnum(eSaveNames.eScenarioName, "unsaved")
        oConfig.SetAttributeAtEnum(eSaveNames.eColumnHeaderRow, "3")
        oConfig.Load(eFileToStoreIn.eLocalFile)

        Assert.Equal("saved", oConfig.sGetAttributeAtEnum(eSaveNames.eScenarioName))
        Assert.Equal("3", oConfig.sGetAttributeAtEnum(eSaveNames.eColumnHeaderRow))

        oConfig.Load()
        Assert.Equal("", oConfig.sGetAttributeAtEnum(eSaveNames.eColumnHeaderRow))
    End Sub

    <Fact>
    Public Sub UsesTheFilesOfAnotherFolder()
        Dim oConfig = OpenFolder("", "<item key=""sScenarioName"" value=""A"" />", "a")
        ' Opening folder b through a second instance also moves the first instance to b, so the
        ' Save that follows writes b and leaves a untouched.
        OpenFolder("", "<item key=""sScenarioName"" value=""B"" />", "b")
        Assert.Equal("B", oConfig.sGetAttributeAtEnum(eSaveNames.eScenarioName))

        oConfig.SetAttributeAtEnum(eSaveNames.eScenarioName, "B2")
        oConfig.Save()

        Assert.Contains("""B2""", ReadFile("SP3DILocCnf.xml", "b"))
        Assert.Contains("""A""", ReadFile("SP3DILocCnf.xml", "a"))
    End Sub

    <Fact>
    Public Sub StoresTheAskScanChoice()
        ' The choice is stored as the enum member's name; an unknown value such as "later" reads
        ' as eYes.
        Dim oConfig = OpenFolder("", "<item key=""eAskScan"" value=""eNoScan"" />")
        Assert.Equal(eAskScan.eNoScan, oConfig.AskScan)

        oConfig.AskScan = eAskScan.eNoDontScan
        oConfig.Save()
        Assert.Contains("""eNoDontScan""", ReadFile("SP3DILocCnf.xml"))

        oConfig = OpenFolder("", "<item key=""eAskScan"" value=""later"" />")
        Assert.Equal(eAskScan.eYes, oConfig.AskScan)

        ' Without an eAskScan item the choice is not stored.
        oConfig = OpenFolder("", "")
        ' Without an eAskScan item in the file, the setter has no effect and the getter still
        ' returns eYes.
        oConfig.AskScan = eAskScan.eNoScan
        Assert.Equal(eAskScan.eYes, oConfig.AskScan)
    End Sub

    <Fact>
    Public Sub AppliesTheColumnRules()
        ' The ColumnMapping entry maps Tag to Name; a column that has no mapping returns False and
        ' leaves the ByRef argument as it was.
        Dim oConfig = OpenFolder("<ColumnMapping><item key=""Tag"" value=""Name"" /></ColumnMapping>" &
            "<IgnoreColumns><item key=""Notes"" /></IgnoreColumns>", "")
        Dim sICAttribute As String = "unchanged"

        Assert.False(oConfig.bConvertAttributeName("Size", sICAttribute))
        Assert.Equal("unchanged", sICAttribute)
        Assert.True(oConfig.bConvertAttributeName("Tag", sICAttribute))
        Assert.Equal("Name", sICAttribute)
        Assert.True(oConfig.bIgnoreColumn("Notes"))
        Assert.False(oConfig.bIgnoreColumn("Tag"))
    End Sub

    <Fact>
    Public Sub ConvertsEnumeratedValues()
        ' Enum mappings are nested under an SPAttribute element keyed by attribute name; an
        ' unknown value or an unknown attribute gives False.
        Dim oConfig = OpenFolder("<EnumMappings><SPAttribute key=""Colour""><item key=""Red"" value=""1"" /></SPAttribute></EnumMappings>", "")
        Dim sICValue As String = ""

        Assert.True(oConfig.bDoesAttributeHaveEnumMapping("Colour"))
        Assert.False(oConfig.bDoesAttributeHaveEnumMapping("Size"))
        Assert.True(oConfig.bConvertEnum("Colour", "Red", sICValue))
        Assert.Equal("1", sICValue)
        Assert.False(oConfig.bConvertEnum("Colour", "Blue", sICValue))
        Assert.False(oConfig.bConvertEnum("Size", "Red", sICValue))
    End Sub

    <Fact>
    Public Sub ReadsTheDefaultAttributes()
        ' For an area default, the type and units come from the Area element's attributes and the
        ' value from its text; on a miss, all three ByRef outputs are set to "".
        Dim oConfig = OpenFolder("<DefaultAttributeTypes><item key=""Length"" value=""Double"" /></DefaultAttributeTypes>" &
            "<DefaultAreaAttributes><Area Units=""m2"" AttributeType=""Double"">12</Area></DefaultAreaAttributes>", "")
        Dim sType As String = "", sUnits As String = "", sValue As String = ""

        Assert.True(oConfig.bGetDefaultAttributeType("Length", sType))
        Assert.Equal("Double", sType)
        Assert.False(oConfig.bGetDefaultAttributeType("Width", sType))
        Assert.True(oConfig.sGetDefaultAreaAttribute("Area", sType, sUnits, sValue))
        Assert.Equal({"Double", "m2", "12"}, {sType, sUnits, sValue})
        Assert.False(oConfig.sGetDefaultAreaAttribute("Volume", sType, sUnits, sValue))
        Assert.Equal({"", "", ""}, {sType, sUnits, sValue})
    End Sub
End Class
