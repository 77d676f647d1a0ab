Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' Form that loads components, architectures and mission segments, enumerates mission combinations
''' and scores each architecture. Loaders append to the shared lists, so ResetData runs before each
''' load.
''' </summary>
Public Class Adapt
    Private archSheetFilename As String = "ArchOutputSheet.txt"
    Private _generatorFilename As String = "generator.plkdeoconcept"
    Private _loadFilename As String = "load.plkdeoconcept"
    Private _connectionFilename As String = "connection.plkdeoconcept"

    Private _archmissionsFilename As String = "archmissions.txt"
    Private _numOfArchsFilename As String = "TotalNumOfArchitectures.txt"
    Private _flowtypeFilename As String = "AMPLOutput_Flows.txt"
    Private _deviceFilenamePrefix As String = "AMPLOutput_NT"
    Private _archFilenamePrefix As String = "AMPLOutput_LT"
    Private _deviceTableFilename As String = "AMPLOutput_Devices.txt"

    Private _xmlServiceReqFilename As String = "AdaptSR.xml"
    Private _xmlPlatformFilename As String = "engineplatform.xml"
    Private _xmlMissionFilename As String = "missions.xml"
    Private _xmlArchitecturesFilename As String = "architectures.xml"

    '######## Parameters provided by RFI #############
    Private _costThreshold As UInt32 = 800000

    'Actually output ######################
    Private _missionsFilename As String = "missions.txt"
    Public _components As List(Of PComponent) = New List(Of PComponent)
    Private ruleNum As UInt32 = 1
    Private premiseVarNum As UInt32 = 1
    Private unhandledRules As UInt32 = 0
    Private _sharedcomponents As SharedCompInsts = New SharedCompInsts
    Public _archs As List(Of Architecture) = New List(Of Architecture)
    Public _missionsegs As List(Of MissionSegment) = New List(Of MissionSegment)
    Public _optionalmissionsegs As List(Of MissionSegment) = New List(Of MissionSegment)

    'now i am adapting ##########
    'Note that _supportedMSCs in archs may over count, if the model supports several missions containing the same required mission segments, e.g. {Requ, Req2, Opt3} and {Req1, Req2, Opt4} may all be counted as one, if mission {Req1, Req2} is "enumerated and selected" by the AdaptConcrete
    Private _allMSCs As List(Of MSCombination) = Nothing
    'supported missions count from algo 2, supported missions based on _missionsegs in "adapt" and missions in archs.
    Private _allMSCsOptionalMissions As Double = 0

    ''' <summary>
    ''' Clears everything a loader fills. _dataFrom and DebugBox are left as they are.
    ''' </summary>
    Private Sub ResetData()
        _components = New List(Of PComponent)
        ruleNum = 1
        premiseVarNum = 1
        unhandledRules = 0
        _sharedcomponents = New SharedCompInsts
        _archs = New List(Of Architecture)
        _missionsegs = New List(Of MissionSegment)
        _optionalmissionsegs = New List(Of MissionSegment)
        _allMSCs = Nothing
        _allMSCsOptionalMissions = 0
    End Sub


    ' ################ XML #################

    Private Sub XMLReadInComponents()
        Dim xmlPlatform As XmlDocument = New XmlDocument
        xmlPlatform.Load(_xmlPlatformFilename)
        XMLReadInComponentsFromXmlDoc(xmlPlatform)

    End Sub

    Private Sub XMLReadInComponentsFromXmlDoc(ByRef xmlPlatform As XmlDocument)

        Dim compositeArguments As XmlNodeList
        compositeArguments = xmlPlatform.GetElementsByTagName("composite_argument")
        If compositeArguments Is Nothing Then
            MessageBox.Show("Platform not found")
            Exit Sub
        End If
        Dim platformComposite As XmlNode
        Dim platformCompositeTypeAttr As XmlAttribute
        ' Only the first composite_argument in the document is checked for type platform.
        platformComposite = compositeArguments.Item(0)
        platformCompositeTypeAttr = platformComposite.Attributes("type")
        If platformCompositeTypeAttr Is Nothing Then
            MessageBox.Show("Platform not found")
            Exit Sub
        End If
        If Not platformCompositeTypeAttr.Value.ToString.Equals("platform", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Platform not found")
            Exit Sub
        End If

        Dim platformComponents As XmlNodeList
        ' Components are taken from every component element in the whole document, not only those
        ' under the platform composite.
        platformComponents = xmlPlatform.GetElementsByTagName("component")

        Dim ithComponent As PComponent
        For i = 0 To platformComponents.Count - 1
            Dim ithNode As XmlNode = platformComponents.Item(i)
            ithComponent = New PComponent(ithNode)

            _components.Add(ithComponent)
        Next
    End Sub

    Private Sub XMLReadInMissions()
        Dim xmlMissions As XmlDocument = New XmlDocument
        xmlMissions.Load(_xmlMissionFilename)
        XMLReadInMissionsFromXmlDoc(xmlMissions)
    End Sub

    Private Sub XMLReadInMissionsFromXmlDoc(ByRef xmlMissions As XmlDocument)
        Dim compositeArguments As XmlNodeList = xmlMissions.GetElementsByTagName("composite_argument")
        If compositeArguments Is Nothing Then
            MessageBox.Show("Missions not found")
            Exit Sub
        End If
        Dim missionsComposite As XmlNode = compositeArguments.Item(0)
        Dim missionsCompositeTypeAttr As XmlAttribute = missionsComposite.Attributes("type")
        If missionsCompositeTypeAttr Is Nothing Then
            MessageBox.Show("Missions not found")
            Exit Sub
        End If
        If Not missionsCompositeTypeAttr.Value.ToString.Equals("missions", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Missions not found")
            Exit Sub
        End If
        ' Every child of the first composite becomes a segment, in document order. That order
        ' decides the EnumUnit grouping.
        Dim missions As XmlNodeList = missionsComposite.ChildNodes
        Dim missionsegment As MissionSegment
        For i = 0 To missions.Count - 1
            Dim ithNode As XmlNode = missions.Item(i)
            missionsegment = New MissionSegment(ithNode)
            _missionsegs.Add(missionsegment)
            If Not missionsegment.IsRequired Then
                _optionalmissionsegs.Add(missionsegment)
            End If
        Next
    End Sub
    Private Sub XMLReadInArchitectures()
        Dim xmlArchs As XmlDocument = New XmlDocument
        xmlArchs.Load(_xmlArchitecturesFilename)
        XMLReadInArchitecturesFromXmlDoc(xmlArchs)
    End Sub
    Private Sub XMLReadInArchitecturesFromXmlDoc(ByRef xmlArchs As XmlDocument)
        Dim compositeArguments As XmlNodeList = xmlArchs.GetElementsByTagName("composite_argument")
        If compositeArguments Is Nothing Then
            MessageBox.Show("Architectures not found")
            Exit Sub
        End If
        Dim archsComposite As XmlNode = compositeArguments.Item(0)
        Dim archsCompositeTypeAttr As XmlAttribute = archsComposite.Attributes("type")
        If archsCompositeTypeAttr Is Nothing Then
            MessageBox.Show("Architectures not found")
            Exit Sub
        End If
        ' Either type name is accepted, and only the first composite_argument is examined.
        If Not archsCompositeTypeAttr.Value.ToString.Equals("optimized_architecture_set", StringComparison.OrdinalIgnoreCase) And _
          Not archsCompositeTypeAttr.Value.ToString.Equals("architectures", StringComparison.OrdinalIgnoreCase) Then
            MessageBox.Show("Architectures not found")
            Exit Sub
        End If
        Dim architectures As XmlNodeList = archsComposite.ChildNodes
        Dim ithArch As Architecture

        For i = 0 To architectures.Count - 1
            Dim ithNode As XmlNode = architectures.Item(i)
            ithArch = New Architecture(ithNode, Me)
            _archs.Add(ithArch)
        Next
    End Sub

    Private Sub ReadXMLFiles()
        XMLReadInComponents()
        XMLReadInArchitectures()
        XMLReadInMissions()

    End Sub

    'SOA
    Private Sub SOAReadInData()
        ' Same order as ReadXMLFiles.
        SOAReadInComponents()
        SOAReadInArchitectures()
        SOAReadInMissions()
    End Sub

    Private Sub SOAReadInComponents()
        Dim xmlDoc As XmlDocument = New XmlDocument
        xmlDoc.LoadXml("<service-request name=""GetPlatform"" id=""1""><protocol URI=""rmi://localhost/repository""/><client URI=""localhost/adapt""/><service-arguments><argument name=""platform"" type=""string"" value=""engine""/><argument name=""level"" type=""integer"" value=""0""/></service-arguments></service-request>")
        Dim infoElement As XmlElement = xmlDoc.DocumentElement
        ' The reply is parsed by the same reader as the XML file, so it must use the same
        ' composite_argument layout.
        NeutrinoServer.Send(infoElement, "rmi://localhost/repository")
        ' Each request waits a fixed 2 seconds on the UI thread before reading the reply, and the
        ' form does not respond during the wait.
        Threading.Thread.Sleep(2000)
        Dim replyDoc As XmlDocument = NeutrinoServer.Recv()
        XMLReadInComponentsFromXmlDoc(replyDoc)

    End Sub

    Private Sub SOAReadInArchitectures()
        Dim xmlDoc As XmlDocument = New XmlDocument
        xmlDoc.LoadXml("<service-request name=""GetArchitectures"" id=""1""><protocol URI=""rmi://localhost/repository""/><client URI=""localhost/adapt""/><service-arguments> <argument name=""platform"" type=""string"" value=""engine""/> <argument name=""level"" type=""integer"" value=""0""/> <argument name=""mode"" type=""string"" value=""all-in-one""/></service-arguments></service-request>")
        Dim infoElement As XmlElement = xmlDoc.DocumentElement
        NeutrinoServer.Send(infoElement, "rmi://localhost/repository")
        Threading.Thread.Sleep(2000)
        Dim replyDoc As XmlDocument = NeutrinoServer.Recv()
        XMLReadInArchitecturesFromXmlDoc(replyDoc)

    End Sub

    Private Sub SOAReadInMissions()
        Dim xmlDoc As XmlDocument = New XmlDocument
        xmlDoc.LoadXml("<service-request name=""GetMission"" id=""1""><protocol URI=""rmi://localhost/repository""/><client URI=""localhost/adapt""/><service-arguments> <argument name=""mission"" type=""string"" value=""missions""/></service-arguments></service-request>")
        Dim infoElement As XmlElement = xmlDoc.DocumentElement
        NeutrinoServer.Send(infoElement, "rmi://localhost/repository")
        Threading.Thread.Sleep(2000)
        Dim replyDoc As XmlDocument = NeutrinoServer.Recv()
        XMLReadInMissionsFromXmlDoc(replyDoc)

    End Sub

    Private Sub SOAReply()

    End Sub

    ' ################ TXT ##################

    Private Sub ReadTXTFile()
        ' Components are read first because device lines look up component types by name, and
        ' PrepareCostCalculation needs the loaded component list.
        ReadInComponents()
        PrepareCostCalculation()
        ReadInArchitectures()
        ReadInMissions()
    End Sub


    Private Sub ReadInArchitectures()
        Dim archNum As StreamReader = New StreamReader(_numOfArchsFilename)
        ' Val reads the leading number of the first line. Non-numeric text gives 0, and then no
        ' architectures are read.
        Dim numOfArchs As UInt32 = Val(archNum.ReadLine)
        archNum.Close()
        Dim archFileName As String = Nothing
        Dim deviceFileName As String = Nothing
        ' Files are numbered from 1. For example, 2 architectures read AMPLOutput_NT1.txt,
        ' AMPLOutput_LT1.txt, AMPLOutput_NT2.txt and AMPLOutput_LT2.txt.
        For archIndex As UInt32 = 1 To numOfArchs
            Dim ithArch As New Architecture(Me)
            'device= "AMPLOutput_NT", arch="AMPLOutput_LT"
            deviceFileName = _deviceFilenamePrefix + archIndex.ToString + ".txt"
            archFileName = _archFilenamePrefix + archIndex.ToString + ".txt"
            Dim deviceFile As StreamReader = New StreamReader(deviceFileName)
            While deviceFile.Peek() >= 0
                Dim ln As String = deviceFile.ReadLine
                Dim devInfoStrs() As String = ln.Split((":," & vbTab).ToCharArray())

                '1 : CORE(Dirs = {} , cost =  2 );
                If devInfoStrs.Length > 1 Then
                    'finding the component type for this component instance
                    Dim compTypeName As String = devInfoStrs(1).Trim
                    ' Field 0 is the instance number used as the key, field 1 is the type name,
                    ' and later fields are name=value pairs. Lines with no ':', ',' or tab are
                    ' skipped.
                    Dim compInstance As New PComponentInst(compTypeName, FindComponentType(compTypeName))

                    For parami As UInt32 = 2 To devInfoStrs.Length - 1
                        'find the PParam object contained in this component type, according to name
                        Dim pType As PParam = ParseParamType(compInstance, devInfoStrs(parami).Trim)
                        If pType IsNot Nothing Then 'if null, the PParametes might not be useful for other parts in the process, then no need to instantiate it.
                            Dim pValue As String = ParseParamValue(devInfoStrs(parami)).Trim
                            Dim pInstance As New PParamInst(pType, pValue)
                            compInstance.AddParam(pInstance)
                        End If
                    Next
                    ithArch._components.Add(Val(devInfoStrs(0).Trim), compInstance)
                End If
            End While
            deviceFile.Close()

            Dim archFile As StreamReader = New StreamReader(archFileName)
            ' The first line of each flow file is a header.
            archFile.ReadLine()
            While archFile.Peek() >= 0
                Dim ln As String = archFile.ReadLine
                ' Splitting on single spaces leaves empty strings that count toward cols.Length.
                ' "1   2   1" gives origin 1, destination 2 and flow type 1, but "1 2 1" has only
                ' 3 fields and is skipped.
                Dim cols() As String = ln.Split((" " & vbTab).ToCharArray)
                'flows col.length>=4
                If cols.Length >= 4 Then
                    'this     1         2         1
                    Dim flow As New Flow
                    flow.Origin = Val(Utility.FindFirstNonEmptyString(cols))
                    flow.Destination = Val(Utility.FindSecondNonEmptyString(cols))
                    flow.FlowType = Val(Utility.FindNthNonEmptyString(cols, 3))
                    ithArch._flows.Add(flow)
                End If
            End While
            archFile.Close()

            _archs.Add(ithArch)
        Next
    End Sub

    'example comp
    '10 : NT.ENGINE(shaftpower = 100, shaft0 = 100) in LT.PROPULSIONSYSTEM'
    Private Function ParseComponentLine(ByVal compLine As String) As PComponentInst
        ' Splits on ':' and ','. Field 1 is looked up untrimmed as the type name, and every later
        ' field must contain '='.
        Dim compInfoStrs() As String = compLine.Split(":,".ToCharArray())
        'div Tk into instancenumber and kinddecl
        Dim compInst As PComponentInst

        'defining the kind decl of the component
        Dim compKind As PComponent = FindComponentType(compInfoStrs(1))
        compInst = New PComponentInst(compInfoStrs(0), compKind)
        '------------------------
        'Architecture is the owner of the components
        For paramStartTk As UInt32 = 2 To compInfoStrs.Length - 1

            'add parameters of the component
            'Get the parameter type (PParam) of this component
            Dim paramType As PParam = ParseParamType(compInst, compInfoStrs(paramStartTk))
            'Get the parameter value (PParamInst) for this component
            Dim paramValue As String = ParseParamValue(compInfoStrs(paramStartTk))
            'Instantiate the parameter
            Dim param As New PParamInst(paramType, paramValue)
            'Add the parameter instance into the dictionary in this component
            compInst.AddParam(param)
        Next

        Return compInst

    End Function

    'paramlistTk on each part is: paramName=ParamValue
    Public Function ParseParamValue(ByVal compLineTk As String) As String
        'Value part, substitute the syndrom = ( EqualSign
        Dim paramLineSplitByEq() As String = compLineTk.Split("=".ToCharArray())
        ' Returns the text between the first and second '=', so "a = b = c" gives " b ". A token
        ' with no '=' throws IndexOutOfRangeException.
        Return paramLineSplitByEq(1)
    End Function
    Public Function ParseParamType(ByRef comp As PComponentInst, ByVal compLineTk As String) As PParam
        Dim paramLineSplitByEq() As String = compLineTk.Split("=".ToCharArray())
        ' Matches the text before the first '=', trimmed, against the type's parameters ignoring
        ' case. Returns Nothing when none matches.
        ParseParamType = FindPParamTypeByName(comp, paramLineSplitByEq(0).Trim)
    End Function
    Public Function FindPParamTypeByName(ByRef compi As PComponentInst, ByVal pname As String) As PParam
        Dim ithComp As PComponent = compi.ComponentType
        For Each param As PParam In ithComp._paramList
            If (String.Compare(param._name, pname, True) = 0) Then
                Return param
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first type whose name matches ignoring case. When none matches, the function
    ''' ends without Return and yields Nothing.
    ''' </summary>
    Public Function FindComponentType(ByVal compName As String) As PComponent
        For Each pcomp As PComponent In _components
            If (String.Compare(compName, pcomp._name, True) = 0) Then
                Return pcomp
            End If
        Next
        'not found will return nothing
    End Function

    Private Sub ReadInMissions()
        Dim missionFile As StreamReader = New StreamReader(_missionsFilename)
        Dim missionSeg As MissionSegment
        Try
            While missionFile.Peek() >= 0
                Dim missionLine As String = missionFile.ReadLine
                ' Each line needs at least four fields separated by ':' or ','. Field 0 is ignored,
                ' fields 1 and 2 go to the constructor, and field 3 is the benefit. A blank line
                ' throws IndexOutOfRangeException.
                Dim cols() As String = missionLine.Split(":,".ToCharArray)
                missionSeg = New MissionSegment(cols(1).Trim, cols(2).Trim)
                missionSeg.Benefit = Val(cols(3).Trim)
                Me._missionsegs.Add(missionSeg)
                If Not missionSeg.IsRequired Then
                    _optionalmissionsegs.Add(missionSeg)
                End If
            End While
        Finally
            missionFile.Close()
        End Try

    End Sub

    Private Sub ReadInComponents()
        'read in deviceType file
        Dim deviceFile As StreamReader = New StreamReader(_deviceTableFilename)
        Dim newComp As PComponent
        Try
            While deviceFile.Peek() >= 0
                Dim ln As String = deviceFile.ReadLine
                ' Fields are split on every single space or tab, so the type name must be the second
                ' field with exactly one separator before it, e.g. "3 fan".
                Dim cols() As String = ln.Split((" " & vbTab).ToCharArray)

                newComp = New PComponent(Me)
                newComp._name = cols(1).Trim
                ' Every component type gets a cost parameter, whatever its name.
                Dim costParam As New PParam("cost", "int") 'defined in grammar file
                newComp._paramList.Add(costParam)

                'hacking add some more parameters to the core component
                If String.Compare(newComp._name, "core", True) = 0 Then
                    ' These parameters are the ones CheckMSonArch reads from the core instance.
                    ' ReadInArchitectures skips any device value whose name the type does not declare.
                    Dim weightParam As New PParam("aircraftweight", "double") 'defined in grammar file
                    newComp._paramList.Add(weightParam)
                    Dim fuelparam As New PParam("totalfuel", "double")
                    newComp._paramList.Add(fuelparam)
                    Dim Mparam As New PParam("M_in", "double")
                    newComp._paramList.Add(Mparam)
                    Dim tsfcparam As New PParam("TSFC", "double")
                    newComp._paramList.Add(tsfcparam)
                    Dim thrustParam As New PParam("Thrust_Takeoff_Req", "int")
                    newComp._paramList.Add(thrustParam)
                    Dim numEngParam As New PParam("NumEngines", "int")
                    newComp._paramList.Add(numEngParam)

                End If

                _components.Add(newComp)
                '--------------end of hacking
            End While
        Finally
            deviceFile.Close()
        End Try

    End Sub

    Public Sub AddToCompList(ByRef comp As PComponent)
        _components.Add(comp)
    End Sub

    '##################################################

    '_missionsegs , _archs
    Private Sub ReportInputs()
        ' Recomputes every architecture's _missionsegments from CheckMSonArch, replacing whatever
        ' a loader stored there.
        UpdateMissionsInArchs()
        Dim msg As String

        msg = "Total: " + _components.Count.ToString + " component types," + _
                _archs.Count.ToString + " architectures," + _
                _missionsegs.Count.ToString + " mission segments."
        DebugBox.Items.Add(msg)
        DebugBox.Items.Add("Select Algorithm and press the button...")

    End Sub
    'end of ReportInputs
    '###################################################################
    'new algo assuming that the archs are already to be switched ON/OFF by the models

    Private Sub Main_NewAlgo_old()

        UpdateSupportedMSCsInArchs()

        DebugBox.Items.Add("Total Missions=" + _allMSCs.Count.ToString)

        '2nd run to select best arch from the set.
        DebugBox.Items.Add("")
        ' Required combinations are all those not counted as optional. This variant also scores 0
        ' whenever the best architecture covers fewer of them.
        Dim requiredMissionsNum As Double = _allMSCs.Count - _allMSCsOptionalMissions
        Dim archIndex As UInt32 = 1

        For Each arch As Architecture In _archs
            Dim adaptibility As Double
            DebugBox.Items.Add("Architecture " + archIndex.ToString)

            DebugBox.Items.Add(" Supported req missions: " + arch.algo2supportedReqMissions.ToString + ", optional missions: " + arch.algo2supportedOptionalMissons.ToString)

            Dim bestarch As Architecture = LeastCostMaxMissionsArchs(arch, _costThreshold)
            Dim swcost As Integer
            If bestarch Is Nothing Then
                adaptibility = 0
            Else
                swcost = Architecture.SWCost(arch, bestarch)
                If bestarch.algo2supportedReqMissions + bestarch.algo2supportedOptionalMissons = _allMSCs.Count Then
                    '-files in best arch support all the missions
                    If swcost = 0 Then
                        adaptibility = 1
                    Else
                        adaptibility = 1 - Convert.ToDouble(swcost) / 2 / Convert.ToDouble(_costThreshold)
                    End If
                ElseIf bestarch.algo2supportedReqMissions < requiredMissionsNum Then
                    'req missions coverage less than the original files 
                    adaptibility = 0
                ElseIf bestarch.algo2supportedOptionalMissons = 0 Then
                    'no extra missions are supported with the best possible arch. //in this case, because this arch still supports all_req missions, swcost must be 0
                    adaptibility = 0

                Else
                    adaptibility = Convert.ToDouble(bestarch.algo2supportedOptionalMissons) / 2 / Convert.ToDouble(_allMSCsOptionalMissions)
                End If
            End If
            Dim bestArchDetailList As String
            If bestarch Is Nothing Then
                bestArchDetailList = " No best arch found"
            Else
                bestArchDetailList = " Best arch with tolerable extra cost: support required=" + bestarch.algo2supportedReqMissions.ToString + ", opt=" + bestarch.algo2supportedOptionalMissons.ToString
            End If

            DebugBox.Items.Add(bestArchDetailList)
            DebugBox.Items.Add(" SWCost: " + swcost.ToString)

            DebugBox.Items.Add("Adaptibility: " + CStr(adaptibility))
            DebugBox.Items.Add("")

            archIndex += 1
        Next

    End Sub
    Private Sub Main_NewAlgo()

        UpdateSupportedMSCsInArchs()

        ' _allMSCs is set by the call above, so Count is never taken on Nothing here.
        DebugBox.Items.Add("Total Missions=" + _allMSCs.Count.ToString)

        '2nd run to select best arch from the set.
        DebugBox.Items.Add("")
        Dim archIndex As UInt32 = 1

        For Each arch As Architecture In _archs
            Dim adaptibility As Double
            ' Architectures without a positive id are labelled by their 1-based position instead.
            If arch.id <= 0 Then
                DebugBox.Items.Add("Architecture " + archIndex.ToString)
            Else
                DebugBox.Items.Add("Architecture " + arch.id.ToString)
            End If

            DebugBox.Items.Add(" Supported req missions: " + arch.algo2supportedReqMissions.ToString + ", optional missions: " + arch.algo2supportedOptionalMissons.ToString)

            Dim bestarch As Architecture = LeastCostMaxMissionsArchs(arch, _costThreshold)
            Dim swcost As Integer
            If bestarch Is Nothing Then
                adaptibility = 0
            Else
                swcost = Architecture.SWCost(arch, bestarch)
                ' Full coverage at zero cost scores 1. Full coverage with a switch cost scores 1 -
                ' swcost / 2 / threshold; for example, 200000 against 800000 gives 0.875. Because
                ' swcost never exceeds the threshold, that score stays between 0.5 and 1. Partial
                ' coverage scores half the optional share, so 3 of 6 optional missions gives 0.25.
                If bestarch.algo2supportedReqMissions + bestarch.algo2supportedOptionalMissons = _allMSCs.Count Then
                    '-files in best arch support all the missions
                    If swcost = 0 Then
                        adaptibility = 1
                    Else
                        adaptibility = 1 - Convert.ToDouble(swcost) / 2 / Convert.ToDouble(_costThreshold)
                    End If
                ElseIf bestarch.algo2supportedOptionalMissons = 0 Then
                    'no extra missions are supported with the best possible arch. //in this case, because this arch still supports all_req missions, swcost must be 0
                    adaptibility = 0
                Else
                    adaptibility = Convert.ToDouble(bestarch.algo2supportedOptionalMissons) / 2 / Convert.ToDouble(_allMSCsOptionalMissions)
                End If
            End If
            Dim bestArchDetailList As String
            If bestarch Is Nothing Then
                bestArchDetailList = " No best arch found"
            Else
                bestArchDetailList = " Best arch with tolerable extra cost: support required=" + bestarch.algo2supportedReqMissions.ToString + ", opt=" + bestarch.algo2supportedOptionalMissons.ToString
            End If

            DebugBox.Items.Add(bestArchDetailList)
            DebugBox.Items.Add(" SWCost: " + swcost.ToString)

            DebugBox.Items.Add("Adaptibility: " + CStr(adaptibility))
            DebugBox.Items.Add("")

            archIndex += 1
        Next
        'launch cost analysis
        LaunchCostCalculation()
    End Sub

    Private Function LeastCostMaxMissionsArchs(ByRef arch As Architecture, ByVal costThreshold As UInt32) As Architecture
        Dim archsWithinCostThreshold As Dictionary(Of Architecture, UInt32) = FindArchsWithinCostThresholdWithMaxMissions(arch, _costThreshold)
        ' Reached only when no candidate, not even arch itself, is within the threshold.
        If archsWithinCostThreshold.Count = 0 Then
            Return Nothing
        End If

        Dim bestArch As Architecture = Nothing
        Dim minArchCost As Double = System.Double.MaxValue
        For Each archcost As KeyValuePair(Of Architecture, UInt32) In archsWithinCostThreshold
            ' Strict less-than keeps the first cheapest architecture enumerated when several share
            ' the lowest cost.
            If archcost.Value < minArchCost Then
                minArchCost = archcost.Value
                bestArch = archcost.Key
            End If
        Next

        Return bestArch
    End Function

    Private Sub UpdateSupportedMSCsInArchs_old()
        GenAllMSCSpace()
        For Each arch As Architecture In _archs
            arch._supportedMSCs = EnumAllMSCsFromMissionSegSet(arch._missionsegments._msCombinations)
            arch.algo2supportedReqMissions = 0
            arch.algo2supportedOptionalMissons = 0
            For Each msc As MSCombination In arch._supportedMSCs
                'it supports at least req mission in allMSC. which means this set support both requ, optional mission of this section and all requ missions of other section.
                'in my problem it is ok but this is not a accurate novel way to calculate the adaptibility.
                'better way: if it contains all missions of at least one enumerated template in allMSCs
                If MSCsContain1MSC(_allMSCs, msc) Then
                    If msc._isRequired Then
                        arch.algo2supportedReqMissions += 1
                    Else
                        arch.algo2supportedOptionalMissons += 1
                    End If
                End If
            Next
        Next

    End Sub


    Private Sub UpdateSupportedMSCsInArchs()
        ' _allMSCs is rebuilt on every run, and the XML path lists each mission in DebugBox again
        ' each time.
        GenAllMSCSpace()
        For Each arch As Architecture In _archs
            'updating arch supported missions to be just missions contained in supported files
            arch.FindAllSupportedMissions(_allMSCs)
            arch.algo2supportedReqMissions = 0
            arch.algo2supportedOptionalMissons = 0
            ' The counters are zeroed just above so repeated runs do not accumulate. Only
            ' combinations that also appear in _allMSCs are counted, split by their _isRequired
            ' flag.
            For Each msc As MSCombination In arch._supportedMSCs
                'it supports at least req mission in allMSC. which means this set support both requ, optional mission of this section and all requ missions of other section.
                'in my problem it is ok but this is not a accurate novel way to calculate the adaptibility.
                'better way: if it contains all missions of at least one enumerated template in allMSCs
                If MSCsContain1MSC(_allMSCs, msc) Then
                    If msc._isRequired Then
                        arch.algo2supportedReqMissions += 1
                    Else
                        arch.algo2supportedOptionalMissons += 1
                    End If
                End If
            Next
        Next

    End Sub


    ''' <summary>
    ''' True when allMSC holds a combination with the same segments as msc in the same order.
    ''' </summary>
    Private Function MSCsContain1MSC(ByRef allMSC As List(Of MSCombination), ByRef msc As MSCombination) As Boolean
        Dim nmsinmsc As Integer = msc._msCombinations.Count
        'compMSCs nmsinmcs =3
        For Each templateMSC As MSCombination In allMSC
            ' Sizes are compared first so the positional loop never indexes past either list.
            If templateMSC._msCombinations.Count <> nmsinmsc Then
                Continue For
            End If

            Dim notEqual As Boolean = False
            Dim i As UInt32 = 0
            ' Segments are compared position by position. The same set listed in another order
            ' does not match.
            While Not notEqual And i < nmsinmsc
                If msc._msCombinations(i).Equals(templateMSC._msCombinations(i)) Then
                    i += 1
                Else
                    notEqual = True
                End If
            End While
            If Not notEqual Then
                Return True
            End If
        Next

        Return False
    End Function


    ''' <summary>
    ''' Builds one combination for each true/false choice over MSset that CreateMSC accepts. MSset
    ''' must hold at least one segment, because the recursion starts at its count and counts down to
    ''' 1.
    ''' </summary>
    Public Shared Function EnumAllMSCsFromMissionSegSet(ByRef MSset As List(Of MissionSegment)) As List(Of MSCombination)
        Dim allMSCs As New List(Of MSCombination)
        Dim msc As MSCombination
        Dim sizeOfMSSet As Integer = MSset.Count
        Dim enumMissionSegs As New List(Of Boolean)
        ' The loop runs to sizeOfMSSet inclusive, so the flag list has one more entry than MSset.
        ' The recursion only sets indices 0 to sizeOfMSSet - 1, so the extra flag stays False and
        ' CreateMSC never reads MSset past its end.
        For i As Integer = 0 To sizeOfMSSet
            enumMissionSegs.Add(False)
        Next
        GenMSCRecursiveRoutine(sizeOfMSSet, enumMissionSegs, MSset, allMSCs)

        'this list contains all subsets (non-repeated) of missionsegs
        Return allMSCs
    End Function


    Private Sub GenAllMSCSpace()
        ' Only XML input uses EnumUnit grouping. TXT and SOA input take the power-set enumeration
        ' of all segments, even though SOA replies are XML too.
        If Not _dataFrom.Equals("XML") Then
            GenAllMSCSpaceWithOldData()
            Exit Sub
        End If

        'LTL encoding of _missionsegs is using EnumUnit to show if some are in a group while others are not in a group. if not in a group, they should all be enumerated independently
        'if "in a group" missions are grouped into a mission segment of multiple missions
        'if "not in a group" then the missions are enumunit to e.g [ {A, B} AND { C or D} AND {E} ]
        'where {A, B} AND {C, D} return 4 mscs for the A, B, C, D
        'while {A, B} AND {C} and {D} returns 8 MSCs for A, B, C, D.
        'In this case we use MSCsByGroup List(of MSCombination) and enumerate from there.

        '1 determine whether a group mission contains a requ mission, can determine | if the first mission in it is required, then other missions in the group are required. i.e. two mission segments can only be in the same group if one is requred one is optional
        'alternative determination if the first mission is required, if one mission is required, the group is required.
        Dim MSCsByGroup As New List(Of MSCombination) ' missioins are group only if their EnumUnit>0, EnumUnit is the group indicator which is same for all missions in the group
        For Each ms As MissionSegment In _missionsegs
            ' A segment opens a new group whenever its EnumUnit exceeds the number of groups so
            ' far; otherwise it joins group EnumUnit - 1. Group positions match EnumUnit only when
            ' units first appear as 1, 2, 3 in order. An EnumUnit of 0 or below indexes position
            ' -1 and throws.
            If ms.EnumUnit > MSCsByGroup.Count Then ' add a new item into MSCsByGroup
                Dim msc As New MSCombination()
                msc.Add(ms)
                MSCsByGroup.Add(msc)
            Else
                MSCsByGroup(ms.EnumUnit - 1).Add(ms)
            End If
        Next
        'so far all the mission segments have been grouped into MSCsByGroup, 

        _allMSCs = New List(Of MSCombination)
        'the selection of each enumunit is indicated in groupMSC
        Dim groupSelection As New List(Of Integer)
        ' Filled with 1 only to give the list one slot per group. The recursion overwrites every
        ' slot before it is read.
        For i As Integer = 1 To MSCsByGroup.Count
            groupSelection.Add(1)
        Next
        'enumerate the combinations of groups and EnumGroupedMissionSegmentsRecursive can enumerate all the combinations of missions
        EnumGroupedMissionSegmentsRecursive(1, groupSelection, MSCsByGroup, _allMSCs)
        _allMSCsOptionalMissions = 0
        'count all the optional missions in _allmscs
        Dim missionNo As Integer = 1
        ' Every combination whose _isRequired is False adds to this total, which is the
        ' denominator of the optional-mission share in the adaptability score.
        For Each msc As MSCombination In _allMSCs
            Dim mscStr As String = "Mission " + missionNo.ToString + ": " + DisplayMission(msc)
            DebugBox.Items.Add(mscStr)
            If Not msc._isRequired Then
                _allMSCsOptionalMissions += 1
            End If
            missionNo += 1
        Next
    End Sub

    ''' <summary>
    ''' Example: required segments A and B give "A , B : required".
    ''' </summary>
    Private Function DisplayMission(ByRef mission As MSCombination) As String
        'display missions
        Dim mscStr As String = ""
        For Each ms As MissionSegment In mission._msCombinations
            If String.IsNullOrEmpty(mscStr) Then
                mscStr = ms.Name + " "
            Else
                mscStr += ", " + ms.Name + " "
            End If
        Next
        If mission._isRequired Then
            mscStr += ": required"
        Else
            mscStr += ": optional"
        End If

        Return mscStr

    End Function

    Private Sub GenAllMSCSpaceWithOldData()

        _allMSCs = EnumAllMSCsFromMissionSegSet(_missionsegs)

        _allMSCsOptionalMissions = 0
        For Each msc As MSCombination In _allMSCs
            If Not msc._isRequired Then
                _allMSCsOptionalMissions += 1
            End If
        Next
    End Sub


    ''' <summary>
    ''' Builds the product of one segment per group. With group sizes 2 and 3 this adds 6
    ''' combinations, each holding one segment from group 1 followed by one from group 2. enumUnitNo
    ''' is 1-based: the last group adds results and earlier groups recurse. An empty MSByGroup
    ''' throws ArgumentOutOfRangeException in the Else branch.
    ''' </summary>
    Private Shared Sub EnumGroupedMissionSegmentsRecursive(ByVal enumUnitNo As Integer, ByRef msgroupSelection As List(Of Integer), ByRef MSByGroup As List(Of MSCombination), ByRef allMSCs As List(Of MSCombination))
        If enumUnitNo = MSByGroup.Count Then
            For selection As Integer = 1 To MSByGroup(enumUnitNo - 1)._msCombinations.Count
                msgroupSelection(enumUnitNo - 1) = selection
                Dim msc As MSCombination = CreateMSCAccordingToSelection(msgroupSelection, MSByGroup)
                allMSCs.Add(msc)
            Next
        Else
            For selection As Integer = 1 To MSByGroup(enumUnitNo - 1)._msCombinations.Count
                msgroupSelection(enumUnitNo - 1) = selection
                EnumGroupedMissionSegmentsRecursive(enumUnitNo + 1, msgroupSelection, MSByGroup, allMSCs)
            Next
        End If
    End Sub

    Private Shared Function CreateMSCAccordingToSelection(ByRef msgroupSelection As List(Of Integer), ByRef MSByGroup As List(Of MSCombination)) As MSCombination
        Dim msc As New MSCombination

        Dim isAllRequired As Boolean = True
        For group As Integer = 1 To msgroupSelection.Count
            Dim selection As Integer = msgroupSelection(group - 1)
            Dim ms As MissionSegment = MSByGroup(group - 1)._msCombinations(selection - 1)
            msc.Add(ms)
            If Not ms.IsRequired Then
                isAllRequired = False
            End If
        Next
        ' A grouped combination is required only when every selected segment is required. A single
        ' optional segment makes the whole combination optional.
        If Not isAllRequired Then
            msc._isRequired = False
        Else
            msc._isRequired = True
        End If

        Return msc

    End Function
    'generating recurisvely

    Private Shared Sub GenMSCRecursiveRoutine(ByVal mssize As UInt32, ByRef enumMissionSegs As List(Of Boolean), ByRef MSset As List(Of MissionSegment), ByRef allMSCs As List(Of MSCombination))

        ' Each level sets flag mssize - 1 to True and then to False before descending, so n
        ' segments make 2^n calls to CreateMSC. For example, 3 segments give 8 calls: the first
        ' with all three flags True, the last with all False.
        If mssize = 1 Then
            enumMissionSegs(0) = True
            CreateMSC(enumMissionSegs, MSset, allMSCs)
            enumMissionSegs(0) = False
            CreateMSC(enumMissionSegs, MSset, allMSCs)
        Else
            enumMissionSegs(mssize - 1) = True
            GenMSCRecursiveRoutine(mssize - 1, enumMissionSegs, MSset, allMSCs)
            enumMissionSegs(mssize - 1) = False
            GenMSCRecursiveRoutine(mssize - 1, enumMissionSegs, MSset, allMSCs)
        End If
    End Sub


    Private Shared Sub CreateMSC(ByRef enumMissionSegs As List(Of Boolean), ByRef MSset As List(Of MissionSegment), ByRef allMSCs As List(Of MSCombination))

        If Architecture.allFcases(enumMissionSegs) Then
            Exit Sub 'all of them are f's
        End If

        Dim msc As MSCombination = New MSCombination()

        For i = 0 To enumMissionSegs.Count - 1
            If enumMissionSegs.Item(i) Then
                msc.Add(MSset.Item(i))
                ' A combination here is required as soon as any one of its segments is required.
                ' CreateMSCAccordingToSelection uses a different rule for grouped input.
                If MSset.Item(i).IsRequired Then
                    msc._isRequired = True
                End If
            End If
        Next

        allMSCs.Add(msc)
    End Sub


    ''' <summary>
    ''' Narrows the candidates within the threshold to those supporting the most missions in total,
    ''' required plus optional.
    ''' </summary>
    Private Function FindArchsWithinCostThresholdWithMaxMissions(ByRef arch As Architecture, ByVal costThreshold As UInt32) As Dictionary(Of Architecture, UInt32)
        Dim archscache As Dictionary(Of Architecture, UInt32) = FindArchsWithinCostThreshold(arch, costThreshold)
        Dim bestArch As Architecture = Nothing
        Dim maxMissions As Double = 0
        For Each archcost As KeyValuePair(Of Architecture, UInt32) In archscache
            Dim candidateArch As Architecture = archcost.Key
            If maxMissions < (candidateArch.algo2supportedReqMissions + candidateArch.algo2supportedOptionalMissons) Then
                maxMissions = candidateArch.algo2supportedReqMissions + candidateArch.algo2supportedOptionalMissons
                bestArch = candidateArch
            End If
        Next
        ' bestArch stays Nothing only when every candidate supports zero missions. In that case
        ' all candidates within the threshold are returned unfiltered.
        If bestArch Is Nothing Then
            Return archscache
        Else
            Dim returnedDic = New Dictionary(Of Architecture, UInt32)
            ' if bestArch is not unique, this function finds only one of them.
            For Each archcost As KeyValuePair(Of Architecture, UInt32) In archscache
                Dim candidateArch As Architecture = archcost.Key
                Dim sumMissions As Double = candidateArch.algo2supportedOptionalMissons + candidateArch.algo2supportedReqMissions
                ' Mission counts are whole numbers, so the 0.5 margin keeps every candidate whose
                ' total equals the maximum, not just the first one found.
                If sumMissions >= maxMissions - 0.5 Then 'all missions supported by bestArch
                    returnedDic.Add(candidateArch, archcost.Value)
                End If
            Next
            Return returnedDic
        End If
    End Function

    'returns a list of archs with its swcost, which are within the cost threshold of the 'arch'
    'return all archs with sw cost<=costThreshold
    'the second return value is the cost arch from arch
    Private Function FindArchsWithinCostThreshold(ByRef arch As Architecture, ByVal costThreshold As UInt32) As Dictionary(Of Architecture, UInt32)
        Dim archCostList As New Dictionary(Of Architecture, UInt32)

        For Each candidateArch As Architecture In _archs
            ' When Equals matches, the architecture itself becomes a candidate at cost 0. An
            ' architecture taken from _archs can therefore be its own best choice.
            If Not arch.Equals(candidateArch) Then
                Dim swcost As Integer = Architecture.SWCost(arch, candidateArch)
                ' A negative swcost would pass this test and then make CUInt throw
                ' OverflowException.
                If swcost <= costThreshold Then
                    archCostList.Add(candidateArch, CUInt(swcost))
                End If
            Else
                'avoid probable error by adding self with cost 0
                archCostList.Add(arch, 0)
            End If
        Next

        Return archCostList
    End Function

    ' ###############################################################
    ' Algorithm Previous  - no dependencies, based on a whiteboard method

    Public Sub Main_PrevAlgo()
        DebugBox.Items.Add("")
        DebugBox.Items.Add("Enumerations:")
        Dim archIndex As UInt32 = 1
        For Each arch As Architecture In _archs
            Dim thisArchAdaptability As Integer
            DebugBox.Items.Add("Architecture " + archIndex.ToString)
            thisArchAdaptability = arch.Adaptibility(_optionalmissionsegs)
            DebugBox.Items.Add("Adaptibility: " + thisArchAdaptability.ToString)
            DebugBox.Items.Add("")
            archIndex += 1
        Next
        DebugBox.Refresh()
        LaunchCostCalculation()
    End Sub

    Private Sub OutputArchitecture(ByVal outputXMLfilename)


        For Each arch As Architecture In _archs
            Dim writer As System.Xml.Serialization.XmlSerializer
            writer = New System.Xml.Serialization.XmlSerializer(arch.GetType)
            Dim buffer As System.IO.StringWriter = New System.IO.StringWriter
            writer.Serialize(buffer, arch)
            Dim s As String = buffer.ToString
        Next

    End Sub

    ' This function updates the _missionsegments in all archs, using _missionsegs and satisfaction checking
    Private Sub UpdateMissionsInArchs()

        For Each arch As Architecture In _archs
            'create a msc for each arch, and add all missionsegs that are satisfied on the archs
            Dim msc As New MSCombination
            For Each ms As MissionSegment In _missionsegs
                'checking if the missionseg is satisified by the components or modes on the archs. 
                Dim satisfied As Boolean = CheckMSonArch(ms, arch)
                If satisfied Then
                    msc.Add(ms)
                End If
            Next
            arch._missionsegments = msc
        Next

    End Sub

    Function CheckMSonArch(ByRef ms As MissionSegment, ByRef arch As Architecture) As Boolean
        'check satisfaction with dumb way
        'check take-off,land: always satisfied not checking
        'engine-failure-takeoff: Thrust_Takeoff_Req/aircraftweight*(NumEngines - 1)<=0.11
        'Highclimbrate: Thrust_Takeoff_Req*NumEngines/aircraftweight>=0.3
        'lowclimbrate: Thrust_Takeoff_Req*NumEngines/aircraftweight>=0.15 and Thrust_Takeoff_Req*NumEngines/aircraftweight>=0.3
        'largecruisedistance: xmlSymbolTable["D"] = (xmlSymbolTable["Mcr"] * xmlSymbolTable["fuel_weight"]) * SQRT(gamma * R_air * (T0 - (L * delta_h))) / (g * xmlSymbolTable["g0"] * C_element * xmlSymbolTable["LD_MAX"]) * 1000;
        '                                                M_in * total_fuel * SQRT(gamma * R_air * (T0 - (L * delta_h))) / (g * g0 * C_element * LD_MAX)
        '  1000 *  50   * 11.0 * 343.6 /(0.6 * 9.81 *8.5 *18) = 1110092.23  this value should be a variable depends on total_fuel
        '                                                       g/C_element = g0 *sfc* Ld_Max = 35035*5E-2 *18  ; sfc = 5.e-2
        '1110092.03 / 1852m = 599.7nm > 2000nm   // missions ="largecruisedistance", asserted, which intends be required 
        'optimization equation may need to change, the name might be different between arch and template mission, this should not be done here
        'midcruisedistance
        'shortcruisedistance
        Dim coreComp As PComponentInst = arch.FindCoreCompInst
        ' Names are matched case-sensitively, and any segment name not listed here is reported
        ' unsupported. Every case after base, base_mission, take-off and land reads coreComp
        ' without a Nothing check, so those missions need a core instance on the architecture.
        Select Case ms.Name
            Case "base", "base_mission", "take-off", "land"
                Return True
            Case "engine-failure-takeoff"
                ' Val returns a Double. Storing it in UInt32 rounds to the nearest whole number,
                ' and a negative value throws OverflowException, so fractional weights lose their
                ' fraction here.
                Dim throttReq As UInt32 = Val(coreComp.FindParamValue("Thrust_Takeoff_Req"))
                Dim NumEng As UInt32 = Val(coreComp.FindParamValue("NumEngines"))
                Dim weightReq As UInt32 = Val(coreComp.FindParamValue("aircraftweight"))
                ' Supported only when Thrust_Takeoff_Req / aircraftweight * (NumEngines - 1) is
                ' above 0.11. For example, 30000 / 150000 * 1 = 0.2 passes, while a single engine
                ' gives 0 and fails.
                If throttReq / weightReq * (NumEng - 1) <= 0.11 Then
                    Return False
                Else
                    Return True
                End If
            Case "highclimbrate"
                Dim throttReq As UInt32 = Val(coreComp.FindParamValue("Thrust_Takeoff_Req"))
                Dim NumEng As UInt32 = Val(coreComp.FindParamValue("NumEngines"))
                Dim weightReq As UInt32 = Val(coreComp.FindParamValue("aircraftweight"))
                If throttReq * NumEng / weightReq >= 0.3 Then
                    Return True
                Else
                    Return False
                End If
                '       0.15          0.3
            Case "lowclimbrate"
                Dim throttReq As UInt32 = Val(coreComp.FindParamValue("Thrust_Takeoff_Req"))
                Dim NumEng As UInt32 = Val(coreComp.FindParamValue("NumEngines"))
                Dim weightReq As UInt32 = Val(coreComp.FindParamValue("aircraftweight"))
                ' And binds tighter than Or, so this test reduces to ratio >= 0.15, and any ratio
                ' of 0.3 or more passes both climb cases. For example, thrust 30000 with 2 engines
                ' and weight 150000 gives 0.4, which is supported by both.
                If throttReq * NumEng / weightReq >= 0.15 And throttReq * NumEng / weightReq <= 0.3 Or throttReq * NumEng / weightReq >= 0.3 Then
                    Return True
                Else
                    Return False
                End If
            Case "largecruisedistance"
                Dim TSFC As Double = Val(coreComp.FindParamValue("TSFC"))
                Dim weightReq As UInt32 = Val(coreComp.FindParamValue("aircraftweight"))
                Dim Mcr As Double = Val(coreComp.FindParamValue("M_in"))
                Dim Altitude As UInt32 = 7000
                Dim FuelLb As UInt32 = Val(coreComp.FindParamValue("totalfuel"))
                ' A zero read from totalfuel falls back to the total_fuel parameter.
                If FuelLb = 0 Then
                    FuelLb = Val(coreComp.FindParamValue("total_fuel"))
                End If
                ' With Altitude 7000 the square-root term is about 312.3. Fuel 20000, M_in 0.8,
                ' TSFC 0.6 and weight 100000 give about 3212, which passes mid (2000) and short
                ' (700) but not large (4000). The same expression appears in the next two cases,
                ' so change all three together.
                Dim requiredRange As Double = FuelLb * Mcr * Math.Sqrt(1.4 * 287.1 * (288.15 - 6.5 * Altitude / 1000)) / (9.81 * TSFC / 35035 * 0.05 * weightReq) / (1852)
                If requiredRange >= 4000 Then
                    Return True
                Else
                    Return False
                End If

            Case "midcruisedistance"
                Dim TSFC As Double = Val(coreComp.FindParamValue("TSFC"))
                Dim weightReq As UInt32 = Val(coreComp.FindParamValue("aircraftweight"))
                Dim Mcr As Double = Val(coreComp.FindParamValue("M_in"))
                Dim Altitude As UInt32 = 7000
                Dim FuelLb As UInt32 = Val(coreComp.FindParamValue("totalfuel"))
                If FuelLb = 0 Then
                    FuelLb = Val(coreComp.FindParamValue("total_fuel"))
                End If
                Dim requiredRange As Double = FuelLb * Mcr * Math.Sqrt(1.4 * 287.1 * (288.15 - 6.5 * Altitude / 1000)) / (9.81 * TSFC / 35035 * 0.05 * weightReq) / (1852)
                If requiredRange >= 2000 Then
                    Return True
                Else
                    Return False
                End If
            Case "shortcruisedistance"
                Dim TSFC As Double = Val(coreComp.FindParamValue("TSFC"))
                Dim weightReq As UInt32 = Val(coreComp.FindParamValue("aircraftweight"))
                Dim Mcr As Double = Val(coreComp.FindParamValue("M_in"))
                Dim Altitude As UInt32 = 7000
                Dim FuelLb As UInt32 = Val(coreComp.FindParamValue("totalfuel"))
                If FuelLb = 0 Then
                    FuelLb = Val(coreComp.FindParamValue("total_fuel"))
                End If
                Dim requiredRange As Double = FuelLb * Mcr * Math.Sqrt(1.4 * 287.1 * (288.15 - 6.5 * Altitude / 1000)) / (9.81 * TSFC / 35035 * 0.05 * weightReq) / (1852)
                If requiredRange >= 700 Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select


    End Function

    ' #############################################
    ' Cost model - based on the original cost model
    ' no relation with the adaptability calculation, only display information with Actocom generated arch data
    ' computes costs based only on the core component
    Private Sub PrepareCostCalculation()
        Dim costCl As New CostCal
        For Each comp As PComponent In _components
            ' Matches "core" ignoring case, as ReadInComponents does.
            If String.Compare(comp._name, "core", True) = 0 Then
                costCl.AddCostParamsInThisComponent(comp)
            End If

        Next

    End Sub


    Private Sub LaunchCostCalculation()
        Dim archIndex As UInt32 = 1
        ' Each architecture is costed only from its core instance and labelled by 1-based
        ' position. The result does not feed the adaptability score.
        For Each arch As Architecture In _archs
            Dim costStr As String = "Cost of Architecture " + archIndex.ToString + " = "

            ' let's define the variables (in Russian notation as they say)
            Dim CE As Double ' core engine cost in Millions
            Dim CF As Double ' fan cost
            Dim CHC As Double ' high pressure compressor cost
            Dim CHT As Double ' high pressure turbine cost
            Dim CBN As Double ' burner cost
            Dim CN As Double ' nozzle cost

            'comp: _sumCostComponents

            Dim Prev_Core As PComponentInst = arch.FindCoreCompInst  '' in original the first fomvemt isused. this is wrong
            Dim alpha As Double = 1.5
            Dim beta As Double = 2
            Dim gamma As Double = 1.5
            Dim delta As Double = 60
            Dim epsilon As Double = 0.8
            'core mass
            Dim Mcore As Double = Val(Prev_Core.FindParamValue("m_core"))
            Dim Mref As Double = 3000
            Dim c_fan1 As Double = 150
            Dim CzeroF As Double = 8
            Dim Bypass As Double = Val(Prev_Core.FindParamValue("BPR"))
            CF = c_fan1 * (Bypass / CzeroF) ^ beta
            Dim C_hc1 As Double = 100
            Dim OPR As Double = Val(Prev_Core.FindParamValue("OPR"))
            Dim CzeroHC As Double = 40
            CHC = C_hc1 * (OPR / CzeroHC) ^ gamma
            Dim C_be1 As Double = 80
            Dim Mcruise As Double = Val(Prev_Core.FindParamValue("M_in"))
            CBN = delta * Mcruise
            Dim c_ht1 As Double = 15
            Dim CzeroT As Double = 15
            Dim EC As Double = Val(Prev_Core.FindParamValue("IsentropicEfficiency_compressor"))
            Dim ETA_C As Double
            ' Efficiencies below 0.9 give a flat 150. From 0.9 the term is 15 / (1 - EC)^2, which
            ' is 1500 at 0.9 and 6000 at 0.95, so the value jumps at the boundary. The turbine
            ' term below follows the same rule.
            If EC < 0.9 Then
                ETA_C = 150
            Else
                ETA_C = c_ht1 / (1 - EC) ^ 2
            End If
            Dim ET As Double = Val(Prev_Core.FindParamValue("Efficiency_turbine"))
            Dim ETA_T As Double
            If ET < 0.9 Then
                ETA_T = 150
            Else
                ETA_T = CzeroT / (1 - ET) ^ 2
            End If
            Dim C_n1 As Double = 0.8
            Dim Tet As Double = Val(Prev_Core.FindParamValue("TurbineInletTemperature"))
            CN = epsilon * Tet
            CHT = ETA_T + ETA_C + C_n1

            ' Example: m_core 3000, BPR 8, OPR 40, M_in 0.8, both efficiencies 0.8 and
            ' TurbineInletTemperature 1600 give CF 150, CHC 100, CBN 48, CHT 150 + 150 + 0.8 =
            ' 300.8 and CN 1280. CE is then 1 * (150 + 100 + 80) + 300.8 + 48 + 1280 = 1958.8.
            CE = (Mcore / Mref) ^ alpha * (CF + CHC + C_be1) + CHT + CBN + CN

            costStr = costStr + CE.ToString + " Million USD"
            DebugBox.Items.Add(costStr)
            'find out who is the core component
            'find component type of "core"
            'from COmponent get PParam of costcal, locate the comp instance on the archSelection.filename component, find the cost param in the component type.
            archIndex += 1
        Next
        DebugBox.Refresh()
    End Sub

    Private Sub EPS_ReadInMissions()
        Dim serviceprofileFile As StreamReader = New StreamReader(_missionsFilename)
        Dim missionSeg As MissionSegment
        While serviceprofileFile.Peek() >= 0
            Dim missionLine As String = serviceprofileFile.ReadLine
            Dim cols() As String = missionLine.Split(":,".ToCharArray)
            missionSeg = New MissionSegment(cols(1).Trim, cols(2).Trim)
            missionSeg.Benefit = Val(cols(3).Trim)
            Me._missionsegs.Add(missionSeg)
            If Not missionSeg.IsRequired Then
                _optionalmissionsegs.Add(missionSeg)
            End If
        End While
        serviceprofileFile.Close()
        'mapping the missions to archs
        Dim archFile As StreamReader = New StreamReader(_archmissionsFilename)
        Dim archline As String
        Dim archcols() As String
        Dim archmissions As MSCombination
        Dim missionIndex As UInt32
        While archFile.Peek() >= 0
            archline = archFile.ReadLine
            archcols = archline.Split(":,".ToCharArray)
            archmissions = New MSCombination
            For i As Integer = 1 To archcols.Length - 1
                ' Entries are 1-based: "2 : 1, 3" gives architecture 2 segments 1 and 3.
                ' Architectures must already be loaded. An entry of 0 or a non-numeric one gives
                ' -1, which throws OverflowException in the UInt32.
                missionIndex = Val(archcols(i).Trim) - 1
                archmissions.Add(_missionsegs(missionIndex))
            Next
            ' A later line for the same architecture replaces the earlier one.
            _archs(Val(archcols(0).Trim) - 1)._missionsegments = archmissions
        End While
        '1 : 1 
        archFile.Close()

    End Sub

    Private Sub EPS_ReadInArchitectures()

        Dim archFile As StreamReader = New StreamReader(archSheetFilename)

        ' The first line gives the number of shared component lines that follow. Every later line
        ' is one architecture built on that shared set.
        Dim componentsCount As UInt32 = Val(archFile.ReadLine)
        For i As UInt32 = 1 To componentsCount

            Me._sharedcomponents.Add(Me.ParseComponentLine(archFile.ReadLine))
        Next

        Dim archline As String
        Dim arch As Architecture
        While archFile.Peek() >= 0
            archline = archFile.ReadLine
            arch = New Architecture(_sharedcomponents)
            arch.EPS_ParseArch(archline)
            arch.adaptForm = Me
            _archs.Add(arch)
        End While

    End Sub



    Private Sub EPS_ReadInComponents()
        ReadInPaceComponent(_generatorFilename)
        ReadInPaceComponent(_loadFilename)
        ReadInPaceComponent(_connectionFilename)
    End Sub

    Private Sub ReadInPaceComponent(ByVal compFile As String)
        'read in comp//deal with a kind of definition each time.
        Dim newComp As New PComponent(compFile, Me)
        Me.AddToCompList(newComp)
    End Sub


    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyButton.Click
        ' VB declares the upper bound here, so the array has Items.Count + 1 slots. The last slot
        ' stays Nothing and String.Join writes it as an empty string, so the copied text ends with
        ' one extra line break.
        Dim texts(DebugBox.Items.Count) As String
        DebugBox.Items.CopyTo(texts, 0)
        Clipboard.SetText(String.Join(ControlChars.CrLf, texts))

    End Sub

    Private Sub ReadArchs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadArchs.Click
        _dataFrom = "TXT"
        ' ResetData must come before the reader because every loader appends. _dataFrom is set
        ' first and survives the reset.
        ResetData()
        ReadTXTFile()
        ReportInputs()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        _dataFrom = "XML"
        ResetData()
        ReadXMLFiles()
        ReportInputs()
    End Sub

    Private Sub ViaSOA_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ViaSOA.Click
        _dataFrom = "SOA"
        StartSOAInput()
    End Sub

    Private Sub StartSOAInput()
        ResetData()

        DebugBox.Items.Add("Waiting for sequencer instructions.")
        ' Refresh paints the waiting message before GetTomcatCommand is called.
        DebugBox.Refresh()
        'Waiting for info from the sequencer
        Dim request As String = NeutrinoServer.GetTomcatCommand()
        DebugBox.Items.Add("From Sequencer:" + request)
        SOAReadInData()
        ReportInputs()
        SOAReply()
    End Sub

    Private Sub Adapt_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The form starts in SOA mode, so opening it starts the SOA exchange.
        NeutrinoServer.InitServer()
        _dataFrom = "SOA"
        StartSOAInput()
    End Sub
    Private _dataFrom As String = "SOA"

    Private Sub JulyAlgo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles JulyAlgo.Click
        Main_PrevAlgo()
        DebugBox.Refresh()
        ' In SOA mode the result is sent to the sequencer and one reply is read before the form is
        ' ready for a new run.
        If _dataFrom.Equals("SOA") Then
            NeutrinoServer.SendSequencerResult(0, "success")
            Dim repliedDoc As XmlDocument = NeutrinoServer.Recv()
            DebugBox.Items.Add("Press Via SOA button again if want to receive new data")
            DebugBox.Refresh()
        End If
    End Sub

    Private Sub NewAlgo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewAlgo.Click
        DebugBox.Items.Add("CostThreshold: " & _costThreshold)

        Main_NewAlgo()

        DebugBox.Refresh()

        If _dataFrom.Equals("SOA") Then
            ' This path reports "failed" to the sequencer, while the previous algorithm reports
            ' "success".
            NeutrinoServer.SendSequencerResult(0, "failed")
            DebugBox.Items.Add("Press Via SOA button again if want to receive new data")
            Dim recDoc As XmlDocument = NeutrinoServer.Recv()

        End If
    End Sub

    ''' <summary>
    ''' Reads costparams.txt and appends its entries to a component type as parameters.
    ''' </summary>
    Public Class CostCal
        'this one is for costparams of arch //could be expanded to every components
        'to fit to the cost calculation of the cost file, CostParams should be renamed as components and a list of params;

        Public _costparamFilename As String = "costparams.txt"

        ''' <summary>
        ''' The whole file is reread on every call, so calling this twice for one component adds
        ''' every entry twice.
        ''' </summary>
        Public Sub AddCostParamsInThisComponent(ByRef comp As PComponent)
            'read in comp//deal with a kind of definition each time.
            Dim costparamFile As StreamReader = New StreamReader(_costparamFilename)

            While costparamFile.Peek() >= 0
                Dim ln As String = costparamFile.ReadLine

                ' Blank lines are skipped. Other lines are split on space, ':' and ';', and the
                ' first two non-empty tokens become the two PParam constructor arguments.
                If Not String.IsNullOrEmpty(ln) Then
                    'sections divided by: are parameters and their values.
                    Dim cols() As String = ln.Split(" :;".ToCharArray)

                    ' assign each component to pname and pvalue
                    Dim pname As String = Utility.FindFirstNonEmptyString(cols)
                    Dim pvalue As String = Utility.FindSecondNonEmptyString(cols)
                    ' Or means an entry is added when either token is non-empty.
                    If String.IsNullOrEmpty(pname) = False Or String.IsNullOrEmpty(pvalue) = False Then
                        Dim costParam As PParam = New PParam(pname, pvalue)
                        comp._paramList.Add(costParam)
                    End If

                End If
            End While
            costparamFile.Close()
        End Sub

    End Class
End Class
