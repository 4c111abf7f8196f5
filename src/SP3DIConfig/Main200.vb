' Reads and writes the program's settings, which are kept in two XML files beside the executing
' assembly: a global file and a local one. The constructor builds a table mapping each eSaveNames
' value to an item key and its file, sets both file paths, and loads the files into gDomNodes.
' Settings are read and changed in memory through that table, and reach disk only when Save is
' called. The global file also holds mapping sections, cached at load time, that the conversion
' lookups search. Registry helpers resolve a ProgID to its server file path.
Option Explicit On
Imports System.Xml

Namespace SP3DIConfig
Public Class Main200

    ' Save Name of application
    Private Const sAppName = "SP3DIConfig"
    Private Const sSheetPrefix = "Sheet"

#Region "Enums"
    ''' <summary>
    ''' The values 0 and 1 also serve as indexes into gDomNodes.Nodes, so global is slot 0 and local
    ''' is slot 1.
    ''' </summary>
    Public Enum eFileToStoreIn
        eGlobalFile
        eLocalFile
    End Enum

    Public Enum eStartConfigTab
        eLocalTab
        eGlobalTab
        eSpreadsheetsTab
    End Enum

    ''' <summary>
    ''' The member order must match gsAskScanNames in Initialize, because AskScan converts between
    ''' the two by index.
    ''' </summary>
    Public Enum eAskScan
        eYes
        eNoDontScan
        eNoScan
    End Enum

    ''' <summary>
    ''' Each value indexes gAttDetails, so this order must match the row order of the table in
    ''' Initialize. For example, eNumberOfSheets is 5 and row 5 holds "iNumberOfSheets".
    ''' </summary>
    Public Enum eSaveNames
        eColumnHeaderRow
        eNameColumnOffset
        eUnitColumnOffset
        eDataColumnOffset
        eMaxNumberSheets
        eNumberOfSheets
        ePathToIcarus
        eFolderContainingSheets
        ePathToOutputFile
        eCurrentUserName
        eIcarusProject
        eSaveXmlToFile
        eComponentTypeInSingleCell
        eComponentCellReference
        eWorksheetName
        eReplaceItemDescriptionWithUserTag
        eScenarioName

    End Enum

    Public Enum eGetSheetType
        eGetSpreadSheetName
        eGetPipeSpecName
    End Enum
#End Region

#Region "Class Initialization"
    ''' <summary>
    ''' Initialize must run before any accessor is used, because every lookup relies on gAttDetails
    ''' and on the loaded documents.
    ''' </summary>
    Private Sub Initialize()

        ' This code initializes the list of values to save
        ' and stores values in a tAttDetail array

        ' Put value in a temp array of Variants
        Dim avTemp As Object
        ' Each row holds an item key and the file that stores it. The rows are positional, so
        ' adding a setting means adding a row here at the same position as its new eSaveNames
        ' member.
        avTemp = New Object() { _
            New Object() {"iColumnHeaderRow", eFileToStoreIn.eGlobalFile}, _
            New Object() {"iNameColumnOffset", eFileToStoreIn.eGlobalFile}, _
            New Object() {"iUnitColumnOffset", eFileToStoreIn.eGlobalFile}, _
            New Object() {"iDataColumnOffset", eFileToStoreIn.eGlobalFile}, _
            New Object() {"iMaxNumberSheets", eFileToStoreIn.eGlobalFile}, _
            New Object() {"iNumberOfSheets", eFileToStoreIn.eLocalFile}, _
            New Object() {"sPathToIcarus", eFileToStoreIn.eLocalFile}, _
            New Object() {"sFolderContainingSheets", eFileToStoreIn.eLocalFile}, _
            New Object() {"sPathToOutputFile", eFileToStoreIn.eLocalFile}, _
            New Object() {"sCurrentUserName", eFileToStoreIn.eLocalFile}, _
            New Object() {"sIcarusProject", eFileToStoreIn.eLocalFile}, _
            New Object() {"sSaveXmlToFile", eFileToStoreIn.eLocalFile}, _
            New Object() {"sComponentTypeInSingleCell", eFileToStoreIn.eGlobalFile}, _
            New Object() {"sComponentTypeCellReference", eFileToStoreIn.eGlobalFile}, _
            New Object() {"sWorksheetName", eFileToStoreIn.eGlobalFile}, _
            New Object() {"sReplaceItemDescriptionWithUserTag", eFileToStoreIn.eLocalFile}, _
            New Object() {"sScenarioName", eFileToStoreIn.eLocalFile}}

        ' Get the size of the input array
        Dim i As Integer
        giNumberEnum = -1
        On Error Resume Next
        ' avTemp holds 17 rows, so UBound gives 16; after the increment below, giNumberEnum holds
        ' the count, 17.
        giNumberEnum = UBound(avTemp)
        On Error GoTo 0

        ' Size the global array of structures to the input one
        ReDim gAttDetails(giNumberEnum)

        ' Copy the data from the input array to the globals
        For i = 0 To giNumberEnum
            ' Only the key and the target file are copied; values are read later from the XML
            ' documents on demand.
            With gAttDetails(i)
                .sKey = avTemp(i)(0)
                .FileToStoreIn = avTemp(i)(1)
            End With
        Next i

        ' Increment for a 1 based array count
        giNumberEnum = giNumberEnum + 1

        Dim sPath As String
        Dim sApplicationPath As String

        ' CodeBase is a file URI, so it is converted through Uri.LocalPath into a normal path
        ' before its folder is taken.
        sApplicationPath = New System.Uri(System.Reflection.Assembly.GetExecutingAssembly _
           .CodeBase).LocalPath

        sPath = System.IO.Path.GetDirectoryName(sApplicationPath)

        ' This makes two node slots, one per eFileToStoreIn value. It has to happen before
        ' SetIniFileNames writes the paths into them and before Load reads those paths.
        ReDim gDomNodes.Nodes(1)

        SetIniFileNames(sPath)

        gsAskScanNames = New Object() {"eYes", "eNoDontScan", "eNoScan"}

        ' Load runs last, because it needs the paths set just above.
        Load()
    End Sub

    Public Sub New()
        Initialize()

    End Sub

#End Region

    ''' <summary>
    ''' These are registry access and value-type codes that GetRegistryValue compares against the
    ''' API's results.
    ''' </summary>
    Private Const KEY_READ As Integer = 131097
    Private Const REG_SZ As Integer = 1
    Private Const REG_EXPAND_SZ As Integer = 2
    Private Const REG_BINARY As Integer = 3
    Private Const REG_DWORD As Integer = 4
    Private Const REG_MULTI_SZ As Integer = 7
    Private Const ERROR_MORE_DATA As Integer = 234

#Region "Helper Functions"

    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData() As Byte, ByRef lpcbData As Integer) As Integer
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As VariantType, ByRef Source As VariantType, ByVal numBytes As Integer)
    ' This function reads a value from the registry.
    ' Parameters:
    '         hKey              - The key to open or the current user
    '         KeyName           - The string (key) to open
    '         ValueName         - The name of the string key to retrieve
    '         DefaultValue      - Returned if calls are not successfull
    Private Function GetRegistryValue(ByVal hKey As Integer, ByVal KeyName As String, ByVal ValueName As String, Optional ByRef DefaultValue As Object = Nothing) As Object
        Dim KeyHandle As Integer
        Dim Status As Integer
        Dim RegType As Integer
        Dim BinaryBuf() As Byte
        Dim BufSize As Integer
        GetRegistryValue = DefaultValue
        ' open the key and get the number of values
        If RegOpenKeyEx(hKey, KeyName, 0, KEY_READ, KeyHandle) Then
            Exit Function
        Else
            ' first query just to get the size...
            BufSize = 1024
            ' The first query uses a 1024-byte buffer. If the value is larger, the API returns
            ' ERROR_MORE_DATA, puts the needed size in BufSize, and the buffer is resized for a
            ' second query.
            ReDim BinaryBuf(BufSize - 1)
            ' now grab the value
            Status = RegQueryValueEx(KeyHandle, ValueName, 0, RegType, BinaryBuf, BufSize) ' BufSize returns the total size
            If Status = ERROR_MORE_DATA Then
                ' allocate a bigger buffer
                ReDim BinaryBuf(BufSize - 1)
                Status = RegQueryValueEx(KeyHandle, ValueName, 0, RegType, BinaryBuf, BufSize)
            End If
            ' A missing value leaves the default in place.
            If Status <> 0 Then
                Call RegCloseKey(KeyHandle)
                Exit Function
            End If
            Select Case RegType
                Case REG_SZ, REG_EXPAND_SZ
                    ' String data includes its terminating null, so one byte is dropped. A stored
                    ' "abc" gives BufSize 4, and 3 bytes are decoded.
                    GetRegistryValue = System.Text.Encoding.Default.GetString(BinaryBuf, 0, BufSize - 1)
                Case REG_BINARY
                    ' The buffer may still be 1024 bytes long, so it is trimmed to the reported
                    ' length before being returned.
                    If BufSize <> UBound(BinaryBuf) + 1 Then
                        ReDim Preserve BinaryBuf(BufSize - 1)
                    End If
                    GetRegistryValue = BinaryBuf
                Case REG_DWORD
                    GetRegistryValue = BitConverter.ToInt32(BinaryBuf, 0)
                Case REG_MULTI_SZ
                    ' Two bytes are dropped for the list's final terminators. Nulls between the
                    ' strings stay in the returned text.
                    GetRegistryValue = System.Text.Encoding.Default.GetString(BinaryBuf, 0, BufSize - 2)
                Case Else
                    ' Illegal reg type for this class
                    Call RegCloseKey(KeyHandle)
                    ' The key is closed before raising, because the raise skips the close that
                    ' follows the Select.
                    Err.Raise(1001, , "Unsupported value type")
            End Select
            ' exit normally
            Call RegCloseKey(KeyHandle)
        End If
    End Function

    ''' <summary>
    ''' Follows the ProgID's CLSID to the registered server path. It tries the in-process entry
    ''' first and then the local-server entry, and returns an empty string when no CLSID is found.
    ''' </summary>
    Private Function GetFileFromProgID(ByVal ProgID As String) As String
        Dim CLSID As String
        ' open the progid --> clsid key
        CLSID = GetRegistryValue(&H80000000, ProgID & "\CLSID", "")
        ' A missing key makes GetRegistryValue return Nothing, which Len counts as zero, so that
        ' case also ends here.
        If Len(CLSID) = 0 Then
            GetFileFromProgID = ""
            Exit Function
        End If
        ' retrieve full (long) dll pathname
        GetFileFromProgID = GetRegistryValue(&H80000000, "CLSID\" & CLSID & "\InProcServer32", "")
        If Len(GetFileFromProgID) = 0 Then
            GetFileFromProgID = GetRegistryValue(&H80000000, "CLSID\" & CLSID & "\LocalServer32", "")
        End If
    End Function
#End Region

#Region "Handle Enumerations from User"

    '================================================================================================================
    '======== Always have the code below in your class to handle the properties read from the registry file =========
    '================================================================================================================
    Private Function GetAttributeAtEnumBackEnd(ByRef SavedName As eSaveNames, ByRef Node As XmlNode) As XmlAttribute

        Dim FileToStoreIn As eFileToStoreIn
        Dim eNode As XmlNode
        Dim sKey As String
        ' The setting's table row picks which document is searched: global or local.
        FileToStoreIn = gAttDetails(SavedName).FileToStoreIn
        sKey = gAttDetails(SavedName).sKey
        eNode = gDomNodes.Nodes(FileToStoreIn).ElementNode
        ' Node receives the matching item element when bGetNode succeeds. Otherwise the function
        ' returns Nothing, which callers use to decide whether to create the item.
        If bGetNode(eNode, "item", Node, "key", sKey) Then
            GetAttributeAtEnumBackEnd = GetDomAttribute(Node, "value")
        End If

    End Function

    Private Function AddAttributeNode(ByRef SavedName As eSaveNames) As XmlNode
        Dim FileToStoreIn As eFileToStoreIn
        Dim eSectionNode As XmlNode
        Dim eItemNode As XmlNode

        eSectionNode = Nothing
        FileToStoreIn = gAttDetails(SavedName).FileToStoreIn
        ' The new item is appended under the section element found in the target file, so that
        ' file is expected to contain one.
        Call bGetNode(gDomNodes.Nodes(FileToStoreIn).ElementNode, "section", eSectionNode, "", "")

        eItemNode = eSectionNode.OwnerDocument.CreateNode(XmlNodeType.Element, "item", "")
        eSectionNode.AppendChild(eItemNode)
        AddAttributeNode = eItemNode

    End Function


    Public Sub SetAttributeAtEnum(ByRef SavedName As eSaveNames, ByRef sValue As String)
        Dim eNode As XmlNode
        Dim Attr As XmlAttribute

        ' We cannot modify the number of sheets
        If (SavedName = eSaveNames.eNumberOfSheets) Then Exit Sub

        ' When modifying the Spreadsheet name, we not only want
        ' to set the name, but we also want to set its multiple
        ' sheet status to false in the configuration XML
        If (SavedName = eSaveNames.eWorksheetName) Then
            ' The worksheet name is not stored as a key/value item; it is handed to
            ' bSetSpreadsheetName instead.
            Call bSetSpreadsheetName(sValue, False, False, False, eGetSheetType.eGetSpreadSheetName, "")
            Exit Sub
        End If

        eNode = Nothing
        ' An existing item has its value replaced. Otherwise a new item with key and value
        ' attributes is appended, so repeated calls never create duplicate items.
        Attr = GetAttributeAtEnumBackEnd(SavedName, eNode)
        If Not Attr Is Nothing Then
            Attr.Value = sValue
        Else
            eNode = AddAttributeNode(SavedName)
            AddAttribute(eNode, "key", gAttDetails(SavedName).sKey)
            AddAttribute(eNode, "value", sValue)
        End If

    End Sub

    Public Function sGetAttributeAtEnum(ByRef SavedName As eSaveNames) As String
        Dim oAttr As XmlAttribute
        Dim eNode As XmlNode
        Dim bMultipleSheets As Boolean
        Dim iTotCount As Integer
        Dim sTempName As String
        Dim sPipeSpecName As String

        ' Clear all variables
        sGetAttributeAtEnum = ""
        sTempName = ""
        sPipeSpecName = ""

        ' Handle the getting of the number of sheets
        If (SavedName = eSaveNames.eNumberOfSheets) Then
            ' Set the number of sheets to be one less than the index passed
            Call GetSpreadsheetNameNTotCount(-1, sTempName, bMultipleSheets, sPipeSpecName, iTotCount)

            ' Set the return value
            sGetAttributeAtEnum = Trim(Str(iTotCount))
            Exit Function
        End If

        ' Get the data from the configuration file
        eNode = Nothing
        oAttr = GetAttributeAtEnumBackEnd(SavedName, eNode)
        ' A missing item yields an empty string, not Nothing.
        If Not oAttr Is Nothing Then sGetAttributeAtEnum = oAttr.Value

    End Function

    ''' <summary>
    ''' iIndx is a zero-based position among element children only, so comments and whitespace nodes
    ''' are skipped. On a match, only the three descriptive outputs are set and iTotCount is left
    ''' unchanged. With no match, sName is cleared and iTotCount receives the element count.
    ''' </summary>
    Private Sub GetSpreadsheetNameNTotCount(ByRef iIndx As Integer, ByRef sName As String, ByRef bMultipleSheets As Boolean, ByRef sPipeSpecName As String, ByRef iTotCount As Integer)
        Dim eNode As XmlNode
        Dim eSpreadSheetsNode As XmlNode
        Dim sMultipleSheets As String
        Dim iCount As Integer
        Dim bReturn As Boolean

        ' Get the section called SpreadSheets 
        eSpreadSheetsNode = Nothing
        ' The spreadsheet list lives only in the local file. If its section is missing, every
        ' output keeps its incoming value.
        bReturn = bGetNode(gDomNodes.Nodes(eFileToStoreIn.eLocalFile).ElementNode, "SpreadSheets", eSpreadSheetsNode, "", "")

        ' Exit if it doesn't exist
        If (bReturn = False) Then Exit Sub

        ' Loop through all spreadsheet name nodes
        iCount = -1
        For Each eNode In eSpreadSheetsNode.ChildNodes
            If (eNode.NodeType = XmlNodeType.Element) Then
                iCount = iCount + 1
                If (iCount = iIndx) Then
                    sName = sGetAttributeValue(eNode, "value")
                    sMultipleSheets = sGetAttributeValue(eNode, "multipleSheets")
                    ' The flag is true only when the attribute reads "True" in any letter case; a
                    ' missing attribute gives false.
                    bMultipleSheets = (StrComp("True", sMultipleSheets, vbTextCompare) = 0)
                    sPipeSpecName = sGetAttributeValue(eNode, "fittings")
                    Exit Sub
                End If
            End If
        Next eNode

        sName = ""
        iTotCount = iCount + 1

    End Sub

    Public Function bHasMultipleSheets(ByRef iIndx As Integer) As Boolean
        Dim sName As String
        Dim sPipeSpec As String
        Dim iTotCount As Integer

        ' Set the return value
        sName = ""
        sPipeSpec = ""
        bHasMultipleSheets = False
        ' The function's own result variable is passed ByRef, so the helper writes the flag
        ' straight into the return value, which stays False if the index is not found.
        Call GetSpreadsheetNameNTotCount(iIndx, sName, bHasMultipleSheets, sPipeSpec, iTotCount)

    End Function

    Public Function sGetSpreadsheetName(ByRef iIndx As Integer, Optional ByRef GetSheetType As eGetSheetType = eGetSheetType.eGetSpreadSheetName) As String
        Dim sName As String
        Dim bMultipleSheets As Boolean
        Dim sPipeSpec As String
        Dim iTotCount As Integer

        ' Set the return value
        sName = ""
        sPipeSpec = ""
        Call GetSpreadsheetNameNTotCount(iIndx, sName, bMultipleSheets, sPipeSpec, iTotCount)
        ' The pipe-spec choice returns the element's fittings attribute, not its value attribute.
        sGetSpreadsheetName = IIf(GetSheetType = eGetSheetType.eGetSpreadSheetName, sName, sPipeSpec)

    End Function

#End Region

#Region "Load and save the registry file"
    Public Sub Load()
        Dim eSectionNode As XmlNode
        Dim sItem As String
        Dim i As Integer
        Dim msg As String

        ' Slot 0 (global) and then slot 1 (local) are loaded. An empty document ends the whole
        ' method, so the local file and the mapping sections are then left unset.
        For i = 0 To 1
            gDomNodes.Nodes(i).XMLDoc = New XmlDocument
            gDomNodes.Nodes(i).XMLDoc.Load(gDomNodes.Nodes(i).sIniFilePath)
            If (gDomNodes.Nodes(i).XMLDoc.OuterXml = "") Then
                msg = "The Configuration file " & gDomNodes.Nodes(i).sIniFilePath & _
                    vbCr & "could not be loaded, please check its format"
                Exit Sub
            End If
            gDomNodes.Nodes(i).ElementNode = gDomNodes.Nodes(i).XMLDoc.SelectSingleNode("sections")
        Next i

        eSectionNode = Nothing
        ' Get the column mapping data from the global file
        For i = 1 To 5
            ' Choose is 1-based, so i selects the five section names in order. Each one found is
            ' cached in gDomNodes for the conversion lookups.
            sItem = Choose(i, "EnumMappings", "ColumnMapping", "IgnoreColumns", "DefaultAreaAttributes", "DefaultAttributeTypes")
            If (bGetNode(gDomNodes.Nodes(eFileToStoreIn.eGlobalFile).ElementNode, sItem, eSectionNode, "", "")) Then
                Select Case i
                    Case 1 : gDomNodes.EnumMappingNode = eSectionNode
                    Case 2 : gDomNodes.ColumnMappingNode = eSectionNode
                    Case 3 : gDomNodes.IgnoreColumnsNode = eSectionNode
                    Case 4 : gDomNodes.DefaultAreaAttributesNode = eSectionNode
                    Case 5 : gDomNodes.DefaultAttributeTypesNode = eSectionNode
                End Select
                ' The shared variable is cleared after each hit. A section that is missing leaves
                ' its cached field as it was, which may be a node from an earlier load.
                eSectionNode = Nothing
            End If
        Next i

    End Sub

    ''' <summary>
    ''' Reloads a single file from disk, dropping any unsaved changes to it. The mapping caches are
    ''' refreshed only when the global file is reloaded, since only that file holds them.
    ''' </summary>
    Public Sub Load(ByRef fileToSave As eFileToStoreIn)
        Dim eSectionNode As XmlNode
        Dim sItem As String
        Dim i As Integer
        Dim msg As String

        i = fileToSave
        gDomNodes.Nodes(i).XMLDoc = New XmlDocument
        gDomNodes.Nodes(i).XMLDoc.Load(gDomNodes.Nodes(i).sIniFilePath)
        If (gDomNodes.Nodes(i).XMLDoc.OuterXml = "") Then
            msg = "The Configuration file " & gDomNodes.Nodes(i).sIniFilePath & _
                vbCr & "could not be loaded, please check its format"
            Exit Sub
        End If
        gDomNodes.Nodes(i).ElementNode = gDomNodes.Nodes(i).XMLDoc.SelectSingleNode("sections")
        ' The mapping sections are read only from the global document, so reloading the local file
        ' does not touch the cache.
        If (fileToSave = eFileToStoreIn.eGlobalFile) Then
            ' Get the column mapping data from the global file
            eSectionNode = Nothing
            For i = 1 To 5
                sItem = Choose(i, "EnumMappings", "ColumnMapping", "IgnoreColumns", "DefaultAreaAttributes", "DefaultAttributeTypes")
                If (bGetNode(gDomNodes.Nodes(eFileToStoreIn.eGlobalFile).ElementNode, sItem, eSectionNode, "", "")) Then
                    Select Case i
                        Case 1 : gDomNodes.EnumMappingNode = eSectionNode
                        Case 2 : gDomNodes.ColumnMappingNode = eSectionNode
                        Case 3 : gDomNodes.IgnoreColumnsNode = eSectionNode
                        Case 4 : gDomNodes.DefaultAreaAttributesNode = eSectionNode
                        Case 5 : gDomNodes.DefaultAttributeTypesNode = eSectionNode
                    End Select
                    eSectionNode = Nothing
                End If
            Next i
        End If

    End Sub

    Public Sub Save()
        Dim i As Integer

        For i = 0 To 1
            ' Both documents are written back to their own paths, so both must have been loaded
            ' first.
            gDomNodes.Nodes(i).XMLDoc.Save(gDomNodes.Nodes(i).sIniFilePath)
        Next
    End Sub

#End Region

#Region "Handle AskScan Enumeration"

    ' This is a special case to handle the eAskScan enumeration
    Public Property AskScan() As eAskScan

        Get

            Dim bReturn As Boolean
            Dim eNode As XmlNode
            Dim oTempAttribute As XmlAttribute
            Dim sTemp As String
            Dim i As eAskScan

            eNode = Nothing
            ' The stored setting is an item keyed "eAskScan" in the local file, whose value holds
            ' the member's name.
            bReturn = bGetNode(gDomNodes.Nodes(eFileToStoreIn.eLocalFile).ElementNode, "item", eNode, "key", "eAskScan")
            If bReturn = False Then
                Return eAskScan.eYes
            End If

            oTempAttribute = GetDomAttribute(eNode, "value")
            If oTempAttribute Is Nothing Then
                Return eAskScan.eYes
            End If

            sTemp = oTempAttribute.InnerText
            ' The text is compared case-insensitively against each name, and the loop index is the
            ' matching enum value. Unknown text, a missing item or a missing value attribute all
            ' give eYes.
            For i = eAskScan.eYes To eAskScan.eNoScan
                If StrComp(gsAskScanNames(i), sTemp, vbTextCompare) = 0 Then
                    Return i
                End If
            Next i

            Return eAskScan.eYes

        End Get

        Set(ByVal value As eAskScan)

            Dim eNode As XmlNode
            Dim eItemNode As XmlNode
            Dim bReturn As Boolean
            Dim oTempAttribute As XmlAttribute

            eNode = gDomNodes.Nodes(eFileToStoreIn.eLocalFile).ElementNode
            eItemNode = Nothing
            bReturn = bGetNode(eNode, "item", eItemNode, "key", "eAskScan")
            ' Only an existing item is updated, and no item is created. The name is stored, so
            ' eNoScan is written as "eNoScan".
            If bReturn Then
                oTempAttribute = GetDomAttribute(eItemNode, "value")
                oTempAttribute.InnerText = gsAskScanNames(value)
            End If

        End Set

    End Property

#End Region

#Region "Handle reading from and writing to DOMNODES for report write out"

    ''' <summary>
    ''' Looks for the SPAttribute element keyed by the attribute name inside the cached EnumMappings
    ''' section, and hands it back through MappingNode. It returns False when that section was never
    ''' loaded.
    ''' </summary>
    Private Function bConvertEnumBackEnd(ByRef SPAttribute As String, ByRef MappingNode As XmlNode) As Boolean
        bConvertEnumBackEnd = False
        ' Get the enumeration mapping node pertaining to the SPAttribute
        If gDomNodes.EnumMappingNode Is Nothing Then Exit Function

        If (bGetNode(gDomNodes.EnumMappingNode, "SPAttribute", MappingNode, "key", SPAttribute)) Then
            bConvertEnumBackEnd = True
        End If
    End Function

    ' This function returns a boolean indicating whether or not an attribute has
    ' an enumeration map.
    Public Function bDoesAttributeHaveEnumMapping(ByRef sSPAttribute As String) As Boolean
        Dim mapNode As XmlNode
        mapNode = Nothing
        bDoesAttributeHaveEnumMapping = bConvertEnumBackEnd(sSPAttribute, mapNode)
    End Function

    Public Function bConvertEnum(ByRef sSPAttribute As String, ByRef sSPValue As String, ByRef sICValue As String) As Boolean

        ' Return the enumeration string
        Dim eNode As XmlNode
        Dim mapNode As XmlNode
        Dim oTempAttribute As XmlAttribute

        ' Set return value
        bConvertEnum = False
        mapNode = Nothing

        ' Exit if the enumeration mapping does not exist for the attribute passed in
        If Not bConvertEnumBackEnd(sSPAttribute, mapNode) Then Exit Function

        eNode = Nothing
        ' This is the second level of the lookup: within the attribute's mapping, an item keyed by
        ' the source value supplies the target value. sICValue is left untouched whenever False is
        ' returned.
        If bGetNode(mapNode, "item", eNode, "key", sSPValue) Then
            oTempAttribute = GetDomAttribute(eNode, "value")
            If (oTempAttribute Is Nothing) Then Exit Function

            ' Set return values
            sICValue = oTempAttribute.InnerText
            bConvertEnum = True
        End If

    End Function

    Public Function bConvertAttributeName(ByRef sSPAttribute As String, ByRef sICAttribute As String) As Boolean
        Dim eNode As XmlNode
        Dim oTempAttribute As XmlAttribute
        bConvertAttributeName = False
        ' Return the Intergraph administration tool column mapping
        If gDomNodes.ColumnMappingNode Is Nothing Then Exit Function

        eNode = Nothing
        ' The ColumnMapping item keyed by the source attribute gives the target attribute name in
        ' its value attribute.
        If (bGetNode(gDomNodes.ColumnMappingNode, "item", eNode, "key", sSPAttribute)) Then
            oTempAttribute = GetDomAttribute(eNode, "value")
            If oTempAttribute Is Nothing Then Exit Function
            sICAttribute = oTempAttribute.InnerText
            bConvertAttributeName = True
        End If

    End Function


    Public Function bIgnoreColumn(ByRef sColumnName As String) As Boolean
        Dim eIgnoreNode As XmlNode
        bIgnoreColumn = False
        ' Does the configuration file indicate that the columnn should be ignored
        eIgnoreNode = Nothing
        If gDomNodes.IgnoreColumnsNode Is Nothing Then Exit Function
        ' Only the presence of an item with this key matters; any value it has is ignored.
        If (bGetNode(gDomNodes.IgnoreColumnsNode, "item", eIgnoreNode, "key", sColumnName)) Then
            bIgnoreColumn = True
        End If

    End Function


    Public Function bGetDefaultAttributeType(ByRef sAttributeName As String, ByRef sDefaultAttributeType As String) As Boolean
        Dim eNode As XmlNode
        Dim oTempAttribute As XmlAttribute

        bGetDefaultAttributeType = False

        ' Return the Intergraph administration tool column mapping
        If gDomNodes.DefaultAttributeTypesNode Is Nothing Then Exit Function

        eNode = Nothing
        ' sDefaultAttributeType changes only when both the item and its value attribute exist.
        If (bGetNode(gDomNodes.DefaultAttributeTypesNode, "item", eNode, "key", sAttributeName)) Then
            oTempAttribute = GetDomAttribute(eNode, "value")
            If oTempAttribute Is Nothing Then Exit Function
            bGetDefaultAttributeType = True
            sDefaultAttributeType = oTempAttribute.InnerText
        End If

    End Function

    ''' <summary>
    ''' Despite its name, this returns a Boolean. The outputs are cleared first, so a False result
    ''' always comes with empty strings.
    ''' </summary>
    Public Function sGetDefaultAreaAttribute(ByRef sAttributeName As String, ByRef sAttributeTypeValue As String, ByRef sUnitAttribute As String, ByRef sValue As String) As Boolean
        Dim eNode As XmlNode
        Dim oTempAttribute As XmlAttribute

        ' Initialize output
        sAttributeTypeValue = ""
        sUnitAttribute = ""
        sValue = ""

        sGetDefaultAreaAttribute = False

        ' Return the Intergraph administration tool column mapping
        If gDomNodes.DefaultAreaAttributesNode Is Nothing Then Exit Function

        eNode = Nothing
        ' Here the element is found by the attribute name itself, not by an item with a key
        ' attribute.
        If (Not (bGetNode(gDomNodes.DefaultAreaAttributesNode, sAttributeName, eNode, "", ""))) Then Exit Function

        ' Units Attribute
        oTempAttribute = GetDomAttribute(eNode, "Units")
        ' Units and AttributeType are optional, and a missing one leaves its output empty. The
        ' text content becomes the value.
        If (Not oTempAttribute Is Nothing) Then
            sUnitAttribute = oTempAttribute.InnerText
            oTempAttribute = Nothing
        End If

        ' Attribute Type
        oTempAttribute = GetDomAttribute(eNode, "AttributeType")
        If (Not oTempAttribute Is Nothing) Then
            sAttributeTypeValue = oTempAttribute.InnerText
            oTempAttribute = Nothing
        End If

        ' Value
        sValue = eNode.InnerText

        sGetDefaultAreaAttribute = True

    End Function
    ''' <summary>
    ''' sFilePath is ByRef, so the caller's string also gets the added trailing backslash. Both file
    ''' names are fixed, and only the folder varies.
    ''' </summary>
    Public Function SetIniFileNames(ByRef sFilePath As String)
        ' Verify that it has a trailing "\"
        If (Right(sFilePath, 1) <> "\") Then sFilePath = sFilePath & "\"

        ' Saves the global file name
        gDomNodes.Nodes(eFileToStoreIn.eGlobalFile).sIniFilePath = sFilePath & "SP3DIConfig.xml"

        ' Saves the local file name
        gDomNodes.Nodes(eFileToStoreIn.eLocalFile).sIniFilePath = sFilePath & "SP3DILocCnf.xml"


    End Function


#End Region
End Class
End Namespace
