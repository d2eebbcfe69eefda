' Static helpers that edit and query System.Xml DOM trees: moving, renaming and replacing nodes,
' reading typed values with fallbacks, stripping comments, writing values at an XPath that is
' built on demand, deriving a positional path for a node, and rebuilding elements in another
' document with chosen prefixes and namespaces. Writes at a path go through SetXPATHCreating,
' SetXPATHCreatingIfDistinct or SetXPATHCreatingElement, which select first and call MakeNodeSafe
' only when nothing matches. MakeNodeSafe parses the path into BExXPath steps and creates the
' missing tail. EvalXPATH fills placeholders into a path and folds integer arithmetic inside
' square brackets by running product, sum and parenthesis passes until none of them changes the
' text. The only shared state is the static attribute regex used by SetAttributes.
Imports System.Xml
Imports System.Text.RegularExpressions
Imports com.sap.bi.et.common.BExXMLServices.BExXMLShared.BExXPath

Namespace BExXMLServices
''' <summary>
''' Class does not assert that all methods are in alignment with namespace qualified element logic!!!
''' </summary>
''' <remarks></remarks>
Public Class BExXMLShared


  Private Shared sRegEx As New Regex("@([a-zA-Z0-9]+)='([^']*)'\s*")

#Region "Class Utility Methods"

  '-------------------------------------------------------------------------------
  ' This routine renames an XML element and keeps all the
  ' descendents of the original element.
  '-------------------------------------------------------------------------------
  Public Shared Function renameElement(ByVal iElement As XmlElement, _
                                  ByVal iNewPrefix As String, _
                                  ByVal iNewLocalName As String, _
                                  ByVal iNamespaceURI As String) As XmlElement

    ' Create the new element
    Dim lNEW As XmlElement = _
    iElement.OwnerDocument.CreateElement(iNewPrefix, iNewLocalName, iNamespaceURI)

    ' Transfer all the attributes to the new element. Assumes that there is
    ' no default value or inherited attributes in the DTD [defined in an
    ' element declaration or sub declaration or a DTD] - just the ones that
    ' are specifically defined.
    BExXMLShared.AlignElementAttributes(lNEW, iElement)

    ' Transfer all the children to the new element. This does though not
    ' create new xmlnodes references in the new element
    Dim lNode As XmlNode = iElement
    ' AppendChild detaches a node from its current parent first, so each pass moves the current
    ' first child and the loop ends once iElement is empty; the children are moved in order, not
    ' copied.
    While Not lNode.FirstChild Is Nothing
      lNEW.AppendChild(lNode.FirstChild)
    End While

    ' Substitute the new element for the original element. (thereby removing it off under ParentNode
    Dim lBefore As XmlNode = iElement.PreviousSibling
    ' The previous sibling is read before removal; when iElement was the first child it is
    ' Nothing, and InsertAfter with a Nothing reference puts the new element at the front, so the
    ' position is kept either way. iElement must have a parent.
    Dim lParent As XmlNode = iElement.ParentNode
    lParent.RemoveChild(iElement)
    lParent.InsertAfter(lNEW, lBefore)

    Return lNEW

  End Function

  ''' <summary>
  ''' Removes from the front until none are left; the removed nodes are detached but still belong to
  ''' the same document.
  ''' </summary>
  Public Shared Sub removeAllChildren(ByVal iNode As XmlNode)
    While iNode.HasChildNodes
      iNode.RemoveChild(iNode.FirstChild)
    End While
  End Sub

  ''' <summary>
  ''' ImportNode makes the copy in iNode's document, so iNewChild may come from any document; the
  ''' return value is that copy.
  ''' </summary>
  Public Shared Function importAsFirstChild(ByVal iNode As XmlElement, _
                                            ByRef iNewChild As XmlNode) As XmlNode
    ' The deep copy becomes the first child of iNode (with no children, its only one).
    ' iNewChild itself stays where it is.
    Return iNode.InsertBefore(iNode.OwnerDocument.ImportNode(iNewChild, True), iNode.FirstChild)
  End Function

  ' Replace node with a new node with nodeTypeText with the provided text
  ' and returns it
  Public Shared Function replaceWithTextNode(ByVal iNode As XmlNode, ByVal iTextString As String) As XmlNode
    ' Same swap as renameElement: the text node takes iNode's place, going in front if iNode had
    ' no previous sibling. iNode must have a parent.
    Dim lNewNode As XmlNode = iNode.OwnerDocument.CreateTextNode(iTextString)
    Dim lBefore As XmlNode = iNode.PreviousSibling
    Dim lParent As XmlNode = iNode.ParentNode
    lParent.RemoveChild(iNode)
    lParent.InsertAfter(lNewNode, lBefore)
    Return lNewNode
  End Function

  Public Shared Function ParseBoolVal(ByVal iNode As XmlNode, _
                                      ByVal iXPath As String, _
                                      ByVal iNSMgr As XmlNamespaceManager, _
                                      ByVal iDefault As Boolean) As Boolean
    Try
      Return Boolean.Parse(iNode.SelectSingleNode(iXPath, iNSMgr).Value)
    Catch e As Exception
      Return iDefault
    End Try
  End Function

  ''' <summary>
  ''' Same fallbacks as ParseBoolVal; Integer.Parse also rejects overflow, so "2147483648" gives
  ''' iDefault, and parsing follows the current culture.
  ''' </summary>
  Public Shared Function ParseIntVal(ByVal iNode As XmlNode, _
                                     ByVal iXPath As String, _
                                     ByVal iNSMgr As XmlNamespaceManager, _
                                     ByVal iDefault As Integer) As Integer
    Try
      Return Integer.Parse(iNode.SelectSingleNode(iXPath, iNSMgr).Value)
    Catch e As Exception
      Return iDefault
    End Try
  End Function

  ''' <summary>
  ''' Only a missing node or an exception gives iDefault; a selected element returns its Value,
  ''' which is Nothing, not its text.
  ''' </summary>
  Public Shared Function ParseStringVal(ByVal iNode As XmlNode, _
                                        ByVal iXPath As String, _
                                        ByVal iNSMgr As XmlNamespaceManager, _
                                        ByVal iDefault As String) As String
    Try
      Dim lNode As XmlNode = iNode.SelectSingleNode(iXPath, iNSMgr)
      If lNode Is Nothing Then
        Return iDefault
      Else
        Return lNode.Value
      End If
    Catch e As Exception
      Return iDefault
    End Try
  End Function

  ''' <summary>
  ''' A non-element iNode fails the cast and a Nothing iNode fails HasAttribute; both land in the
  ''' Catch. An absent attribute, or one that is not "True"/"False" (an empty one included), gives
  ''' iDefault.
  ''' </summary>
  Public Shared Function ParseAttrBoolVal(ByVal iNode As XmlNode, _
                                       ByVal iAttrName As String, _
                                       ByVal iDefault As Boolean) As Boolean
    Try
      If CType(iNode, XmlElement).HasAttribute(iAttrName) Then
        Return Boolean.Parse(CType(iNode, XmlElement).GetAttribute(iAttrName))
      Else
        Return iDefault
      End If
    Catch e As Exception
      Return iDefault
    End Try
  End Function

  ''' <summary>
  ''' Works like ParseAttrBoolVal but with Integer.Parse, so "", "1.5" or an out-of-range number
  ''' give iDefault.
  ''' </summary>
  Public Shared Function ParseAttrIntVal(ByVal iNode As XmlNode, _
                                         ByVal iAttrName As String, _
                                         ByVal iDefault As Integer) As Integer
    Try
      If CType(iNode, XmlElement).HasAttribute(iAttrName) Then
        Return Integer.Parse(CType(iNode, XmlElement).GetAttribute(iAttrName))
      Else
        Return iDefault
      End If
    Catch e As Exception
      Return iDefault
    End Try
  End Function

  ''' <summary>
  ''' Tells an absent attribute (iDefault) apart from a present empty one, which returns "".
  ''' </summary>
  Public Shared Function ParseAttrStringVal(ByVal iNode As XmlNode, _
                                            ByVal iAttrName As String, _
                                            ByVal iDefault As String) As String
    Try
      If CType(iNode, XmlElement).HasAttribute(iAttrName) Then
        Return CType(iNode, XmlElement).GetAttribute(iAttrName)
      Else
        Return iDefault
      End If
    Catch e As Exception
      Return iDefault
    End Try
  End Function


  ' Removed all comments beneath the root node of specified node
  Public Shared Sub StripComments(ByVal iNode As XmlNode)
    ' Works from the owner document, so comments anywhere in the document are removed, not only
    ' those under iNode; StripCommentsBelow limits it to iNode's subtree.
    StripCommentsOnChildren(iNode.OwnerDocument)
  End Sub

  Public Shared Sub StripCommentsBelow(ByVal iNode As XmlNode)
    StripCommentsOnChildren(iNode)
  End Sub

  ''' <summary>
  ''' Comments are gathered during the For Each and removed only afterwards, because removing
  ''' children while enumerating ChildNodes would disturb the enumeration. Every other child is
  ''' walked first, so deeper comments are removed during the recursion before this level's; each
  ''' call keeps its own stack.
  ''' </summary>
  Private Shared Sub StripCommentsOnChildren(ByVal iNode As XmlNode)
    'Collect Comments
    If Not iNode.ChildNodes Is Nothing Then
      Dim lToDelete As Stack
      Dim lNode As XmlNode
      For Each lNode In iNode.ChildNodes
        If TypeOf lNode Is XmlComment Then
          ' The stack is created only on the first comment, so levels without comments allocate
          ' nothing.
          If lToDelete Is Nothing Then lToDelete = New Stack()
          lToDelete.Push(lNode)
        Else
          StripCommentsOnChildren(lNode)
        End If
      Next
      'Delete Comments
      If Not lToDelete Is Nothing Then
        While lToDelete.Count > 0
          lNode = CType(lToDelete.Pop, XmlNode)
          lNode.ParentNode.RemoveChild(lNode)
        End While
      End If
    Else
      'nodehas no children terminate recursion
    End If
  End Sub

  ''' <summary>
  ''' Serializes the node and its subtree with two-space indentation; Flush pushes buffered output
  ''' into the StringWriter before it is read.
  ''' </summary>
  Public Shared Function IndentString(ByVal iNode As XmlNode) As String
    Dim lStringWriter As New System.IO.StringWriter
    Dim lXMLWriter As New XmlTextWriter(lStringWriter)
    lXMLWriter.Formatting = Formatting.Indented
    lXMLWriter.Indentation = 2
    iNode.WriteTo(lXMLWriter)
    lXMLWriter.Flush()
    Return lStringWriter.ToString
  End Function


#Region " get VALUEORDBNULL Methods "
  ' just a wrapper for DBNull.value messages .. fine with me :)

  'Will assign iPrefix to all nodes with namespace = iNSURI
  Public Shared Sub ForcePrefix(ByVal iNode As XmlNode, ByVal iPrefix As String, ByVal iNSURI As String)
    ' A document passes through to its children. An element gets iPrefix when its namespace equals
    ' iNSURI and is then descended into. Any other node type ends that branch. Attributes keep
    ' their prefixes since they are not in ChildNodes. Changing Prefix renames the element but
    ' keeps its namespace.
    Select Case iNode.NodeType
      Case XmlNodeType.Element
        If iNode.NamespaceURI = iNSURI Then
          iNode.Prefix = iPrefix
        End If
      Case XmlNodeType.Document
      Case Else
        Return
    End Select
    Dim lChildNode As XmlNode
    For Each lChildNode In iNode.ChildNodes
      ForcePrefix(lChildNode, iPrefix, iNSURI)
    Next
  End Sub

  ''' <summary>
  ''' Each key is replaced literally wherever it appears, in the Hashtable's unspecified key order,
  ''' so keys that contain one another can clash. The private overload then folds bracketed
  ''' arithmetic in place through its ByRef argument; its Boolean result is not used. With key "%i%"
  ''' = "2", "row[%i%+1]" becomes "row[2+1]" and then "row[3]".
  ''' </summary>
  Public Shared Function EvalXPATH(ByVal iXPath As String, ByVal iArgs As Hashtable) As String
    Dim lKey As String
    If Not iArgs Is Nothing Then
      For Each lKey In iArgs.Keys
        Dim lString As String = CType(iArgs.Item(lKey), String)
        iXPath = iXPath.Replace(lKey, lString)
      Next
    End If
    EvalXPATH(iXPath)
    Return iXPath
  End Function

  Private Shared Function EvalXPATH(ByRef iSTr As String) As Boolean

    Dim lPattern As String = "\[([0-9\(\) +/*-]+)\]"
    Dim lRegEx As New Regex(lPattern)
    Dim lMatch As Match = lRegEx.Match(iSTr)

    While lMatch.Success ' there IS an squarebracket match get the string inside
      Dim lStr As String = lMatch.Groups.Item(1).Value

      ' squarebracketmatching strips off the first and last char in iSTr
      ' "[[..]]" -> "[..]" leaving the outer squarebrackets

      lStr = lStr.Replace(" ", "") ' not consequent elimination of spaces
      ' The first character is skipped so a lone sign is not taken as an operation: "[-5]" and
      ' "[7]" stay unchanged.
      If lStr.Substring(1).IndexOfAny(New Char() {"+", "-", "*", "/"}) <> -1 Then
        Dim lFlag As Boolean = True
        ' The passes repeat in a fixed order (products, then sums, then unwrapping "(n)") until a
        ' whole round changes nothing. "(2+3)*4" goes to "(5)*4" in the sum pass and to "5*4" in
        ' the unwrap of round one, then to "20" in round two, and round three ends the loop.
        While lFlag
          lFlag = False
          lFlag = lFlag Or EvalOpMul(lStr)
          lFlag = lFlag Or EvalOpAddSafe(lStr)
          lFlag = lFlag Or EvalBra(lStr)
        End While
      Else
        ' nothing to be done if there are no math operators
        ' note that [(23)] cannot occur because the brackets have been removed by before
      End If
      ' Group 0 starts at "[" and spans both brackets, so lLeft keeps the text up to and including
      ' "[" and lRight keeps "]" and everything after. The next search starts one past this "[",
      ' so the rewritten bracket is not matched again.
      Dim lLeft As String = iSTr.Substring(0, lMatch.Groups(0).Index + 1) ' including "["
      Dim lRight As String = iSTr.Substring(lMatch.Groups(0).Index + lMatch.Groups(0).Length - 1) ' including "]"
      iSTr = lLeft + lStr + lRight

      ' get the next match
      lMatch = lRegEx.Match(iSTr, lMatch.Groups(0).Index + 1)
    End While
  End Function

  ''' <summary>
  ''' Folds each number pair joined by * or / and restarts from the start of the rewritten string,
  ''' so chains go left to right: "8/2*3" becomes "4*3" and then "12". A digit run beyond Integer
  ''' range makes Integer.Parse throw OverflowException out of EvalXPATH.
  ''' </summary>
  Private Shared Function EvalOpMul(ByRef iStr As String) As Boolean
    Dim lResult As Boolean = False
    ' A "-" in front of the product stays where it is. In "5-2*3" the match is "2*3", which
    ' writes "6" and leaves "5-6"; the add pass then turns that into "-1". A left operand that
    ' follows "*" or "/" waits for the product before it. "\" truncates toward zero, and a zero
    ' divisor throws DivideByZeroException out of EvalXPATH.
    Dim lPattern As String = "(?<![*/\d])(\d+)([*/])(\d+)"
    Dim lRegEx As New Regex(lPattern)
    Dim lMatch As Match

    lMatch = lRegEx.Match(iStr)
    While lMatch.Success
      Dim lNumber As Integer = Integer.Parse(lMatch.Groups(1).Value)
      Dim lOp As String = lMatch.Groups(2).Value
      Dim lNumber2 As Integer = Integer.Parse(lMatch.Groups(3).Value)

      Dim lValue As Integer
      Select Case lOp
        Case "/"
          lValue = lNumber \ lNumber2
        Case "*"
          lValue = lNumber * lNumber2
        Case Else
          ' should not happen, all cases are caught during validation
      End Select

      Dim lBefore As String = iStr.Substring(0, lMatch.Groups(0).Index)
      Dim lAfter As String = iStr.Substring(lMatch.Groups(0).Index + lMatch.Groups(0).Length)

      iStr = lBefore & lValue.ToString & lAfter

      lMatch = lRegEx.Match(iStr)
      lResult = True
    End While
    Return lResult
  End Function


  ''' <summary>
  ''' Runs two passes. The first folds unsigned sums; the second folds sums whose left number
  ''' carries a leading minus sign, which the first pass skips. Trace "2-3+4": the first pass folds
  ''' "2-3" to "-1+4", then skips "1+4" because a "-" precedes it; the second pass reads "-1+4" as
  ''' -1 plus 4 and leaves "3".
  ''' </summary>
  Private Shared Function EvalOpAddSafe(ByRef iStr As String) As Boolean
    Dim lResult As Boolean = False
    Dim lPattern As String
    Dim lRegEx As Regex
    Dim lMatch As Match

    ' (123)+(345) replace by expression
    lPattern = "(\d+)([+-])(\d+)"

    lRegEx = New Regex(lPattern)
    lMatch = lRegEx.Match(iStr)
    ' After a fold the search resumes where the match began, so the result joins the next operand:
    ' "1+2+3" gives "3+3" and then "6".
    While lMatch.Success
      Dim lNumber As Integer = Integer.Parse(lMatch.Groups(1).Value)
      Dim lOp As String = lMatch.Groups(2).Value
      Dim lNumber2 As Integer = Integer.Parse(lMatch.Groups(3).Value)
      Dim lBefore As String = iStr.Substring(0, lMatch.Groups(0).Index)
      Dim lAfter As String = iStr.Substring(lMatch.Groups(0).Index + lMatch.Length)

      ' A sum is skipped when * or / touches it, to keep precedence. In "(2)*3+4" the "3+4" is
      ' left alone until the product is formed. A "-" before the left operand is either a sign,
      ' which the second pattern handles, or an operator whose left side is taken first.
      If Not lBefore.EndsWith("-") AndAlso _
         Not lBefore.EndsWith("*") AndAlso _
         Not lBefore.EndsWith("/") AndAlso _
         Not lAfter.StartsWith("*") AndAlso _
         Not lAfter.StartsWith("/") Then
        ' this pattern match (1)-(2) (2)+(38) (4)+(5)*(6)

        ' these should not be matched + a-1  OP *(-1)/(3)
        Dim lValue As Integer
        Select Case lOp
          Case "-"
            lValue = lNumber - lNumber2
          Case "+"
            lValue = lNumber + lNumber2
          Case Else
            ' should not happen, all cases are caught during validation
        End Select

        iStr = lBefore & lValue.ToString & lAfter
        lResult = True
        lMatch = lRegEx.Match(iStr, lMatch.Index)

      Else
        ' The search goes on from the operator, past the left number.
        lMatch = lRegEx.Match(iStr, lMatch.Groups(2).Index)
      End If
    End While

    ' should remove -(-13)-(-14+15) but avoid -(-13)*(28-(-14+15)/(2-1)
    ' A "-" after a number or ")" is an operator, not a sign.
    lPattern = "(?<![\d)])-(\d+)([+-])(\d+)"
    ' The lookbehind lets the "-" match anywhere except after a digit or ")". In "-2-3" the first
    ' pass skips "2-3" and this pass gives "-5".
    lRegEx = New Regex(lPattern)
    lMatch = lRegEx.Match(iStr)
    While lMatch.Success
      ' The pattern consumed the sign, so the first number is negated here.
      Dim lNumber As Integer = -Integer.Parse(lMatch.Groups(1).Value)
      Dim lOp As String = lMatch.Groups(2).Value
      Dim lNumber2 As Integer = Integer.Parse(lMatch.Groups(3).Value)
      Dim lBefore As String = iStr.Substring(0, lMatch.Groups(0).Index)
      Dim lAfter As String = iStr.Substring(lMatch.Groups(0).Index + lMatch.Length)

      ' Products still take precedence: a "*" or "/" on either side leaves the signed sum for a
      ' later round.
      If Not lBefore.EndsWith("*") AndAlso _
         Not lBefore.EndsWith("/") AndAlso _
         Not lAfter.StartsWith("*") AndAlso _
         Not lAfter.StartsWith("/") Then
        '            (28-14)-(-14+15)-(-1)*(4)-(5)+(26)

        Dim lValue As Integer
        Select Case lOp
          Case "-"
            lValue = lNumber - lNumber2
          Case "+"
            lValue = lNumber + lNumber2
          Case Else
            ' should not happen, all cases are caught during validation
        End Select

        iStr = lBefore & lValue.ToString & lAfter
        lResult = True
        ' Resuming one past the match start means a new leading "-" is not reread in this call. So
        ' "-2-3-4" becomes "-5-4" here, and becomes "-9" only in the next round of EvalXPATH's
        ' loop.
        lMatch = lRegEx.Match(iStr, lMatch.Index + 1)
      Else
        lMatch = lRegEx.Match(iStr, lMatch.Index + 1)
      End If
    End While
    Return lResult
  End Function

  ''' <summary>
  ''' Drops the parentheses around a bare unsigned number and rescans from the start, so "((7))"
  ''' becomes "(7)" and then "7". "(-3)" is left as is, since "-" is not a digit.
  ''' </summary>
  Private Shared Function EvalBra(ByRef iStr As String) As Boolean
    Dim lResult As Boolean = False
    Dim lPattern As String = "\((\d+)\)"
    Dim lRegEx As New Regex(lPattern)
    Dim lMatch As Match
    lMatch = lRegEx.Match(iStr)
    While lMatch.Success
      Dim lBefore As String = iStr.Substring(0, lMatch.Groups(0).Index)
      Dim lAfter As String = iStr.Substring(lMatch.Groups(1).Index + lMatch.Groups(1).Length + 1) ' to omit  (123)
      iStr = lBefore & lMatch.Groups(1).Value & lAfter
      lResult = True
      lMatch = lRegEx.Match(iStr)
    End While
    Return lResult
  End Function

#End Region

  ''' <summary>
  ''' Selects the first match; a bad XPath is traced and treated as no match, so the path is then
  ''' built by MakeNodeSafe, which throws if BExXPath cannot parse it. For an element target, iValue
  ''' is first loaded as markup. If that works, the element's children are replaced by an imported
  ''' copy of the loaded document's first child, e.g. "&lt;v&gt;1&lt;/v&gt;"; if loading or
  ''' importing throws, as for plain text like "abc", iValue becomes the element's text. Attribute
  ''' and text targets get iValue as Value. Only plain XmlElement instances count as elements, since
  ''' the type is compared exactly.
  ''' </summary>
  Public Shared Sub SetXPATHCreating(ByVal iParentNode As System.Xml.XmlNode, _
                                     ByVal iNSMgr As XmlNamespaceManager, _
                                     ByVal iXPath As String, _
                                     ByVal iValue As String)
    Dim lNode As XmlNode
    Try
      lNode = iParentNode.SelectSingleNode(iXPath, iNSMgr)
    Catch e As Exception
      BExTrace.WriteException("Bad xpath expression: " & iXPath, e)
      lNode = Nothing
    End Try

    If Not lNode Is Nothing Then
      If lNode.GetType Is GetType(XmlElement) Then
        Dim lXMLD As New BExXMLDoc
        Try
          lXMLD.LoadXml(iValue)
          Dim lMigrantNode As XmlNode = lNode.OwnerDocument.ImportNode(lXMLD.FirstChild, True)
          ' Children are removed from the last index down so the indices still to be visited stay
          ' valid.
          For i As Integer = lNode.ChildNodes.Count - 1 To 0 Step -1
            Dim lNOD As XmlNode = lNode.ChildNodes.Item(i)
            lNOD.ParentNode.RemoveChild(lNOD)
          Next
          lNode.AppendChild(lMigrantNode)
        Catch e As Exception
          lNode.InnerText = iValue
        End Try
      Else
        lNode.Value = iValue
      End If
    Else
      ' Nothing matched, so the missing part of the path is created and the new node is filled by
      ' the same markup-or-text rule as above.
      lNode = MakeNodeSafe(iParentNode, iNSMgr, iXPath)
      If lNode.GetType Is GetType(XmlElement) Then
        Dim lXMLD As New BExXMLDoc
        Try
          lXMLD.LoadXml(iValue)
          Dim lMigrantNode As XmlNode = lNode.OwnerDocument.ImportNode(lXMLD.FirstChild, True)
          For i As Integer = lNode.ChildNodes.Count - 1 To 0 Step -1
            Dim lNOD As XmlNode = lNode.ChildNodes.Item(i)
            lNOD.ParentNode.RemoveChild(lNOD)
          Next
          lNode.AppendChild(lMigrantNode)
        Catch e As Exception
          lNode.InnerText = iValue
        End Try
      Else
        lNode.Value = iValue
      End If
    End If
  End Sub

  ' Return true!! if selected node was unequal to iValue
  Public Shared Function SetXPATHCreatingIfDistinct(ByVal iParentNode As System.Xml.XmlNode, _
                                     ByVal iNSMgr As XmlNamespaceManager, _
                                     ByVal iXPath As String, _
                                     ByVal iValue As String) As Boolean
    ' Unlike SetXPATHCreating, iValue is always written as text, never loaded as markup. Returns
    ' False only when an existing node already holds iValue; a write returns True. For example, an
    ' attribute that is already "5" with iValue "5" returns False and changes nothing.
    Dim lNode As XmlNode
    Try
      lNode = iParentNode.SelectSingleNode(iXPath, iNSMgr)
    Catch e As Exception
      BExTrace.WriteException("Bad xpath expression: " & iXPath, e)
      lNode = Nothing
    End Try

    If Not lNode Is Nothing Then
      If lNode.GetType Is GetType(XmlElement) Then
        ' Elements are compared by their text, other nodes by their value.
        If lNode.InnerText = iValue Then Return False
        lNode.InnerText = iValue
      Else
        If lNode.Value = iValue Then
          Return False
        Else
          lNode.Value = iValue
        End If
      End If
    Else
      ' A node created here always counts as a change.
      lNode = MakeNodeSafe(iParentNode, iNSMgr, iXPath)
      If lNode.GetType Is GetType(XmlElement) Then
        lNode.InnerText = iValue
      Else
        lNode.Value = iValue
      End If
    End If
    Return True
  End Function

  Public Shared Function SetXPATHCreatingElement(ByVal iParentNode As System.Xml.XmlNode, _
                                                 ByVal iNSMgr As XmlNamespaceManager, _
                                                 ByVal iXPath As String) As XmlElement
    Dim lNode As XmlNode
    Try
      lNode = iParentNode.SelectSingleNode(iXPath, iNSMgr)
    Catch e As Exception
      BExTrace.WriteException("Bad xpath expression: " & iXPath, e)
      lNode = Nothing
    End Try
    If Not lNode Is Nothing Then
      If lNode.GetType Is GetType(XmlElement) Then
        Return CType(lNode, XmlElement)
      Else
        BExTrace.WriteLine("$ Selected node is not an Element ", iXPath, iParentNode.OuterXml)
        Return Nothing
      End If
    Else
      lNode = MakeNodeSafe(iParentNode, iNSMgr, iXPath)
      If lNode.GetType Is GetType(XmlElement) Then
        Return CType(lNode, XmlElement)
      Else
        BExTrace.WriteLine("$ Selected node is not an Element ", iXPath, iParentNode.OuterXml)
        Return Nothing
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns InnerText for an element (all descendant text joined), Value for other nodes, and
  ''' DBNull.Value when nothing matches, so a caller can store the result as a database null. Only
  ''' XsltException and XPathException are caught; others propagate. If Trace.Fail returns, lNode is
  ''' still Nothing and DBNull.Value comes back.
  ''' </summary>
  Public Shared Function GetXPATHValueOrDBNULL(ByVal iParentNode As XmlElement, _
                                       ByVal iNSMGR As XmlNamespaceManager, _
                                       ByVal iXPATH As String) As Object
    Dim lNode As XmlNode
    Try
      lNode = iParentNode.SelectSingleNode(iXPATH, iNSMGR)
    Catch e As Xsl.XsltException
      ' this happens if you call singleselect without namespace, this is a programming error
      ' Canot raise assert because command has to fail gracefully 
      BExTrace.WriteExceptionFATAL("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH, e)
      Trace.Fail("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH)
    Catch e As XPath.XPathException
      ' this happens if you call singleselect without namespace, this is a programming error
      ' Canot raise assert because command has to fail gracefully 
      BExTrace.WriteExceptionFATAL("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH, e)
      Trace.Fail("$ Fatal: BAD XSLT/NAMESPACEMANAGER: " & iXPATH)
    End Try
    If Not lNode Is Nothing Then
      If lNode.GetType Is GetType(XmlElement) Then
        Return lNode.InnerText
      Else
        Return lNode.Value
      End If
    Else
      Return DBNull.Value
    End If
  End Function

  ''' <summary>
  ''' Parses iXPath into steps, with empty segments dropped so "/a//b" is "a/b". It then finds the
  ''' longest leading run of steps that already exists under aRoot, creates the rest, and returns
  ''' the node for the last step. A parse failure is traced and rethrown. Every prefix used must
  ''' resolve in iNSMgr.
  ''' </summary>
  Public Shared Function MakeNodeSafe(ByVal aRoot As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String) As XmlNode
    'Restricted to namespace resolution, for namespace resolution :
    'Assumed iNSMgr can Resolve all occuring prefix => else an exception is thrown
    Dim lXPath As BExXPath
    Try
      lXPath = New BExXPath(iXPath)
    Catch e As Exception
      BExTrace.WriteExceptionFATAL("$ Bad XPATH : " & iXPath, e)
      Throw e
      'hard exit
    End Try

    ' An XmlDocument has no OwnerDocument, so in that case aRoot itself is the document that
    ' creates new nodes.
    Dim lDocNode As XmlDocument
    ' GET LOWER LEVEL XMLNode on Document/Parent level
    If aRoot.OwnerDocument Is Nothing Then
      lDocNode = CType(aRoot, XmlDocument)
    Else
      lDocNode = aRoot.OwnerDocument
    End If

    ' Probes prefixes of growing length: at lpos the query is steps 0..lpos, evaluated from aRoot.
    ' For "a/b/c" with only "a" present, "a" succeeds (lNode = a, lpos 1) and "a/b" fails (lpos
    ' 2), so the loop stops and creation starts at step lpos-1 = 1 under a, adding b and then c.
    ' If all three exist, lpos reaches 3 with a match and that match is returned. An empty path
    ' returns aRoot.
    Dim lpos As Integer = 0
    Dim lNode As XmlNode = aRoot
    Dim lSelect As XmlNode = aRoot
    While (Not lSelect Is Nothing) AndAlso (lpos < lXPath.Length)
      lNode = lSelect
      lSelect = aRoot.SelectSingleNode(lXPath.Substring(0, lpos), iNSMgr)
      If Not lSelect Is Nothing Then
        lNode = lSelect
      End If
      lpos = lpos + 1
    End While

    Dim lReturn As XmlNode
    ' lPos now points at the "possible" insert point
    If lpos = lXPath.Length And Not lSelect Is Nothing Then
      lReturn = lSelect
    Else
      If lpos <= lXPath.Length Then
        ' create Nodes from here on
        lpos = lpos - 1
        While lpos < lXPath.Length
          Dim lxpn As BExXPath.BExXPNode = lXPath(lpos)
          ' A counted step such as "item[3]" counts the current node's children that match its
          ' name and predicate, appends new elements until there are three, then continues from
          ' the last one added. With one "item" present, two are appended.
          If lxpn.IsCollection Then
            Dim lElem As XmlElement
            Dim lValue As Integer = lNode.SelectNodes(lxpn.ElementQuery, iNSMgr).Count
            While lValue < lxpn.CollectionCount
              ' The element's namespace is whatever iNSMgr maps its prefix to; a step without a
              ' prefix takes iNSMgr's default namespace, normally empty. Attributes from the
              ' step's predicate are set on each new element.
              lElem = lDocNode.CreateElement(lxpn.PrefixDP & lxpn.LocalName, iNSMgr.LookupNamespace(iNSMgr.NameTable.Get(lxpn.Prefix)))
              SetAttributes(lElem, lxpn.AttribString)
              lNode.AppendChild(lElem)
              lValue = lValue + 1
            End While
            lNode = lElem
          Else
            ' An attribute step adds an empty attribute named by the step to the current element
            ' and returns it so the caller can set its value; it is expected as the last step.
            If lxpn.IsAttribute Then
              Dim lAttr As XmlAttribute = lDocNode.CreateAttribute(lxpn.Element)
              CType(lNode, System.Xml.XmlElement).SetAttributeNode(lAttr)
              lNode = lAttr
            Else
              iNSMgr.NameTable.Add("bi")
              Dim lElem As XmlElement = lDocNode.CreateElement(lxpn.PrefixDP & lxpn.LocalName, iNSMgr.LookupNamespace(iNSMgr.NameTable.Get(lxpn.Prefix)))
              SetAttributes(lElem, lxpn.AttribString)
              lNode.AppendChild(lElem)
              lNode = lElem
            End If
          End If
          lpos = lpos + 1
        End While
      End If
      lReturn = lNode
    End If
    Return lReturn
  End Function

  Private Shared Sub SetAttributes(ByVal iEl As XmlElement, ByVal iAttributes As String)
    If Not iAttributes = String.Empty Then
      Dim lMatch As Match = sRegEx.Match(iAttributes)
      While lMatch.Success
        iEl.SetAttribute(lMatch.Groups.Item(1).Value, lMatch.Groups.Item(2).Value)
        lMatch = sRegEx.Match(iAttributes, lMatch.Index + 1)
      End While
    End If
  End Sub

  ''' <summary>
  ''' Re-selects after each removal until nothing matches, so matches that only appear once earlier
  ''' ones are gone are removed too: a path like "row[1]" removes every row, one at a time.
  ''' </summary>
  Public Shared Sub RemoveXPathNodes(ByVal iNode As XmlNode, ByVal iNSMgr As XmlNamespaceManager, ByVal iXPath As String)
    Dim lNode As XmlNode
    Do
      lNode = iNode.SelectSingleNode(iXPath, iNSMgr)
      If Not lNode Is Nothing Then
        lNode.ParentNode.RemoveChild(lNode)
      Else
        Exit Do
      End If
    Loop
  End Sub

  ''' <summary>
  ''' Unwraps iNode: taking the first child each time moves the children in front of iNode in their
  ''' original order, and then iNode is removed. For &lt;p&gt;a&lt;b/&gt;&lt;/p&gt;, the parent ends
  ''' up holding "a" and &lt;b/&gt; where &lt;p&gt; was.
  ''' </summary>
  Public Shared Sub StripNode(ByVal iNode As XmlNode)
    While Not iNode.FirstChild Is Nothing
      Dim lNOD As XmlNode = iNode.FirstChild
      iNode.ParentNode.InsertBefore(lNOD, iNode)
    End While
    iNode.ParentNode.RemoveChild(iNode)
  End Sub

  ''' <summary>
  ''' Copies attribute names and values as strings, so the source may belong to another document;
  ''' target attributes the source lacks are removed first.
  ''' </summary>
  Public Shared Sub AlignElementAttributes(ByVal iELTarget As XmlElement, ByVal iELSource As XmlElement)
    ' this will still fail on the validity of the attribute against the DTD if there is one
    ' This is also because default and inherited attributes are is supposed to be defined in 
    ' the element declaration of DTD.
    iELTarget.RemoveAllAttributes()
    Dim lattNOD As XmlAttribute
    For Each lattNOD In iELSource.Attributes
      iELTarget.SetAttribute(lattNOD.Name, lattNOD.Value)
    Next
  End Sub


  ''' <summary>
  ''' All target children are removed, then deep copies of only the source's element children are
  ''' imported and appended. Text, comments and other node kinds are not carried over, and the
  ''' source is not changed.
  ''' </summary>
  Public Shared Sub AlignChildren(ByVal iELTarget As XmlElement, ByVal iELSource As XmlElement)
    While iELTarget.ChildNodes.Count > 0
      iELTarget.RemoveChild(iELTarget.FirstChild)
    End While
    Dim lNOD As XmlNode
    For Each lNOD In iELSource.ChildNodes
      If TypeOf (lNOD) Is XmlElement Then
        Dim lMigrantNode As XmlNode = iELTarget.OwnerDocument.ImportNode(lNOD, True)
        iELTarget.AppendChild(lMigrantNode)
      End If
    Next
  End Sub

  ' assumes that  iNode and iNewNode are not of type document
  ' when there is not "PreviousSibling assume document or at least first element
  Public Shared Function replaceNode(ByVal iNode As XmlNode, ByVal iNewNode As XmlNode) As XmlNode
    ' A node from another document is imported as a deep copy, so the returned node may differ
    ' from the argument; callers should continue with the return value.
    If iNode.OwnerDocument Is iNewNode.OwnerDocument Then
    Else
      iNewNode = iNode.OwnerDocument.ImportNode(iNewNode, True)
    End If
    ' As in renameElement, a Nothing previous sibling makes InsertAfter place the new node first.
    Dim lPriorSibling As XmlNode = iNode.PreviousSibling
    Dim lParent As XmlNode = iNode.ParentNode
    lParent.RemoveChild(iNode)
    lParent.InsertAfter(iNewNode, lPriorSibling)
    Return iNewNode
  End Function

#End Region

  ''' <summary>
  ''' Builds a relative path from iXMLRoot down to iXMLTarget in which every step carries its
  ''' 1-based position among like-named siblings. For the second &lt;row&gt; inside &lt;table&gt;
  ''' directly under iXMLRoot, the result is "table[1]/row[2]". iXMLRoot must be an ancestor of
  ''' iXMLTarget or Nothing; with Nothing the path starts below the document, e.g.
  ''' "root[1]/table[1]/row[2]".
  ''' </summary>
  Public Shared Function ConstructXPATH(ByVal iXMLTarget As XmlNode, ByVal iXMLRoot As XmlNode) As String
    Dim lreturn As String = ConstructCPath(iXMLRoot, iXMLTarget, String.Empty)
    If BExTrace.TrcApp.TraceVerbose Then
    End If
    Return lreturn
  End Function

  ''' <summary>
  ''' Walks up from iDescendant by ParentNode; an attribute has no parent node, so it only counts as
  ''' below itself.
  ''' </summary>
  Public Shared Function isParentOrSelfOf(ByVal iRoot As XmlNode, ByVal iDescendant As XmlNode) As Boolean
    System.Diagnostics.Trace.Assert(Not iRoot Is Nothing AndAlso Not iDescendant Is Nothing)
    If iRoot Is iDescendant Then Return True
    If iDescendant.ParentNode Is Nothing Then Return False
    Return isParentOrSelfOf(iRoot, iDescendant.ParentNode)
  End Function

  ''' <summary>
  ''' The position counts earlier element siblings with the same local name and namespace, while the
  ''' step text uses the qualified Name, so prefixes appear as written.
  ''' </summary>
  Private Shared Function ConstructSingleLevelXPath(ByVal lcurr As XmlNode) As String
    Dim lCounter As Integer = 1
    For Each lnod As XmlNode In lcurr.ParentNode.ChildNodes
      If TypeOf lnod Is XmlElement Then
        Dim lEL As XmlElement = CType(lnod, XmlElement)
        If lEL Is lcurr Then
          Return lEL.Name & "[" & lCounter.ToString & "]"
        End If
        If lEL.LocalName = lcurr.LocalName AndAlso _
           lEL.NamespaceURI = lcurr.NamespaceURI Then
          lCounter += 1
        Else
          ' nothing to do
        End If
      Else
        'nothing to do
      End If
    Next
  End Function

  ''' <summary>
  ''' Recurses upward, prepending one step per level, until the parent is iXMLRoot. With iXMLRoot
  ''' Nothing the climb ends at the top: a document adds no step, and a detached top adds its bare
  ''' name without a position.
  ''' </summary>
  Private Shared Function ConstructCPath(ByVal iXMLRoot As XmlNode, ByVal iXMLTarget As XmlNode, ByVal iXPATHBelow As String) As String
    Dim current As XmlNode = iXMLTarget
    Dim parentx As XmlNode = iXMLTarget.ParentNode

    If parentx Is iXMLRoot Then
      If parentx Is Nothing Then
        ' happens only it current is document node
        If iXMLTarget.NodeType = XmlNodeType.Document Then
          Return iXPATHBelow
        Else
          'very serious error can throw XMLException now
          If iXPATHBelow = String.Empty Then
            Return current.Name
          Else
            Return current.Name & "/" & iXPATHBelow
          End If
        End If
      Else
        ' parentx is either document oder further down
        If iXPATHBelow = String.Empty Then
          Return ConstructSingleLevelXPath(current)
        Else
          Return ConstructSingleLevelXPath(current) & "/" & iXPATHBelow
        End If
      End If

    Else
      ' parentx is lower
      If iXPATHBelow = String.Empty Then
        Return ConstructCPath(iXMLRoot, current.ParentNode, ConstructSingleLevelXPath(current))
      Else
        Return ConstructCPath(iXMLRoot, current.ParentNode, ConstructSingleLevelXPath(current) & "/" & iXPATHBelow)
      End If

    End If

  End Function

  Public Shared Function isDetachedNode(ByVal iNode As XmlNode) As Boolean
    Return Not isDocumentNode(iNode)
  End Function

  ''' <summary>
  ''' True when walking the parents reaches an XmlDocument. A created but never inserted node, a
  ''' node in a removed subtree, and any attribute (whose ParentNode is Nothing) all count as
  ''' detached.
  ''' </summary>
  Public Shared Function isDocumentNode(ByVal iNode As XmlNode) As Boolean
    If iNode.NodeType = XmlNodeType.Document Then
      Return True
    ElseIf iNode.ParentNode Is Nothing Then
      Return False
    Else
      Return isDocumentNode(iNode.ParentNode)
    End If
  End Function

  ''' <summary>
  ''' Two nodes match only if they share both owner document and topmost ancestor. Nodes inserted in
  ''' one document share the document itself, attributes excepted, while separate detached fragments
  ''' of that document do not.
  ''' </summary>
  Public Shared Function isSameSubtreeNodes(ByVal iNodeA As XmlNode, ByVal iNodeB As XmlNode) As Boolean
    System.Diagnostics.Trace.Assert(Not iNodeA Is Nothing AndAlso Not iNodeB Is Nothing)
    Return getDocumentNode(iNodeA) Is getDocumentNode(iNodeB) AndAlso getSubTreeRootNode(iNodeA) Is getSubTreeRootNode(iNodeB)
  End Function

  ''' <summary>
  ''' An XmlDocument's OwnerDocument is Nothing, so the document itself is returned in that case.
  ''' </summary>
  Public Shared Function getDocumentNode(ByVal iNode As XmlNode) As XmlDocument
    If iNode.NodeType = XmlNodeType.Document Then
      Return CType(iNode, XmlDocument)
    Else
      Return iNode.OwnerDocument
    End If
  End Function

  Public Shared Function isDistinctSubtreeNodes(ByVal iNodeA As XmlNode, ByVal iNodeB As XmlNode) As Boolean
    Return Not isSameSubtreeNodes(iNodeA, iNodeB)
  End Function

  ''' <summary>
  ''' Climbs to the node that has no parent: the XmlDocument for inserted nodes, the fragment top
  ''' for detached ones, and the attribute itself for an attribute.
  ''' </summary>
  Public Shared Function getSubTreeRootNode(ByVal iXMLNode As XmlNode) As XmlNode
    If iXMLNode.ParentNode Is Nothing Then
      Return iXMLNode
    Else
      Return getSubTreeRootNode(iXMLNode.ParentNode)
    End If
  End Function

  ' Copies the next lower level of children of an external node and adds the to the 
  ' children of iParentElement
  Public Shared Sub CopyExternalNodeAndAddBelow(ByRef iParentElement As XmlElement, ByRef iToCopyXmlElement As XmlElement, Optional ByVal iKeepPrefix As Boolean = True, Optional ByVal iKeepNamespace As Boolean = True, Optional ByVal iPrefixesAndNamespacesAffectAtttributes As Boolean = False)

    ' Rebuilds iToCopyXmlElement under iParentElement in iParentElement's document, then recurses
    ' into its element children with the new copy as parent. The whole element subtree is rebuilt,
    ' and each level takes its reference prefix and namespace from its new parent. Each copy gets
    ' its text children before any element children, so mixed content "a<b/>c" becomes "ac<b/>".
    ' Comments, CDATA and whitespace nodes are not copied.
    Dim lNewXmlElement As XmlElement = CloneXmlElementFromReference(iParentElement, iToCopyXmlElement, iKeepPrefix, iKeepNamespace, iPrefixesAndNamespacesAffectAtttributes)
    iParentElement.AppendChild(lNewXmlElement)
    If iToCopyXmlElement.HasChildNodes Then
      Dim lNode As XmlNode
      For Each lNode In iToCopyXmlElement.ChildNodes
        If TypeOf lNode Is XmlElement Then
          Dim lEL As XmlElement = CType(lNode, XmlElement)
          CopyExternalNodeAndAddBelow(lNewXmlElement, lEL, iKeepPrefix, iKeepNamespace, iPrefixesAndNamespacesAffectAtttributes)
        End If
      Next
    End If
  End Sub

  ''' <summary>
  ''' The flags choose where prefix and namespace come from: a kept one comes from the source
  ''' element, otherwise from the reference element. Copying &lt;x:item&gt; in "urn:a" under
  ''' &lt;bi:list&gt; in "urn:b" gives bi:item in urn:b with both flags False, and x:item in urn:b
  ''' with only iKeepPrefix True.
  ''' </summary>
  Private Shared Function CloneXmlElementFromReference(ByRef iReferenceNamespaceXmlelement As XmlElement, ByRef iToCloneXmlElement As XmlElement, Optional ByVal iKeepPrefix As Boolean = True, Optional iKeepNamespace As Boolean = True, Optional iPrefixesAndNamespacesAffectAttributes As Boolean = False) As XmlElement
    'Create Element
    ' Depending on the call 
    Dim lNewXmlElement As XmlElement
    If iKeepPrefix Then
      If iKeepNamespace Then
        lNewXmlElement = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iToCloneXmlElement.Prefix, iToCloneXmlElement.LocalName, iToCloneXmlElement.NamespaceURI)
      Else
        lNewXmlElement = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iToCloneXmlElement.Prefix, iToCloneXmlElement.LocalName, iReferenceNamespaceXmlelement.NamespaceURI)
      End If
    Else
      If iKeepNamespace Then
        lNewXmlElement = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iReferenceNamespaceXmlelement.Prefix, iToCloneXmlElement.LocalName, iToCloneXmlElement.NamespaceURI)
      Else
        lNewXmlElement = iReferenceNamespaceXmlelement.OwnerDocument.CreateElement(iReferenceNamespaceXmlelement.Prefix, iToCloneXmlElement.LocalName, iReferenceNamespaceXmlelement.NamespaceURI)
      End If
    End If


    'Copy Attributes
    Dim lToCloneXmlAttribute As XmlAttribute
    Dim lNewXmlAttribute As XmlAttribute
    For Each lToCloneXmlAttribute In iToCloneXmlElement.Attributes
      ' Namespace declarations are not copied; the writer declares the copies' namespaces.
      If lToCloneXmlAttribute.NamespaceURI = "http://www.w3.org/2000/xmlns/" Then Continue For
      lNewXmlAttribute = CloneXmlAttributeFromReference(iReferenceNamespaceXmlelement, lToCloneXmlAttribute, iKeepPrefix, iKeepNamespace, iPrefixesAndNamespacesAffectAttributes)
      ' Only local name, namespace URI and value reach the new element; the prefix of the cloned
      ' attribute is not passed on.
      lNewXmlElement.SetAttribute(lNewXmlAttribute.LocalName, lNewXmlAttribute.NamespaceURI, lNewXmlAttribute.Value)
    Next

    ' Copy Text Nodes ???? does not handle xml namespaces anyway
    Dim lToCloneXmlText As XmlText
    Dim lNewXmlText As XmlText
    Dim lChildNode As XmlNode
    ' Only XmlText children are copied here; element children are added afterwards by
    ' CopyExternalNodeAndAddBelow.
    For Each lChildNode In iToCloneXmlElement.ChildNodes
      If TypeOf lChildNode Is XmlText Then
        lToCloneXmlText = CType(lChildNode, XmlText)
        lNewXmlText = CloneXmlTextFromReference(iReferenceNamespaceXmlelement, lToCloneXmlText)
        lNewXmlElement.AppendChild(lNewXmlText)
      Else
      End If
    Next

    Return lNewXmlElement
  End Function

  ''' <summary>
  ''' The reference element supplies only the owner document; the copy holds the same text.
  ''' </summary>
  Private Shared Function CloneXmlTextFromReference(ByRef iReferenceXmlElement As XmlElement, ByRef iToCloneTextNode As XmlText) As XmlText
    Dim lNewXmlText As XmlText = iReferenceXmlElement.OwnerDocument.CreateTextNode(iToCloneTextNode.InnerText)
    Return lNewXmlText
  End Function

  Private Shared Function CloneXmlAttributeFromReference(ByRef iReferenceXmlElement As XmlElement, ByRef iToCloneXmlAttribute As XmlAttribute, Optional ByVal iKeepPrefix As Boolean = True, Optional ByVal iKeepNamespace As Boolean = True, Optional ByVal iPrefixesAndNamespacesAffectAttributes As Boolean = False) As XmlAttribute
    Dim lNewXmlAttribute As XmlAttribute
    ' With iPrefixesAndNamespacesAffectAttributes False, the attribute is made from its qualified
    ' name alone and the keep flags are ignored. Only when it is True do the flags pick prefix and
    ' namespace, as they do for elements.
    If iPrefixesAndNamespacesAffectAttributes Then
      If iKeepPrefix Then
        If iKeepNamespace Then
          lNewXmlAttribute = iReferenceXmlElement.OwnerDocument.CreateAttribute(iToCloneXmlAttribute.Prefix, iToCloneXmlAttribute.LocalName, iToCloneXmlAttribute.NamespaceURI)
        Else
          lNewXmlAttribute = iReferenceXmlElement.OwnerDocument.CreateAttribute(iToCloneXmlAttribute.Prefix, iToCloneXmlAttribute.LocalName, iReferenceXmlElement.NamespaceURI)
        End If
      Else
        If iKeepNamespace Then
          lNewXmlAttribute = iReferenceXmlElement.OwnerDocument.CreateAttribute(iReferenceXmlElement.Prefix, iToCloneXmlAttribute.LocalName, iToCloneXmlAttribute.NamespaceURI)
        Else
          lNewXmlAttribute = iReferenceXmlElement.OwnerDocument.CreateAttribute(iReferenceXmlElement.Prefix, iToCloneXmlAttribute.LocalName, iReferenceXmlElement.NamespaceURI)
        End If
      End If
    Else
      lNewXmlAttribute = iReferenceXmlElement.OwnerDocument.CreateAttribute(iToCloneXmlAttribute.Name)
    End If
    lNewXmlAttribute.Value = iToCloneXmlAttribute.Value
    Return lNewXmlAttribute
  End Function

  ''' <summary>
  ''' Skips text, comments and other leading non-element children; returns Nothing if there is no
  ''' element child or iNode has no children.
  ''' </summary>
  Public Shared Function getFirstElementChildNode(ByVal iNode As XmlNode) As XmlElement
    Dim lNode As XmlNode = iNode.FirstChild
    While Not lNode Is Nothing AndAlso Not lNode.NodeType = XmlNodeType.Element
      lNode = lNode.NextSibling
    End While
    Return CType(lNode, XmlElement)
  End Function

#Region "BExXPATH"

#Region " ABAPXML "
  ''' <summary>
  ''' Reads the text of named child elements, falling back to "" or a given default when a name is
  ''' missing.
  ''' </summary>
  Public Class ABAPXML

    Public Shared Function GetChildValue(ByVal iEL As XmlElement, ByVal iNAME As String) As String

      If iEL Is Nothing Then
        Return ""
      Else
        Dim lEL As XmlElement
        ' The loop variable is typed XmlElement, so every child is cast and element-only content
        ' is expected. The first child whose qualified Name equals iNAME wins, and its InnerText
        ' is returned even if it is empty.
        For Each lEL In iEL.ChildNodes
          If lEL.Name = iNAME Then
            Return lEL.InnerText
          Else
            'next
          End If
        Next
        BExTrace.WriteLine(TraceLevel.Verbose, " Column not found : " & iNAME & "in " & iEL.OuterXml)
        Return ""
      End If
    End Function

    ''' <summary>
    ''' An empty or missing value and an unparsable one both give iDefault; a present "0" returns 0.
    ''' </summary>
    Public Shared Function GetChildValueInt(ByVal iEL As XmlElement, ByVal iName As String, ByVal iDefault As Integer) As Integer
      Dim ltempstr As String = GetChildValue(iEL, iName)
      If ltempstr = String.Empty Then
        Return iDefault
      Else
        Dim ltempint As Integer
        Try
          ltempint = Integer.Parse(ltempstr)
        Catch
          ltempint = iDefault
        End Try
        Return ltempint
      End If
    End Function

    ''' <summary>
    ''' Non-empty text goes to BExTypeConversions.StringToBool with no fallback to iDefault.
    ''' </summary>
    Public Shared Function GetChildValueBool(ByVal iEL As XmlElement, ByVal iName As String, ByVal iDefault As Boolean) As Boolean
      Dim ltempstr As String = GetChildValue(iEL, iName)
      ' Missing or empty values give iDefault.
      If ltempstr = String.Empty Then Return iDefault
      Return BExTypeConversions.StringToBool(ltempstr)
    End Function

  End Class
#End Region

  ''' <summary>
  ''' Holds a slash-separated path as a list of BExXPNode steps and rebuilds it in full, expanded or
  ''' compact form.
  ''' </summary>
  Public Class BExXPath

    Private mStrValue As String
    Private mList As ArrayList

    Public Sub New(ByVal istr As String)
      ' Splits on every "/" and drops empty fields, so leading, trailing and doubled slashes
      ' disappear: "/a//b/" has two steps.
      Dim lfields() As String = istr.Split(New Char() {"/"c})
      mList = New ArrayList
      For i As Integer = 0 To lfields.Length - 1
        If lfields(i) <> "" Then
          mList.Add(New BExXPNode(lfields(i)))
        Else

        End If
      Next
    End Sub

    Public Property Length() As Integer
      Get
        Return mList.Count
      End Get
      Set(ByVal iValue As Integer)
        ' Truncates the path to iValue steps; RemoveRange throws when iValue is negative or above
        ' the current count.
        mList.RemoveRange(iValue, mList.Count - iValue)
      End Set
    End Property

    Default Public ReadOnly Property Item(ByVal iValue As Integer) As BExXPNode
      Get
        Return CType(mList(iValue), BExXPNode)
      End Get
    End Property

    ''' <summary>
    ''' iEnd is an inclusive index, not a length, and -1 means the last step; for "a/b/c",
    ''' Substring(0, 1) is "a/b". Steps are rejoined with Str, so "@" and predicates come back.
    ''' MakeNodeSafe probes existing prefixes with it.
    ''' </summary>
    Public Function Substring(ByVal iFrom As Integer, Optional ByVal iEnd As Integer = -1) As String
      Dim lReturn As String = ""
      If iEnd = -1 Then iEnd = mList.Count - 1

      For i As Integer = iFrom To iEnd
        If Not i = iFrom Then
          lReturn = lReturn & "/" & CType(mList(i), BExXPNode).Str
        Else
          lReturn &= CType(mList(i), BExXPNode).Str
        End If
      Next
      Return lReturn
    End Function

    Public Function SubstringExpanded(ByVal iFrom As Integer, Optional ByVal iEnd As Integer = -1) As String
      Dim lReturn As String = ""
      If iEnd = -1 Then iEnd = mList.Count - 1
      For i As Integer = iFrom To iEnd
        If Not i = iFrom Then
          lReturn = lReturn & "/" & CType(mList(i), BExXPNode).StrExpanded
        Else
          lReturn &= CType(mList(i), BExXPNode).StrExpanded
        End If
      Next
      Return lReturn
    End Function

    ' Makes sense only for collection element
    Public Function SubstringCompact(ByVal iFrom As Integer, Optional ByVal iEnd As Integer = -1) As String
      ' Every step, the first included, is preceded by "/", so the result is rooted, and
      ' predicates are dropped: "a/item[@id='x'][2]" gives "/a/item[2]".
      If iEnd = -1 Then iEnd = mList.Count - 1
      Dim lReturn As String = ""
      For i As Integer = iFrom To iEnd
        lReturn = lReturn & "/" & CType(mList(i), BExXPNode).StrCompact
      Next
      Return lReturn
    End Function

    ' 1 XPNODEs
    ' Compare of parameter string with XMLNode equivalent
    Public Class BExXPNode
      ''' <summary>
      ''' Element and attribute names used by StrExpanded and StrExpandedElement to express a step
      ''' as a param element keyed by its name.
      ''' </summary>
      Public Const cElement As String = "param"
      Public Const cAttributeName As String = "name"

      Enum EnumXPNodeType As Integer
        node = 1
        collection = 2
        attribute = 3
      End Enum

      Public XPNodeType As EnumXPNodeType


      Public ReadOnly Property AttribString() As String
        Get
          Return mAttribString
        End Get
      End Property

      Private mAttribString As String
      Private mStrElement As String
      Private mStrCount As String


      Public ReadOnly Property IsCollection() As Boolean
        Get
          Return XPNodeType = EnumXPNodeType.collection
        End Get
      End Property

      Public ReadOnly Property IsAttribute() As Boolean
        Get
          Return XPNodeType = EnumXPNodeType.attribute
        End Get
      End Property

      Public CollectionCount As Integer


      'ATTENTION One difference to old style  just node equality no attributes neither count of children
      Public Sub New(ByVal i As String)
        ' Parses one step of the path. Accepted forms are "name", "@name" (attribute), "name[n]"
        ' (counted collection), "name[@a='v']" (plain node with predicate) and "name[@a='v'][n]"
        ' (collection with predicate). A second "[" always makes a collection, and the text
        ' between the first "[" and the first "]" becomes the predicate.
        XPNodeType = EnumXPNodeType.node
        mAttribString = ""
        mStrElement = ""
        mStrCount = ""
        CollectionCount = 0 'this is irrelevant in this context

        Dim lOpen As Integer = i.IndexOf("[")
        ' For a step without "[" this stays Nothing; VB's = treats Nothing and "" as equal, so
        ' ElementQuery, Str and SetAttributes still see it as empty.
        mAttribString = Nothing ' this is a string that is never nothing only empty or not

        If Not lOpen = -1 Then
          Dim lSecondOpen As Integer = i.IndexOf("[", lOpen + 1)
          If Not lSecondOpen = -1 Then
            ' "item[@id='x'][2]" gives Element "item", AttribString "@id='x'", mStrCount "[2]" and
            ' CollectionCount 2.
            Dim lClose As Integer = i.IndexOf("]", lOpen)
            mAttribString = i.Substring(lOpen + 1, lClose - lOpen - 1)

            mStrElement = i.Substring(0, lOpen)
            mStrCount = i.Substring(lSecondOpen)
            XPNodeType = EnumXPNodeType.collection
            CollectionCount = Integer.Parse(mStrCount.Substring(1, mStrCount.Length - 2))

          Else
            '@ adtl. signifies attribute node
            If i(lOpen + 1) = "@" Then
              ' Drops the opening "[" and the final character, which is taken to be "]":
              ' "item[@id='x']" gives "@id='x'".
              mAttribString = i.Substring(lOpen + 1, i.Length - lOpen - 2)
              XPNodeType = EnumXPNodeType.node 'node list
              mStrElement = i.Substring(0, lOpen)
            Else
              mStrElement = i.Substring(0, lOpen)
              mStrCount = i.Substring(lOpen)
              XPNodeType = EnumXPNodeType.collection
              ' The bracket must hold a plain integer: "item[3]" gives 3, while "item[last()]"
              ' makes Integer.Parse throw FormatException, which surfaces through MakeNodeSafe's
              ' catch.
              CollectionCount = Integer.Parse(mStrCount.Substring(1, mStrCount.Length - 2))
            End If
          End If
        Else
          ' the following constitute special tags to handle attributes
          If i.StartsWith("@") Then
            XPNodeType = EnumXPNodeType.attribute
            ' Element holds the name without "@", so StrCompact returns the bare name as well;
            ' Str gives the "@" back.
            mStrElement = i.Substring(1) 'remove @
          Else
            XPNodeType = EnumXPNodeType.node
            mStrElement = i
          End If

        End If
      End Sub

      Public ReadOnly Property Element() As String
        Get
          Return mStrElement
        End Get
      End Property

      ''' <summary>
      ''' A colon at index 1 or later separates prefix from local name, so "bi:item" gives "bi"; a
      ''' colon at index 0 is not treated as a separator.
      ''' </summary>
      Public ReadOnly Property Prefix() As String
        Get
          If mStrElement.IndexOf(":"c) >= 1 Then
            Return mStrElement.Split(New Char() {":"c}).GetValue(0)
          Else
            Return ""
          End If
        End Get
      End Property

      ''' <summary>
      ''' The prefix with its colon, or "", ready to be put in front of LocalName to form a
      ''' qualified name.
      ''' </summary>
      Friend ReadOnly Property PrefixDP() As String
        Get
          If mStrElement.IndexOf(":"c) >= 1 Then
            Return mStrElement.Split(New Char() {":"c}).GetValue(0) & ":"
          Else
            Return ""
          End If
        End Get
      End Property

      Friend ReadOnly Property ElementQuery() As String
        Get
          If AttribString = String.Empty Then
            Return Element
          Else
            Return Element & "[" & AttribString & "]"
          End If
        End Get
      End Property

      Public ReadOnly Property LocalName() As String
        Get
          If mStrElement.IndexOf(":"c) >= 1 Then
            Return mStrElement.Split(New Char() {":"c}).GetValue(1)
          Else
            Return mStrElement
          End If
        End Get
      End Property

      Public ReadOnly Property StrExpanded() As String
        Get
          Return cElement & "[@" & cAttributeName & "='" & mStrElement & "']" & mStrCount
        End Get
      End Property

      Public ReadOnly Property StrExpandedElement() As String
        Get
          Return cElement & "[@" & cAttributeName & "='" & mStrElement & "']"
        End Get
      End Property

      ''' <summary>
      ''' Element plus count only, with any predicate left out.
      ''' </summary>
      Public ReadOnly Property StrCompact() As String
        Get
          Return mStrElement & mStrCount
        End Get
      End Property

      Public ReadOnly Property Str() As String
        Get
          If IsAttribute Then
            Return "@" & mStrElement
          ElseIf mAttribString = String.Empty Then
            Return mStrElement & mStrCount
          Else
            Return mStrElement & "[" & mAttribString & "]" & mStrCount
          End If
        End Get
      End Property

    End Class

  End Class

#End Region

End Class

End Namespace
