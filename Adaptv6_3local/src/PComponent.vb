' Describes a component type: its name, parameter types and rules. The file constructor loads a
' project-item XML file and turns each Parameter into a PParam. It turns each Relation that has a
' comparison operator into a PRule, then appends a cost parameter. The node constructor builds
' only the name and string-typed parameters, and the third constructor sets only the form.
Imports system.Xml
Public Class PComponent
    Inherits Component
    Private _componentFilename As String
    Public _ruleList As New List(Of PRule)
    Private _adaptForm As Adapt

    Public Sub New(ByVal filename As String, ByRef _adaptForm As Adapt)
        _componentFilename = filename
        Me._adaptForm = _adaptForm
        ' Parsing runs before cost is appended, so cost is always the last entry in _paramList.
        ParsePaceComponent(filename)

        ' This is needed now due to cost in gap analysis,
        ' Benefits will be always there for each component
        Dim pparam As New PParam("cost", "string")
        _paramList.Add(pparam)

    End Sub

    Public Sub New(ByRef _adaptForm As Adapt)
        _componentFilename = Nothing
        Me._adaptForm = _adaptForm
    End Sub
    ''' <summary>
    ''' Every child element with a name attribute becomes a string-typed parameter. _adaptForm stays
    ''' unset, and no rules or cost parameter are added.
    ''' </summary>
    Public Sub New(ByRef compXML As XmlNode)
        Dim xmlAttr As XmlAttribute = compXML.Attributes("name")
        If (xmlAttr Is Nothing) Then
            _name = ""
        Else
            _name = xmlAttr.Value.ToString()
        End If
        Dim child As xmlNode = compXML.FirstChild()
        Do While Not child Is Nothing
            ' Load features elements.
            Dim childAtrr As XmlAttribute = child.Attributes("name")
            If Not childAtrr Is Nothing Then
                Dim _pparam = New PParam(childAtrr.Value.ToString(), "string")
                _paramList.Add(_pparam)
            End If
            child = child.NextSibling()
        Loop

    End Sub
    Private Sub ParsePaceComponent(ByVal filename As String)
        Dim xmlD As New XmlDocument()
        ' With no resolver set, external resources such as DTDs or entities are not fetched during
        ' loading.
        xmlD.XmlResolver = Nothing

        xmlD.Load(filename)

        ' Get the component element.

        Dim componentElem As XmlElement = xmlD.DocumentElement()

        ' The absolute paths expect EOConceptProjectItem as the root; a missing Name element makes
        ' the next line throw.
        Dim oneNode As XmlNode = componentElem.SelectSingleNode("/EOConceptProjectItem/Name")
        _name = oneNode.InnerText
        Dim paramListNodes As XmlNodeList = componentElem.SelectNodes("/EOConceptProjectItem/Parameters/Parameter")
        For Each param As XmlNode In paramListNodes
            Dim paramName As XmlNode = param.SelectSingleNode("Name")
            Dim paramType As XmlNode = param.SelectSingleNode("ValueType")
            ' The type is the second piece after splitting on '.' and ','. Example:
            ' "System.Double, mscorlib" gives Double. A value with neither separator throws.
            Dim arr() As String = paramType.InnerText.Split(".,".ToCharArray)
            Dim type As String = arr(1)

            Dim pparam = New PParam(paramName.InnerText, type)
            _paramList.Add(pparam)

        Next
        ' GetElementsByTagName finds Relation elements at any depth in the document.
        Dim ruleNodeList As XmlNodeList = xmlD.GetElementsByTagName("Relation")

        For Each rule As XmlNode In ruleNodeList

            Dim ruleInequal As String = String.Empty
            Dim outputParam As XmlNode = rule.SelectSingleNode("OutputParameter")
            ' The first attribute of OutputParameter, whatever its name, becomes the rule's left
            ' side.
            Dim componentHavingRule As String = outputParam.Attributes(0).Value
            Dim realOperator As XmlNode = rule.SelectSingleNode("ComparisonOperatorType")
            ' A relation without a comparison operator produces no rule.
            If realOperator Is Nothing Then
                Continue For
            End If
            Dim oper As String = realOperator.InnerText
            Dim operation As String = String.Empty

            Select Case oper
                Case "GreaterThan"
                    operation = ">"
                Case "GreaterThanOrEqual"
                    operation = ">="
                Case "LessThanOrEqual"
                    operation = "<="
                Case "LessThan"
                    operation = "<"
                Case "Equal"
                    operation = "="
                ' An unrecognised operator name falls back to "=".
                Case Else
                    operation = "="
            End Select
            Dim ruleExpression As XmlNode = rule.SelectSingleNode("ExpressionText")
            Dim ruleText As String = ruleExpression.InnerText
            If ruleText.EndsWith(";") Then
                'remove the last character if it is ";"
                Dim length As Integer = ruleText.Length
                ruleText = ruleText.Substring(0, length - 1)
            End If

            ' Example: left side P, operator GreaterThan and text "x+1;" give the constraint
            ' "P>x+1".
            Dim ruleForComp1 As New PRule(componentHavingRule, operation, ruleText)
            _ruleList.Add(ruleForComp1)

        Next
    End Sub
End Class
