Imports Adaptv6_3local

''' <summary>
''' Adapt v6.3 driven through its own buttons on the inputs in 004's example folder.
''' </summary>
Public Class AdaptTests
    ''' <summary>
    ''' Each caller gets a fresh form whose load handler has already run on the example inputs;
    ''' UseFolder must come first because the handler reads its files from the working folder.
    ''' </summary>
    Private Function LoadedForm(loadHandler As String) As Adapt
        UseFolder("Adaptv6_3local/example")
        Dim f As New Adapt()
        Click(f, loadHandler)
        Return f
    End Function

    ''' <summary>
    ''' DebugBox lines pile up across clicks, so this keeps every score line in order, including
    ''' those from earlier runs on the same form.
    ''' </summary>
    Private Shared Function Scores(lines As List(Of String)) As List(Of String)
        Return lines.Where(Function(l) l.StartsWith("Adaptibility: ")).ToList()
    End Function

    <Fact>
    Public Sub FromXmlThenPrevAlgoScoresEachArchitecture()
        Dim f = LoadedForm("Button1_Click")
        Assert.Contains("Total: 4 component types,3 architectures,7 mission segments.", Lines(f))
        Click(f, "JulyAlgo_Click")
        Dim out = Lines(f)
        Assert.Contains("Enumerations:", out)
        Assert.Contains("MSC: largecruisedistance. not supported, contributes 450000-400000=50000", out)
        ' The earlier algorithm gives whole-number scores, one for each of the three
        ' architectures, from 800000 up to 3400000.
        Assert.Equal({"Adaptibility: 800000", "Adaptibility: 2400000", "Adaptibility: 3400000"}, Scores(out))
        Assert.Contains("Cost of Architecture 1 = 1958.8 Million USD", out)
    End Sub

    <Fact>
    Public Sub FromTxtThenNewAlgoScoresAndCostsEachArchitecture()
        Dim f = LoadedForm("ReadArchs_Click")
        Click(f, "NewAlgo_Click")
        Dim out = Lines(f)
        Assert.Contains("Total Missions=31", out)
        Assert.Contains(" SWCost: 500000", out)
        ' The 3/14 score is built with CStr rather than written as a rounded literal, so the
        ' expected text carries the full Double digits (about 0.2143) in the current culture's
        ' format; the other two architectures score 0.6875 and 1.
        Assert.Equal({"Adaptibility: " & CStr(3 / 14), "Adaptibility: 0.6875", "Adaptibility: 1"}, Scores(out))
        ' Only the count is checked: one cost line for each of the three architectures.
        Assert.Equal(3, out.Where(Function(l) l.StartsWith("Cost of Architecture ")).Count())
    End Sub

    <Fact>
    Public Sub CopyOutputPutsEveryLineOnTheClipboard()
        Dim f = LoadedForm("Button1_Click")
        Click(f, "CopyButton_Click")
        ' Every DebugBox line is followed by CRLF, the last one included, so the clipboard text
        ' ends with a line break.
        Assert.Equal(String.Join(vbCrLf, Lines(f)) & vbCrLf, Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub PrevAlgoPressedTwiceGivesTheSameScores()
        Dim f = LoadedForm("ReadArchs_Click")
        Click(f, "JulyAlgo_Click")
        Dim first = Scores(Lines(f))
        Click(f, "JulyAlgo_Click")
        Dim both = Scores(Lines(f))
        ' Lines returns the whole DebugBox, so the second click appends a second copy of the
        ' scores; matching first twice over shows the first run leaves nothing behind that changes
        ' the next.
        Assert.Equal(first.Concat(first), both)
    End Sub

    <Fact>
    Public Sub XmlMissionsAreEnumeratedOneSegmentPerEnumUnitGroup()
        Dim f = LoadedForm("Button1_Click")
        Click(f, "NewAlgo_Click")
        Dim missions = Lines(f).Where(Function(l) l.StartsWith("Mission ")).ToList()
        ' Groups 1, 2, 3 and 4 hold 1, 1, 2 and 3 segments: 6 missions, and only the all-required one is required.
        Assert.Equal(6, missions.Count)
        Assert.Equal("Mission 1: take-off , land , lowclimbrate , midcruisedistance : required", missions(0))
        ' With one required mission, the other five must all be marked optional.
        Assert.Equal(5, missions.Where(Function(l) l.EndsWith(": optional")).Count())
    End Sub

    ''' <summary>
    ''' Builds a one-component architecture whose Core instance carries thrust, engine count and
    ''' weight as int parameters; the component type has only its name set.
    ''' </summary>
    Private Shared Function Engine(f As Adapt, thrust As String, engines As String, weight As String) As Architecture
        Dim coreType As New PComponent(f)
        coreType._name = "Core"
        Dim arch As New Architecture(f)
        Dim core As New PComponentInst("Core", coreType)
        For Each p In {({"Thrust_Takeoff_Req", thrust}), ({"NumEngines", engines}), ({"aircraftweight", weight})}
            core.AddParam(New PParamInst(New PParam(p(0), "int"), p(1)))
        Next
        arch._components.Add(1, core)
        Return arch
    End Function

    Private Shared Function Supports(f As Adapt, name As String, arch As Architecture) As Boolean
        ' Every check wraps the name in an optional segment, so across these cases only the name
        ' and the architecture vary.
        Return f.CheckMSonArch(New MissionSegment(name, "optional"), arch)
    End Function

    <Fact>
    Public Sub CheckMSonArchThresholds()
        Dim f As New Adapt()
        ' Thrust per weight times the engines left after one fails must exceed 0.11.
        Assert.False(Supports(f, "engine-failure-takeoff", Engine(f, "16500", "2", "150000")))
        Assert.True(Supports(f, "engine-failure-takeoff", Engine(f, "16600", "2", "150000")))
        ' With a single engine none is left after a failure, so even 90000 of thrust gives 0.
        Assert.False(Supports(f, "engine-failure-takeoff", Engine(f, "90000", "1", "150000")))
        ' Climb ratios: 0.2 is a low but not a high climb rate; 0.3 is both; 0.1 is neither.
        Dim ratio02 = Engine(f, "15000", "2", "150000")
        ' ratio02 is 15000 × 2 / 150000 = 0.2; the cases below use 22500 for 0.3 and 7500 for 0.1.
        Assert.True(Supports(f, "lowclimbrate", ratio02))
        Assert.False(Supports(f, "highclimbrate", ratio02))
        Assert.True(Supports(f, "highclimbrate", Engine(f, "22500", "2", "150000")))
        Assert.False(Supports(f, "lowclimbrate", Engine(f, "7500", "2", "150000")))
        ' Take-off is always supported; a name the check does not know never is.
        Assert.True(Supports(f, "take-off", ratio02))
        Assert.False(Supports(f, "hover", ratio02))
    End Sub

    ''' <summary>
    ''' Takes name and cost pairs, so parts must have an even length; each instance has no component
    ''' type and is keyed by its pair's index 0, 2, 4 and so on.
    ''' </summary>
    Private Shared Function WithParts(f As Adapt, ParamArray parts() As String) As Architecture
        Dim arch As New Architecture(f)
        For i = 0 To parts.Length - 1 Step 2
            Dim inst As New PComponentInst(parts(i), Nothing)
            inst.AddParam(New PParamInst(New PParam("cost", "int"), parts(i + 1)))
            arch._components.Add(CUInt(i), inst)
        Next
        Return arch
    End Function

    <Fact>
    Public Sub SWCostChargesOnlyTheComponentsAdded()
        Dim f As New Adapt()
        Dim small = WithParts(f, "Core", "0", "Fan", "100")
        Dim large = WithParts(f, "Core", "0", "Fan", "999", "Tank", "40")
        ' Only Tank, which small lacks, is charged its 40; Fan's rise from 100 to 999 adds
        ' nothing.
        Assert.Equal(40, Architecture.SWCost(small, large))
        ' Going from large to small adds no component, so nothing is charged even though Tank goes
        ' away.
        Assert.Equal(0, Architecture.SWCost(large, small))
    End Sub

    <Fact>
    Public Sub EpsArchitectureLineMayEndWithASemicolon()
        Dim arch As New Architecture(New SharedCompInsts())
        ' Two groups separated by ';' plus a trailing ';' must still give two entries, so the
        ' empty piece after the last separator adds none.
        arch.EPS_ParseArch("a:genX, ctrlX, posA; genY, ctrlY, posB;")
        Assert.Equal(2, Member(arch, "_gcls").Count)
    End Sub

    <Fact>
    Public Sub ComponentFileRelationsKeepTheirOperator()
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "Pump.xml")
        ' The file goes to the shared temp folder and is overwritten on every run.
        IO.File.WriteAllText(file, "<EOConceptProjectItem><Name>Pump</Name><Relations><Relation><OutputParameter name=""flow""/>" &
                             "<ComparisonOperatorType>Equal</ComparisonOperatorType><ExpressionText>3;</ExpressionText></Relation></Relations></EOConceptProjectItem>")
        ' The Equal operator is written as '=' between the output parameter and the expression,
        ' and the expression's trailing ';' is dropped.
        Assert.Equal("flow=3", New PComponent(file, New Adapt())._ruleList.Single().constraint)
    End Sub
End Class
