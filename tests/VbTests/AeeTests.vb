Imports AEEControllerv1_2local
Imports AeeRule = AEEControllerv1_2local.Rule

''' <summary>
''' The AEE controller's readers on the files of 002's example folder, and the parsing rules they rest on.
''' </summary>
Public Class AeeTests
    ''' <summary>
    ''' The component files are named relative to the working folder, so UseFolder has to run before
    ''' they are read.
    ''' </summary>
    Private Shared Function LoadedTool() As ITool
        UseFolder("AEEControllerv1_2local/example")
        Dim tool As New ITool()
        tool._components.Add(New PComponent("Core.xml", tool))
        tool._components.Add(New PComponent("Fan.xml", tool))
        Return tool
    End Function

    Private Shared Function Texts(rules As List(Of AeeRule)) As String()
        ' Only surrounding spaces are trimmed, so a rule's inner spacing stays in the expected
        ' text, as with the double space after 'rules' below.
        Return rules.Select(Function(r) r.constraint.Trim()).ToArray()
    End Function

    ''' <summary>
    ''' Every line goes to the same Platform, so state such as an open component or block carries
    ''' from one call to the next.
    ''' </summary>
    Private Shared Function Parsed(ParamArray lines() As String) As Platform
        Dim platform As New Platform()
        For Each line In lines
            platform.ParsePlatformOneline(line)
        Next
        Return platform
    End Function

    <Fact>
    Public Sub ReadsTheTinyCslPlatform()
        UseFolder("AEEControllerv1_2local/example")
        Dim platform As New Platform()
        platform.ReadInTinyCSL("engine.tcsl")
        Assert.Equal({"Core", "Fan"}, platform.Components.Select(Function(c) c._name))
        Dim core = platform.Components(0)
        ' Types from the TinyCSL file keep their written spelling, unlike the Int32 and Double
        ' read from the component files below.
        Assert.Equal({"speed:int", "thrust:int", "cost:int"}, core._paramList.Select(Function(p) p._name & ":" & p._dataType))
        Assert.Equal({"speed >= 0;"}, Texts(core._assumptions))
        Assert.Equal({"diameter > 0;"}, Texts(platform.Components(1)._guarantees))
        ' The rule keeps the 'rules' keyword that introduced it.
        Assert.Equal({"rules  Core.thrust <= Fan.diameter * 100;"}, Texts(platform.Rules))
    End Sub

    <Fact>
    Public Sub ReadsComponentFilesIntoTheToolAndLooksThemUp()
        Dim tool = LoadedTool()
        Dim core = tool.FindComponentType("core")
        Assert.Equal("Core", core._name)
        Assert.Equal({"cost:Int32", "speed:Int32", "thrust:Double"}, core._paramList.Select(Function(p) p._name & ":" & p._dataType))
        ' The relation without an operator gives no rule; the trailing ";" is dropped.
        Assert.Equal({"thrust>=speed / 2"}, core._ruleList.Select(Function(r) r.constraint))
        ' Both lookups ignore case, and Assert.Same shows that the parameter object from the
        ' type's own list is handed back, not a copy.
        Assert.Same(core._paramList(2), tool.FindPParamTypeByName(New PComponentInst("core1", core), "THRUST"))
        Assert.Null(tool.FindComponentType("Pump"))
        ' An unknown type, or a parameter that is not on the instance's type, gives Nothing rather
        ' than an error.
        Assert.Null(tool.FindPParamTypeByName(New PComponentInst("core1", core), "diameter"))
    End Sub

    <Fact>
    Public Sub ParsesTheSystemSpecificationAgainstTheTypes()
        Dim tool = LoadedTool()
        Dim spec As New SystemSpec(tool)
        For Each line In IO.File.ReadAllLines("engine.spec")
            spec.ParseSystemSpecOneline(line)
        Next
        Dim insts = spec._componentInsts.List()
        Assert.Equal({"core1", "fan1"}, insts.Select(Function(i) i.Name))
        ' Each instance is linked to the very type object the tool holds.
        Assert.Same(tool.FindComponentType("Fan"), insts(1).ComponentType)
        ' "color" is not a parameter of Core, so it is dropped.
        Assert.Equal({"cost=300", "speed=120"}, insts(0).ParamList.Select(Function(p) p.ParamType._name & "=" & p.ParamValue))
        ' thrust is absent from ParamList yet is read into AdditionalParamList as 60.
        Assert.Equal(60, insts(0).AdditionalParamList("thrust"))
    End Sub

    <Fact>
    Public Sub IfElseBlocksAreJoinedIntoRules()
        Dim core = Parsed("Component Core {", "view {", "guarantee {", "if (x > 1) {", "y = 1;", "}", "else {", "y = 2;", "}", "}", "}", "}").Components(0)
        ' Closing the if block records it on its own; closing the else then records a second rule
        ' with both parts joined and no space between them.
        Assert.Equal({"if (x > 1) {y = 1;}", "if (x > 1) {y = 1;}else {y = 2;}"}, Texts(core._guarantees))
    End Sub

    <Fact>
    Public Sub ComponentIsAddedOnlyWhenItsBraceClosesIt()
        ' Neither component is ever closed by '}', so nothing is added even though B starts while
        ' A is still open.
        Assert.Empty(Parsed("Component A {", "parameter p: int;", "Component B {", "parameter q: int;").Components)
        Dim closed = Parsed("Component A {", "parameter p: int;", "}")
        Assert.Equal("p", closed.Components.Single()._paramList.Single()._name)
    End Sub

    <Fact>
    Public Sub CommentLinesAreSkipped()
        ' A '%' line is skipped even when indented, so neither X nor p is read.
        Dim platform = Parsed("% Component X {", "Component A {", "  % parameter p: int;", "}")
        Assert.Equal("A", platform.Components.Single()._name)
        Assert.Empty(platform.Components(0)._paramList)
        Dim spec As New SystemSpec(LoadedTool())
        For Each line In {"% a instanceOf Lib/Core {", "core1 instanceOf Lib/Core {", "% cost = 1;", "}"}
            spec.ParseSystemSpecOneline(line)
        Next
        ' Only core1 is created, and its commented-out cost is never read.
        Assert.Empty(spec._componentInsts.List().Single().ParamList)
    End Sub

    <Fact>
    Public Sub GlobalRulesAtTheTopEndAtTheFirstComponent()
        Dim platform = Parsed("rules", "  A.p <= 3;", "Component A {", "parameter p: int;", "}")
        ' The component that follows the rule lines is still read along with its parameter.
        Assert.Equal("p", platform.Components.Single()._paramList.Single()._name)
    End Sub
End Class
