' Provides the XML lookup helpers used by modMain, plus shared constants. sGetAttributeValue and
' GetDomAttribute find an attribute by case-insensitive name, and AddAttribute sets one. bGetNode
' searches depth-first for an element by name and an optional attribute value, using
' sGetAttributeValue for the attribute test. FileExists checks a path through Dir.
Option Explicit On

Imports BririNo.SP3DIConfig.Main200

Module modShared

    Public Const gsApplicationName As String = "BririNo Loader"
    Public iMaxSaveName As eSaveNames = eSaveNames.eComponentCellReference
    Public gsAskScanNames() As Object
    Public Const gsUnits As String = "Units"
    Public Const gsAttributeType As String = "AttributeType"


    ''' <summary>
    ''' Returns the value of the first attribute whose name matches sAttributeName, ignoring case,
    ''' or an empty string when none does, so a missing attribute and an empty one look the same.
    ''' </summary>
    Public Function sGetAttributeValue(ByRef INode As System.Xml.XmlNode, ByRef sAttributeName As Object) As String
        On Error Resume Next
        Dim oAttribute As System.Xml.XmlAttribute

        For Each oAttribute In INode.Attributes
            If StrComp(oAttribute.Name, sAttributeName, CompareMethod.Text) = 0 Then
                sGetAttributeValue = oAttribute.Value
                Exit Function
            End If
        Next
        sGetAttributeValue = ""
    End Function
    ''' <summary>
    ''' SetNamedItem replaces any attribute of the same name, so two calls with "value" leave one
    ''' attribute holding the second value.
    ''' </summary>
    Public Sub AddAttribute(ByRef INode As System.Xml.XmlNode, ByVal aName As String, ByVal aValue As String)
        Dim oAttribute As System.Xml.XmlAttribute

        oAttribute = INode.OwnerDocument.CreateAttribute(aName)
        oAttribute.Value = aValue
        INode.Attributes.SetNamedItem(oAttribute)
        oAttribute = Nothing
    End Sub
    Public Function FileExists(ByRef filename As String) As Boolean
        Dim iLength As Integer

        iLength = Len(filename)
        If iLength > 0 Then
            ' A trailing backslash names a folder, which is reported as not existing.
            If Right(filename, 1) = "\" Then
                FileExists = False
                Exit Function
            End If
        End If

        ' Dir returns the first matching file name or an empty string, so a wildcard pattern
        ' counts as existing when any file matches.
        FileExists = (Dir(filename) <> vbNullString)

    End Function
    Public Function GetDomAttribute(ByRef Node As System.Xml.XmlNode, ByRef sAttName As String) As System.Xml.XmlAttribute
        On Error Resume Next
        Dim oAttribute As System.Xml.XmlAttribute

        For Each oAttribute In Node.Attributes
            If StrComp(oAttribute.Name, sAttName, CompareMethod.Text) = 0 Then
                GetDomAttribute = oAttribute
                Exit Function
            End If
        Next
        GetDomAttribute = Nothing
    End Function
    ''' <summary>
    ''' Searches the element descendants of ParentNode depth-first, in document order, for the first
    ''' one named sNodeName, ignoring case, and, when sAttName is given, whose attribute equals
    ''' sAttValue. On a match Node receives it and the result is True; otherwise Node keeps whatever
    ''' the caller passed in.
    ''' </summary>
    Public Function bGetNode(ByRef ParentNode As System.Xml.XmlNode, ByRef sNodeName As String, ByRef Node As System.Xml.XmlNode, Optional ByRef sAttName As String = "", Optional ByRef sAttValue As String = "") As Boolean
        Dim TheNode As System.Xml.XmlNode
        bGetNode = False
        For Each TheNode In ParentNode.ChildNodes
            If TheNode.NodeType = Xml.XmlNodeType.Element Then
                If StrComp(TheNode.Name, sNodeName, CompareMethod.Text) = 0 Then
                    If sAttName = "" Then
                        bGetNode = True
                        Node = TheNode
                        Exit For
                    Else
                        Dim sValue As String
                        sValue = sGetAttributeValue(TheNode, sAttName)
                        If StrComp(sValue, sAttValue, CompareMethod.Text) = 0 Then
                            bGetNode = True
                            Node = TheNode
                            Exit For
                        End If
                    End If
                End If
                ' Recursion covers every element child's subtree, including one whose name matched
                ' but whose attribute did not: for item value=B followed by item value=A, a search
                ' for A tests B, searches beneath B, then matches the second item.
                If bGetNode(TheNode, sNodeName, Node, sAttName, sAttValue) Then bGetNode = True
                If bGetNode Then Exit For
            End If
        Next TheNode
        Exit Function
    End Function
End Module
