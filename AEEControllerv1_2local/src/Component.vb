' Builds the component and rule model from three inputs: an XML component description
' (PComponent), a line-oriented platform file (Platform) and a line-oriented system specification
' (SystemSpec). Platform.ReadInTinyCSL passes each line to ParsePlatformOneline, and
' SystemSpec.ParseSystemSpecOneline is called once per line. Both keep private flags and a current
' object between calls, so lines must be fed in file order. SystemSpec finds component and
' parameter types through the ITool it holds and collects the resulting PComponentInst objects in
' SharedCompInsts. Utility picks the nth non-empty token from split arrays, because splitting on
' repeated delimiters leaves empty entries.
Imports System.Xml
''' <summary>
''' A component type read from XML; it inherits _name, _paramList, _assumptions and _guarantees from
''' Contract through Component, and adds _ruleList.
''' </summary>
Public Class PComponent
    Inherits Component
    Private _componentFilename As String

    ''' <summary>
    ''' Holds one PRule for each Relation element that has a ComparisonOperatorType child; Relations
    ''' without one add nothing.
    ''' </summary>
    Public _ruleList As New List(Of PRule)

    Private _conversionForm As ITool


    ''' <summary>
    ''' Parses at once, so any exception from loading or reading the XML escapes from the
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByRef conversionForm As ITool)
        _componentFilename = filename
        _conversionForm = conversionForm
        ParseComponent(filename)
    End Sub


    ''' <summary>
    ''' Does no parsing, so _name stays unset and every list stays empty until filled elsewhere.
    ''' </summary>
    Public Sub New(ByRef conversionForm As ITool)
        _componentFilename = Nothing
        _conversionForm = conversionForm
    End Sub


    ''' <summary>
    ''' Parse a component given by a file containing XML from AADL
    ''' </summary>
    ''' <param name="filename">full path name of an XML file given by string</param>
    ''' <remarks>default: '_componentFilename' given at class creation</remarks>
    Private Sub ParseComponent(ByVal filename As String)

        Dim doc As New XmlDocument
        Dim nList As XmlNodeList
        Dim nListRules As XmlNodeList
        Dim root As XmlElement
        Dim node As XmlNode

        ' With no resolver, Load does not fetch external DTDs or entities that the file refers to.
        doc.XmlResolver = Nothing
        doc.Load(filename)
        root = doc.DocumentElement
        ' Absolute XPath from the document root; if no Name element exists, node is Nothing and
        ' the next line throws NullReferenceException.
        node = root.SelectSingleNode("/EOConceptProjectItem/Name")
        _name = node.InnerText
        nList = root.SelectNodes("/EOConceptProjectItem/Parameters/Parameter")
        For Each xnode As XmlNode In nList
            Dim stype As String
            Dim nodeName As XmlNode = xnode.SelectSingleNode("Name")
            Dim nodeValueType As XmlNode = xnode.SelectSingleNode("ValueType")
            ' ValueType is split on '.' and ',' and the second piece becomes the type, e.g.
            ' "System.Double, mscorlib" gives "System", "Double", " mscorlib", so "Double"; text
            ' with neither character makes split(1) throw IndexOutOfRangeException.
            Dim split() As String = nodeValueType.InnerText.Split(".,".ToCharArray)
            stype = split(1)

            Dim tParam As New PParam(nodeName.InnerText, stype)
            _paramList.Add(tParam)
        Next

        'first query to get all possible rules
        nListRules = doc.GetElementsByTagName("Relation")

        For Each xnode As XmlNode In nListRules

            Dim outputParamName As String = String.Empty

            Dim outputParameterXml As XmlNode = xnode.SelectSingleNode("OutputParameter")
            ' Takes the first attribute's value as the output parameter name, whatever that
            ' attribute is called; a missing OutputParameter element throws here.
            outputParamName = outputParameterXml.Attributes(0).Value
            Dim operatorXml As XmlNode = xnode.SelectSingleNode("ComparisonOperatorType")

            ' Relations without an operator produce no PRule at all.
            If operatorXml Is Nothing Then
                'if no operator clause, its a special rule
            Else

                Dim operatorStr As String = operatorXml.InnerText
                Dim outOperator As String = String.Empty
                Select Case operatorStr
                    Case "GreaterThan"
                        outOperator = ">"
                    Case "GreaterThanOrEqual"
                        outOperator = ">="
                    Case "LessThanOrEqual"
                        outOperator = "<="
                    Case "LessThan"
                        outOperator = "<"

                    Case "Equal"
                        outOperator = "="
                    ' Any unrecognised operator text falls back to "=", the same as "Equal".
                    Case Else
                        outOperator = "="
                End Select


                Dim rhs As XmlNode = xnode.SelectSingleNode("ExpressionText")

                Dim rhsStr As String = rhs.InnerText

                ' Removes one trailing semicolon only, e.g. "a+b;" becomes "a+b", and "a+b;;"
                ' becomes "a+b;".
                If rhsStr.EndsWith(";") Then
                    Dim length As Integer
                    length = rhsStr.Length
                    rhsStr = rhsStr.Substring(0, length - 1)
                End If

                ' The base constraint joins the parts with no spaces, e.g. "speed", ">=", "10"
                ' gives "speed>=10".
                Dim newRule As New PRule(outputParamName, outOperator, rhsStr)
                _ruleList.Add(newRule)
            End If

        Next

    End Sub

End Class

''' <summary>
''' A named instance of a PComponent, with parameter values read from the system specification.
''' </summary>
Public Class PComponentInst

    Public Name As String
    Public ComponentType As PComponent

    Public ParamList As New List(Of PParamInst)
    ''' <summary>
    ''' Filled from guarantee constraint lines in SystemSpec; Dictionary.Add throws
    ''' ArgumentException if the same name is added twice.
    ''' </summary>
    Public AdditionalParamList As New Dictionary(Of String, Integer)


    Public Sub New(ByVal compName As String, ByRef compType As PComponent)
        Name = compName
        ComponentType = compType
    End Sub


    Public Sub AddParam(ByRef pparam As PParamInst)
        ParamList.Add(pparam)
    End Sub


    ''' <summary>
    ''' Uses the first parameter whose type name is exactly "cost" (case-sensitive, untrimmed). Val
    ''' reads the leading number and ignores the rest, so "12.7" gives 13 after CUInt rounding,
    ''' "abc" gives 0, and a negative value throws OverflowException. Returns 0 when no such
    ''' parameter exists.
    ''' </summary>
    Public Function Cost() As UInt32
        Cost = 0
        For Each param As PParamInst In ParamList
            If String.Equals(param._paramType._name, "cost") Then
                Cost = CUInt(Val(param.ParamValue))
                Exit For
            End If
        Next

    End Function


    ''' <summary>
    ''' Compares trimmed names case-sensitively and returns the first match's value, or an empty
    ''' string when none matches.
    ''' </summary>
    Public Function FindParamValue(paramName As String) As String
        FindParamValue = String.Empty
        For Each param As PParamInst In ParamList
            If String.Equals(param.ParamType._name.Trim, paramName.Trim) Then
                Return param.ParamValue
            End If

        Next

    End Function

End Class


Public Class Rule
    Public constraint As String = ""

    Public Sub New(ByVal constr As String)
        constraint = constr
    End Sub

End Class

''' <summary>
''' A comparison rule; _isSpecial and _unknownType keep their False defaults here.
''' </summary>
Public Class PRule
    Inherits Rule
    Public _lhs As String
    Public _oper As String
    Public _rhs As String
    Public _isSpecial As Boolean = False
    Public _unknownType As Boolean = False

    Public Sub New(ByVal lhs As String, ByVal oper As String, ByVal rhs As String)
        MyBase.New(lhs & oper & rhs)

        Me._lhs = lhs
        Me._oper = oper
        Me._rhs = rhs

    End Sub

End Class

''' <summary>
''' Base parameter type; _description is never set by the shown code.
''' </summary>
Public Class Param
    Public _name As String
    Public _description As String
    Public _dataType As String

    Public Sub New(ByVal paramName As String, ByVal dataType As String)
        _name = paramName
        _dataType = dataType
    End Sub


End Class

Public Class PParam
    Inherits Param

    Public Sub New(ByVal paramName As String, ByVal dataType As String)
        MyBase.New(paramName, dataType)

    End Sub

End Class

''' <summary>
''' Pairs a parameter type with its value, kept as the raw text from the specification line.
''' </summary>
Public Class PParamInst
    Public _paramType As PParam
    Public _paramValue As String


    Public Sub New(ByRef paramType As PParam, ByVal paramValue As String)
        _paramType = paramType
        _paramValue = paramValue


    End Sub

    ''' <summary>
    ''' Reads and writes the same field as the public _paramType, so either route can change it.
    ''' </summary>
    Property ParamType() As PParam
        Get
            Return _paramType
        End Get
        Set(ByVal value As PParam)
            _paramType = value
        End Set
    End Property
    Property ParamValue() As String
        Get
            Return _paramValue
        End Get
        Set(ByVal value As String)
            _paramValue = value
        End Set
    End Property

End Class


''' <summary>
''' Collects Components and one global Rule from a tinyCSL platform file; the flags below record
''' where the current line sits in the nesting.
''' </summary>
Public Class Platform
    Public Name As String
    Public Level As Integer
    Public Components As New List(Of Component)
    Public Rules As New List(Of Rule)
    ''' <summary>
    ''' These flags persist between calls to ParsePlatformOneline and are only changed by it.
    ''' </summary>
    Private isInComponent As Boolean = False
    Private inView As Boolean = False
    Private inAssumptions As Boolean = False
    Private inGuarantees As Boolean = False
    Private inIfStatement As Boolean = False
    Private inElseStatement As Boolean = False
    Private inGlobalRules As Boolean = False          'currently multiple global rule sections are lumped together
    Dim curCompName As String = String.Empty
    Dim curCompType As String = String.Empty
    Dim curComp As Component
    Dim curConstr As String = String.Empty
    Dim curGlobalRules As Rule
    Dim curGlobalRulesStr As String = String.Empty
    ''' <summary>
    ''' Parses a tinyCSL platform file line by line; the Finally block closes the reader even if
    ''' parsing throws.
    ''' </summary>
    Public Sub ReadInTinyCSL(ByVal filename As String)

        Dim reader As System.IO.StreamReader = New System.IO.StreamReader(filename)
        Dim line As String

        Try
            While reader.Peek() >= 0
                line = reader.ReadLine()
                ParsePlatformOneline(line)
            End While
        Finally
            reader.Close()
        End Try


        'Catches any global rules not near the beginning
        curGlobalRules = New Rule(curGlobalRulesStr)
        ' Each call appends exactly one global Rule, even an empty one when the file has no rules
        ' section. curGlobalRulesStr is never reset, so a second call's rule also holds the first
        ' file's text.
        Rules.Add(curGlobalRules)


    End Sub


    ''' <summary>
    ''' Pushes a oneline of a platform file to either create a component or to add rules to component
    ''' Rules can be categorized into these categories:
    ''' 1)    View rules modify the environment by either adding assumption rules to the Environment Module or the Component Module itself
    ''' 
    ''' </summary>
    ''' <param name="oneline"></param>
    ''' <remarks></remarks>
    Public Sub ParsePlatformOneline(ByVal oneline As String)

        ' Colons and semicolons count as delimiters, so "input var x: int;" yields
        ' "input","var","x","","int","" and the empty entries are skipped by the Utility lookups.
        Dim myDelimiters() As Char = New Char() {" "c, vbTab, ":"c, ";"c}
        Dim myStrs() As String = oneline.Split(myDelimiters)
        Dim pname As String = String.Empty
        Dim vartype As String = String.Empty
        Dim ptype As String = String.Empty


        ' Blank or whitespace-only lines change no state.
        If String.IsNullOrEmpty(oneline.Trim) Then
            Exit Sub
        End If
        ' A line made only of delimiters gives an empty curword, which matches none of the
        ' keywords below.
        Dim curword As String = Utility.FindFirstNonEmptyString(myStrs)


        ' Only a leading "%" marks a comment; text after a "%" later in a line is still parsed.
        If curword.StartsWith("%") Then
            Exit Sub      'rest of line is commented
        End If

        'Currently all global rules are located at top of file.  All global rules are lumped together
        If curword.Equals("rules", StringComparison.OrdinalIgnoreCase) Then
            ' Every line from the "rules" line up to the next component goes into the global rule
            ' text.
            inGlobalRules = True
        ElseIf curword.StartsWith("Component", StringComparison.OrdinalIgnoreCase) Then
            ' StartsWith means words such as "Components" also end the global rules section.
            inGlobalRules = False
        End If
        If inGlobalRules Then
            ' Lines are joined with no separator, and the "rules" line itself is included.
            curGlobalRulesStr += oneline
        ElseIf curword.StartsWith("Component", StringComparison.OrdinalIgnoreCase) Then
            ' A new Component line replaces curComp; a previous component not yet closed by "}" is
            ' dropped without reaching Components.
            isInComponent = True
            curCompName = Utility.FindSecondNonEmptyString(myStrs)
            curComp = New Component
            curComp._name = curCompName
            'reset all flags for env and mission
            inView = False
            inIfStatement = False
            inElseStatement = False
            inAssumptions = False
            inGuarantees = False
        Else
            vartype = Utility.FindSecondNonEmptyString(myStrs)
            If (curword.Equals("input", StringComparison.OrdinalIgnoreCase) Or curword.Equals("output", StringComparison.OrdinalIgnoreCase)) _
            And vartype.Equals("var", StringComparison.OrdinalIgnoreCase) Then
                ' For "input var speed : real;" the third and fourth tokens give name "speed" and
                ' type "real".
                pname = Utility.FindNthNonEmptyString(myStrs, 3)
                ptype = Utility.FindNthNonEmptyString(myStrs, 4)
                Dim tparam As New PParam(pname, ptype)
                ' Parameters declared outside a component are discarded.
                If Not curComp Is Nothing Then
                    curComp._paramList.Add(tparam)
                End If
            End If
            ' For "var x: int" or "parameter x: int" the name and type are the second and third
            ' tokens.
            If curword.Equals("var", StringComparison.OrdinalIgnoreCase) Or curword.Equals("parameter", StringComparison.OrdinalIgnoreCase) Then
                pname = Utility.FindNthNonEmptyString(myStrs, 2)
                ptype = Utility.FindNthNonEmptyString(myStrs, 3)
                Dim tparam As New PParam(pname, ptype)
                If Not curComp Is Nothing Then
                    curComp._paramList.Add(tparam)
                End If
            End If

            ' Assumption and guarantee keywords are only recognised once a view is open.
            If curword.Equals("view", StringComparison.OrdinalIgnoreCase) Then
                inView = True

            ElseIf curword.Equals("assumption", StringComparison.OrdinalIgnoreCase) And inView Then
                inAssumptions = True
            ElseIf curword.Equals("guarantee", StringComparison.OrdinalIgnoreCase) And inView Then
                inGuarantees = True
            Else
                ' If and else are only tracked inside an assumption or guarantee block.
                If inAssumptions Or inGuarantees Then
                    ' The if or else line itself is appended to the constraint further down.
                    If curword.Equals("if", StringComparison.OrdinalIgnoreCase) Then
                        ' Only "if" clears curConstr; "else" does not, so the rule added when an
                        ' else block closes holds the preceding if text followed by the else text.
                        curConstr = String.Empty
                        inIfStatement = True
                    End If
                    If curword.Equals("else", StringComparison.OrdinalIgnoreCase) Then
                        inElseStatement = True
                    End If
                End If
                ' A line whose first token is "}" closes the innermost open construct, checked in
                ' this order: if, else, assumption, guarantee, view, then component.
                If curword.Equals("}") Then
                    If inIfStatement Then
                        inIfStatement = False
                        curConstr += "}"
                        ' If both the assumption and guarantee flags are set, the rule is added to
                        ' both lists.
                        If inAssumptions Then curComp._assumptions.Add(New Rule(curConstr))
                        If inGuarantees Then curComp._guarantees.Add(New Rule(curConstr))
                    ElseIf inElseStatement Then
                        inElseStatement = False
                        curConstr += "}"
                        If inAssumptions Then curComp._assumptions.Add(New Rule(curConstr))
                        If inGuarantees Then curComp._guarantees.Add(New Rule(curConstr))
                    ElseIf inAssumptions Then
                        inAssumptions = False
                    ElseIf inGuarantees Then
                        inGuarantees = False
                    ElseIf inView Then
                        inView = False
                    ElseIf isInComponent = True Then
                        isInComponent = False
                        'End Of Component
                        If Not curComp Is Nothing Then
                            ' A component reaches Components only at its closing brace.
                            Components.Add(curComp)
                            curComp = Nothing
                        End If
                    End If


                ElseIf inIfStatement Or inElseStatement Then
                    curConstr += oneline

                Else
                    ' Each other line inside an assumption or guarantee becomes its own Rule;
                    ' outside those blocks curConstr is overwritten but nothing is added.
                    curConstr = oneline

                    If inAssumptions Then curComp._assumptions.Add(New Rule(curConstr))
                    If inGuarantees Then curComp._guarantees.Add(New Rule(curConstr))

                End If
            End If
        End If


    End Sub

End Class

''' <summary>
''' A list of component instances with lookup by name.
''' </summary>
Public Class SharedCompInsts

    Public _componentInsts As New List(Of PComponentInst)

    Public Sub New()

    End Sub


    Public Sub Add(ByRef compinst As PComponentInst)
        _componentInsts.Add(compinst)

    End Sub


    Public Function Count() As UInt32
        Count = _componentInsts.Count

    End Function


    ''' <summary>
    ''' Returns the live list rather than a copy, so changes to it change this collection.
    ''' </summary>
    Public Function List() As List(Of PComponentInst)
        List = _componentInsts
    End Function


    ''' <summary>
    ''' Trimmed, case-sensitive comparison; returns the first match or Nothing.
    ''' </summary>
    Public Function FindCompInstByName(ByVal compName As String) As PComponentInst
        FindCompInstByName = Nothing
        For Each compInst As PComponentInst In _componentInsts
            If String.Equals(compName.Trim, compInst.Name.Trim) Then
                Return compInst
            End If

        Next

    End Function

End Class

''' <summary>
''' Builds component instances and their extra parameter values from a system specification, one
''' line per call.
''' </summary>
Public Class SystemSpec
    Public _componentInsts As New SharedCompInsts

    Dim inSpecStatement As Boolean = False
    Dim inInstStatement As Boolean = False
    Dim inAssumeStatement As Boolean = False
    Dim inGuaranteeStatement As Boolean = False
    Dim curInstName As String
    Dim curInstType As String
    Dim curInst As PComponentInst
    Dim _conversionTool As ITool

    Public Sub New(ByRef conversionTool As ITool)
        _conversionTool = conversionTool
    End Sub

    ''' <summary>
    ''' Declared without As, so both properties return Object.
    ''' </summary>
    Public ReadOnly Property CompInstCount()
        Get
            CompInstCount = _componentInsts.List.Count
        End Get
    End Property

    Public ReadOnly Property CompInstList()
        Get
            CompInstList = _componentInsts.List
        End Get


    End Property


    Public Sub ParseSystemSpecOneline(ByVal oneline As String)
        Dim myDelimiters() As Char = New Char() {" "c, vbTab}
        Dim myStrs() As String = oneline.Split(myDelimiters)

        If String.IsNullOrEmpty(oneline.Trim) Then
            Exit Sub
        End If
        ' Skips lines that start with "%" or whose first space/tab token is "%".
        If oneline.StartsWith("%") Or String.Equals(myStrs(0).Trim(), "%") Then
            Exit Sub
        End If
        Dim curword As String = Utility.FindFirstNonEmptyString(myStrs)


        If curword.Trim.StartsWith("%") Then
            Exit Sub
        End If
        ' The guarantee flag stays set until a line containing "}" is handled in the guarantee
        ' branch below.
        If String.Equals(curword.Trim(), "guarantee") Then
            inGuaranteeStatement = True
        End If

        ' The name is the first piece and the type the second-to-last piece after splitting on
        ' space and '/', e.g. "gps1 : instanceOf /lib/GPS {" gives "gps1" and "GPS". This line
        ' itself then falls into the parameter branch, where its first token is looked up as a
        ' parameter name.
        If oneline.Contains("instanceOf") Then
            inInstStatement = True
            Dim compNsplit() As String = oneline.Split(" /".ToCharArray())
            curInstName = compNsplit(0).Trim
            curInstType = compNsplit(compNsplit.Length() - 2)
            Dim curComp As PComponent
            curComp = _conversionTool.FindComponentType(curInstType)

            curInst = New PComponentInst(curInstName, curComp)
        End If

        If String.Equals(curword, "specification") Then
            inSpecStatement = True
        End If

        ' The instance branch wins over the guarantee branch, and when both flags are set neither
        ' branch runs.
        If inInstStatement And Not inGuaranteeStatement Then
            ' Any "}" anywhere on the line ends the instance and stores it, including on the
            ' instanceOf line itself.
            If oneline.Contains("}") Then
                inInstStatement = False
                _componentInsts.Add(curInst)
            Else


                ' "speed = 10;" splits into "speed","","","10","" and gives name "speed" and value
                ' "10"; names that FindPParamTypeByName does not resolve are skipped.
                Dim trimmedparams() As String = oneline.Split(" ;=".ToCharArray())
                Dim tparamType As PParam = _conversionTool.FindPParamTypeByName(curInst, Utility.FindFirstNonEmptyString(trimmedparams))

                If Not tparamType Is Nothing Then
                    Dim tparamInst As New PParamInst(tparamType, Utility.FindSecondNonEmptyString(trimmedparams))

                    curInst.AddParam(tparamInst)
                End If
            End If
        ElseIf inGuaranteeStatement And Not inInstStatement Then    'Process the guarantee only states real quick
            If oneline.Contains("}") Then
                inGuaranteeStatement = False
                Exit Sub
            End If
            If curword.Contains("constraint") Then
                ' Splits on tab, space, ':', '(', ')', '=' and '.', then takes the 3rd, 5th and
                ' 9th non-empty tokens as instance name, parameter name and value; Val gives 0 for
                ' non-numeric text.
                Dim trimmedparams() As String = oneline.Split((vbTab + " " + ":()=.").ToCharArray())
                Dim instancename As String = Utility.FindNthNonEmptyString(trimmedparams, 3)
                Dim parmname As String = Utility.FindNthNonEmptyString(trimmedparams, 5)
                Dim parmval As Integer = Val(Utility.FindNthNonEmptyString(trimmedparams, 9))
                Dim curComp As PComponentInst = _componentInsts.FindCompInstByName(instancename)
                If Not curComp Is Nothing Then
                    ' Instances not yet added (still open or unknown) are ignored here.
                    curComp.AdditionalParamList.Add(parmname, parmval)
                End If

            End If
        End If




    End Sub

End Class


Public Class Utility

    ''' <summary>
    ''' The loop ends early by setting i to strs.Length, which makes the Next step pass the upper
    ''' bound; the result is an empty string when every entry is empty.
    ''' </summary>
    Public Shared Function FindFirstNonEmptyString(ByRef strs() As String) As String
        FindFirstNonEmptyString = String.Empty

        For i As Integer = 0 To strs.Length - 1
            If String.IsNullOrEmpty(strs(i)) Then
            Else
                FindFirstNonEmptyString = strs(i)
                i = strs.Length
            End If
        Next i

    End Function

    ''' <summary>
    ''' Same as FindNthNonEmptyString with n = 2.
    ''' </summary>
    Public Shared Function FindSecondNonEmptyString(ByRef strs() As String) As String

        Dim searchNumber As Integer
        FindSecondNonEmptyString = String.Empty
        searchNumber = 0

        For i As Integer = 0 To strs.Length - 1
            If String.IsNullOrEmpty(strs(i)) Then
            Else
                searchNumber = searchNumber + 1
                If searchNumber = 2 Then
                    FindSecondNonEmptyString = strs(i)
                    i = strs.Length
                End If
            End If
        Next i


    End Function

    ''' <summary>
    ''' n counts from 1, e.g. {"", "input", "var", "", "x"} with n = 3 gives "x"; n = 0 or n past
    ''' the last token gives an empty string.
    ''' </summary>
    Public Shared Function FindNthNonEmptyString(ByRef strs() As String, ByVal n As UInt32) As String
        'Given a string of a delimited array
        'Find the nth non empty string in strs	
        Dim searchNumber As Integer
        FindNthNonEmptyString = String.Empty
        searchNumber = 0

        For i As Integer = 0 To strs.Length - 1
            If String.IsNullOrEmpty(strs(i)) Then
            Else
                searchNumber = searchNumber + 1
                If searchNumber = n Then
                    FindNthNonEmptyString = strs(i)
                    i = strs.Length
                End If
            End If
        Next i


    End Function

End Class
