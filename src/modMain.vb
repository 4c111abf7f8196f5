' Holds the shared configuration state and the helpers that record spreadsheet names in the local
' XML configuration document. gDomNodes keeps one tDomNodes entry per eFileToStoreIn value, and
' searches start at each entry's ElementNode using bGetNode from modShared. bSetSpreadsheetName
' may first empty the SpreadSheets element through bClearSpreadsheets, and it creates that element
' through AddGeneralNode when it is absent. It then adds or updates one item element and can save
' the document to its sIniFilePath. gDomNodes.Nodes must already hold loaded documents before
' these are called; the remaining declarations describe Win32 structures and entry points for file
' search, shell information and folder browsing.
Option Explicit On

Imports BririNo.SP3DIConfig.Main200
Module modMain
    Public Const sSpreadSheetNodeName As String = "SpreadSheets"
    ''' <summary>
    ''' Pairs a key with the configuration file it belongs to and a save-name value; gAttDetails
    ''' holds an array of these.
    ''' </summary>
    Public Structure tAttDetail
        Dim sKey As String
        Dim FileToStoreIn As eFileToStoreIn
        Dim SaveName As eSaveNames
    End Structure
    ''' <summary>
    ''' The values double as indices into gDomNodes.Nodes, so eLocalFile selects Nodes(1).
    ''' </summary>
    Public Enum eFileToStoreIn
        eGlobalFile = 0
        eLocalFile = 1
    End Enum
    ''' <summary>
    ''' Describes one loaded configuration file: its document, the element below which lookups
    ''' start, and the path that Save writes back to.
    ''' </summary>
    Public Structure tDomNodes
        Dim XMLDoc As System.Xml.XmlDocument
        Dim ElementNode As System.Xml.XmlNode
        Dim sIniFilePath As String
    End Structure

    Public Structure tDomStruct
        Dim EnumMappingNode As System.Xml.XmlNode
        Dim ColumnMappingNode As System.Xml.XmlNode
        Dim IgnoreColumnsNode As System.Xml.XmlNode
        Dim DefaultAreaAttributesNode As System.Xml.XmlNode
        Dim DefaultAttributeTypesNode As System.Xml.XmlNode
        Dim Nodes() As tDomNodes
    End Structure
    Public gDomNodes As tDomStruct
    Public Const gsAskScan As String = "eAskScan"
    'Declare Variables for common API calls
    Public gAttDetails() As tAttDetail
    Public giNumberEnum As Integer
    Structure FILETIME
        Dim dwLowDateTime As Integer
        Dim dwHighDateTime As Integer
    End Structure

    Structure WIN32_FIND_DATA
        Dim dwFileAttributes As Integer
        Dim ftCreationTime As FILETIME
        Dim ftLastAccessTime As FILETIME
        Dim ftLastWriteTime As FILETIME
        Dim nFileSizeHigh As Integer
        Dim nFileSizeLow As Integer
        Dim dwReserved0 As Integer
        Dim dwReserved1 As Integer
        ''' <summary>
        ''' The fixed 260- and 14-character buffers are marshaled inline, so the layout matches the
        ''' ANSI find-data record filled by FindFirstFile and FindNextFile.
        ''' </summary>
        <VBFixedString(260), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=260)> Dim cFileName() As Char
        <VBFixedString(14), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=14)> Dim cAlternate() As Char
    End Structure

    Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    Public Const MAX_PATH = 260
    ''' <summary>
    ''' As a VB hex literal, &amp;HFFFFFFFF is the Integer value -1, with all 32 bits set.
    ''' </summary>
    Public Const MAXDWORD = &HFFFFFFFF
    Public Structure LV_FINDINFO
        Dim flags As Integer
        Dim psz As String
        Dim lParam As Integer
        Dim pt As POINTAPI
        Dim vkDirection As Integer
    End Structure

    Structure SHFILEINFO
        Dim hIcon As Integer
        Dim iIcon As Integer
        Dim dwAttributes As Integer
        <VBFixedString(260), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=260)> Dim szDisplayName() As Char
        <VBFixedString(80), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=80)> Dim szTypeName() As Char
    End Structure
    Public Structure POINTAPI
        Dim x As Integer
        Dim y As Integer
    End Structure

    Public Const SHGFI_DISPLAYNAME = &H200
    Public Const SHGFI_EXETYPE = &H2000
    Public Const SHGFI_TYPENAME = &H400
    Public Const LVM_FIRST = &H1000
    ''' <summary>
    ''' Evaluates to &amp;H101E; as the width, LVSCW_AUTOSIZE fits a column to its contents and
    ''' LVSCW_AUTOSIZE_USEHEADER also fits the header text.
    ''' </summary>
    Public Const LVM_SETCOLUMNWIDTH = (LVM_FIRST + 30)
    Public Const LVSCW_AUTOSIZE = -1
    Public Const LVSCW_AUTOSIZE_USEHEADER = -2


    ''' <summary>
    ''' The ANSI variants are aliased, so paths are marshaled as single-byte text; a handle from
    ''' FindFirstFile is passed to FindNextFile and released with FindClose.
    ''' </summary>
    Declare Function FindFirstFile Lib "kernel32" Alias "FindFirstFileA" (ByVal lpFileName As String, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Declare Function FindNextFile Lib "kernel32" Alias "FindNextFileA" (ByVal hFindFile As Integer, ByRef lpFindFileData As WIN32_FIND_DATA) As Integer
    Declare Function FindClose Lib "kernel32" (ByVal hFindFile As Integer) As Integer
    Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer
    Public Declare Function SHGetFileInfo Lib "shell32" Alias "SHGetFileInfoA" (ByVal pszPath As String,
            ByVal dwFileAttributes As Integer, ByRef psfi As SHFILEINFO,
            ByVal cbSizeFileInfo As Integer, ByVal uFlags As Integer) As Integer
    Declare Function SendMessage Lib "user32" Alias "SendMessageA" (ByVal hwnd As Integer, ByVal wMsg As Integer, ByVal wParam As Integer, ByRef lParam As VariantType) As Integer
    Declare Function SHGetPathFromIDList Lib "shell32" Alias "SHGetPathFromIDListA" (ByVal pidl As Integer, ByVal pszPath As String) As Integer
    Declare Function SHBrowseForFolder Lib "shell32" Alias "SHBrowseForFolderA" (ByRef lpBrowseInfo As BROWSEINFO) As Integer
    Declare Sub CoTaskMemFree Lib "ole32" (ByVal pv_Renamed As Integer)
    Structure BROWSEINFO
        Dim hOwner As Integer
        Dim pidlRoot As Integer
        Dim pszDisplayName As String
        Dim lpszTitle As String
        Dim ulFlags As Integer
        Dim lpfn As Integer
        Dim lParam As Integer
        Dim iImage As Integer
    End Structure
    Public Const BIF_RETURNONLYFSDIRS = 1
    Public Const BIF_DONTGOBELOWDOMAIN = 2
    Public Const BIF_STATUSTEXT = 4
    Public Const BIF_RETURNFSANCESTORS = 8
    Public Const BIF_BROWSEFORCOMPUTER = &H1000
    Public Const BIF_BROWSEFORPRINTER = &H2000

    Public Const gsGlobalIniFileName = "SP3DIConfig.xml"
    Public Const gsLocalIniFileName = "SP3DILocCnf.xml"
    Public Const gsKeyAttName = "key"
    Public Const gsItem = "item"
    Public Const gsValue = "value"
    Public Const gsFittings = "fittings"
    Public Const gsMultipleSheets = "multipleSheets"
    Public Const gsElementNodeText = "sections"
    Public Const gsSectionNodeText = "section"
    Public Const gsEnumMappingsNodeText = "EnumMappings"
    Public Const gsColumnMappingNodeText = "ColumnMapping"
    Public Const gsIgnoreColumnsNodeText = "IgnoreColumns"
    Public Const gsDefaultAreaAttributesNodeText = "DefaultAreaAttributes"
    Public Const gsDefaultAttributeTypesNodeText = "DefaultAttributeTypes"
    Public Const gsSPAttributeNodeText = "SPAttribute"
    ''' <summary>
    ''' Removes every element child of the local SpreadSheets element and leaves text or comment
    ''' nodes in place; returns False and changes nothing when no SpreadSheets element exists
    ''' anywhere below the local ElementNode.
    ''' </summary>
    Function bClearSpreadsheets() As Boolean
        Dim SpreadSheetNode As System.Xml.XmlNode
        SpreadSheetNode = Nothing
        'Get the node matching the filter.
        bClearSpreadsheets = bGetNode(gDomNodes.Nodes(eFileToStoreIn.eLocalFile).ElementNode, sSpreadSheetNodeName, SpreadSheetNode)
        If bClearSpreadsheets = False Then GoTo ExitSub
        Dim Node As System.Xml.XmlNode
        Dim iIndex As Integer
        ' Walks backwards because RemoveChild shrinks ChildNodes: with three children, indices 2,
        ' 1 and 0 stay valid, whereas a forward loop would skip the node that shifts into a
        ' removed slot.
        For iIndex = SpreadSheetNode.ChildNodes.Count - 1 To 0 Step -1
            Node = SpreadSheetNode.ChildNodes(iIndex)
            If Node.NodeType = Xml.XmlNodeType.Element Then
                SpreadSheetNode.RemoveChild(Node)
            End If
        Next iIndex
        Node = Nothing
        bClearSpreadsheets = True

ExitSub:
        Exit Function
    End Function
    ''' <summary>
    ''' Records sName as an item element under SpreadSheets and returns True once done. With bAppend
    ''' False, the existing items are cleared first; bMultipleSheets adds multipleSheets, a
    ''' pipe-spec sheet type adds fittings, and bSave writes the local document to disk.
    ''' </summary>
    Function bSetSpreadsheetName(ByRef sName As String, ByRef bAppend As Boolean,
                Optional ByRef bMultipleSheets As Boolean = False, Optional ByRef bSave As Boolean = False, Optional ByRef SetSheetType As eGetSheetType = eGetSheetType.eGetSpreadSheetName, Optional ByRef sFittings As String = "") As Boolean
        Dim SpreadSheetNode As System.Xml.XmlNode
        Dim Node As System.Xml.XmlNode

        SpreadSheetNode = Nothing
        Node = Nothing
        'Get spreadsheet node
        If bAppend = False Then bClearSpreadsheets()
        bSetSpreadsheetName = bGetNode(gDomNodes.Nodes(eFileToStoreIn.eLocalFile).ElementNode, sSpreadSheetNodeName, SpreadSheetNode)
        ' When the element is missing, it is created under the first section element of the local
        ' file.
        If bSetSpreadsheetName = False Then
            SpreadSheetNode = AddGeneralNode(eFileToStoreIn.eLocalFile, sSpreadSheetNodeName)
        End If
        'check if already exists
        bSetSpreadsheetName = bGetNode(SpreadSheetNode, gsItem, Node, gsValue, sName)
        If bSetSpreadsheetName = False Then
            Node = gDomNodes.Nodes(eFileToStoreIn.eLocalFile).XMLDoc.CreateElement(gsItem)
            AddAttribute(Node, gsValue, sName)
        End If
        If SetSheetType = eGetSheetType.eGetPipeSpecName Then
            AddAttribute(Node, gsFittings, sFittings)
        End If
        ' The Boolean is converted to the string "True" for the attribute value.
        If bMultipleSheets = True Then AddAttribute(Node, gsMultipleSheets, True)

        ' A new item is inserted here; an existing item is first detached by AppendChild, so it
        ' moves to the end of the list.
        SpreadSheetNode.AppendChild(Node)
        Node = Nothing

        If bSave = True Then
            'Save xml file to disk.
            gDomNodes.Nodes(eFileToStoreIn.eLocalFile).XMLDoc.Save(gDomNodes.Nodes(eFileToStoreIn.eLocalFile).sIniFilePath)
        End If
        bSetSpreadsheetName = True

        Exit Function
    End Function
    ''' <summary>
    ''' Creates an empty element named sNodeName with no namespace and appends it to the first
    ''' section element found depth-first below the chosen file's ElementNode; such a section
    ''' element must exist there.
    ''' </summary>
    Private Function AddGeneralNode(ByRef FileToStoreIn As eFileToStoreIn, ByRef sNodeName As String) As Xml.XmlNode
        Dim NewNode As System.Xml.XmlNode
        Dim Node As System.Xml.XmlNode
        Node = Nothing
        bGetNode(gDomNodes.Nodes(FileToStoreIn).ElementNode, gsSectionNodeText, Node)
        NewNode = Node.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, sNodeName, "")
        Node.AppendChild(NewNode)
        AddGeneralNode = NewNode
        Exit Function

    End Function


End Module
