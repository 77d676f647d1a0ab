' Holds one candidate architecture: component instances keyed by id and the flows linking them,
' loaded from an XML node, plus a generator-connection-load view parsed from text. Adaptibility
' scores it against the form's optional mission segments by walking every non-empty subset of
' them. For each subset it adds the summed segment benefit minus a switching cost. That cost is
' zero when this architecture's own _missionsegments holds every chosen segment, and otherwise is
' the cheapest SWCost to another architecture in adaptForm._archs that does. _missionsegments must
' be set before Adaptibility or Costs run, and each subset's result is written to the form's debug
' list.
Imports system.math
Imports System.Xml
Public Class Architecture

    Public id As UInt32 = 0
    ''' <summary>
    ''' Pool that GCL searches by name; only the SharedCompInsts constructor sets it.
    ''' </summary>
    Public _componentInsts As SharedCompInsts
    ''' <summary>
    ''' Filled by EPS_ParseArch and read only by GCLGetAllComponentInsts.
    ''' </summary>
    Private _gcls As New List(Of GCL)()
    ''' <summary>
    ''' key is the id of a component instance in this arch
    ''' </summary>
    ''' <remarks></remarks>
    Public _components As New Dictionary(Of UInt32, PComponentInst)()
    ''' <summary>
    ''' Links between component ids, as read from Link or link elements; the ids are not checked
    ''' against _components.
    ''' </summary>
    Public _flows As New List(Of Flow)
    ''' <summary>
    ''' Segments this architecture covers itself; SupportThisMSCombination reads it, so it must be
    ''' assigned before Adaptibility or Costs.
    ''' </summary>
    Public _missionsegments As MSCombination
    ''' <summary>
    ''' Replaced on each FindAllSupportedMissions call.
    ''' </summary>
    Public _supportedMSCs As List(Of MSCombination)
    ''' <summary>
    ''' One flag per optional segment; CalAdapt flips them in place while it recurses.
    ''' </summary>
    Private missionsegselect As New List(Of Boolean)
    ''' <summary>
    ''' Running total that CalAdaptInDetail adds to and Adaptibility resets.
    ''' </summary>
    Private curAdapt As Integer = 0

    Public adaptForm As Adapt
    ''' <summary>
    ''' Costs returns it when no other architecture supports a combination, and CalAdaptInDetail
    ''' then leaves that combination out. A real cost sum reaching this value would be treated the
    ''' same way.
    ''' </summary>
    Public Const MAXCOST = Integer.MaxValue
    Public algo2supportedReqMissions As Double = 0
    Public algo2supportedOptionalMissons As Double = 0


    Public Sub New(ByRef sharedcomps As SharedCompInsts)
        _componentInsts = sharedcomps
    End Sub
    Public Sub New(ByRef aForm As Adapt)
        adaptForm = aForm
    End Sub
    ''' <summary>
    ''' Reads the id attribute, then each device element with its parameter children, then each link
    ''' element. Val takes only leading numeric text, so a non-numeric id gives 0. A repeated device
    ''' id makes Dictionary.Add throw.
    ''' </summary>
    Public Sub New(ByRef archXML As XmlNode, ByRef aform As Adapt)
        adaptForm = aform
        id = Val(archXML.Attributes("id").Value.ToString())

        Dim oneNodelist As XmlNodeList = archXML.SelectNodes("Device")
        'For CASTOR, no "device" instance but component "instance" inside modes
        If (oneNodelist Is Nothing Or oneNodelist.Count = 0) Then
            oneNodelist = archXML.SelectNodes("device")
        End If
        For i As Integer = 0 To oneNodelist.Count - 1
            Dim oneCompInstXML = oneNodelist.Item(i)
            Dim _strname As String = oneCompInstXML.Attributes("name").Value.ToString().Trim()
            Dim _compID As UInt32 = Val(oneCompInstXML.Attributes("id").Value.ToString())
            ' The component type is looked up on the form by the device's trimmed name.
            Dim oneCompInst = New PComponentInst(_strname, aform.FindComponentType(_strname))
            Dim child As xmlNode = oneCompInstXML.FirstChild()
            ' Each child must carry a name attribute; a child the form cannot map to a parameter
            ' type of this component is skipped.
            Do While Not child Is Nothing
                ' Load param instance elements.

                Dim childParamTypeAtrr As String = child.Attributes("name").Value.ToString()
                Dim pparamType = aform.ParseParamType(oneCompInst, childParamTypeAtrr)
                If Not pparamType Is Nothing Then
                    Dim _childParamValue As String = child.Attributes("value").Value.ToString().Trim()
                    Dim pparamInst = New PParamInst(pparamType, _childParamValue)
                    oneCompInst.AddParam(pparamInst)
                End If
                child = child.NextSibling()
            Loop
            _components.Add(_compID, oneCompInst)
        Next

        Dim oneLinklist As XmlNodeList = archXML.SelectNodes("Link")
        'For CASTOR, no "link" instance but component "instance" inside modes
        If (oneLinklist Is Nothing Or oneLinklist.Count = 0) Then
            oneLinklist = archXML.SelectNodes("link")
        End If
        For i As Integer = 0 To oneLinklist.Count - 1
            Dim oneLinkInXML = oneLinklist.Item(i)
            Dim flow = New Flow
            flow.Origin = Val(oneLinkInXML.Attributes("source").Value.ToString())
            flow.Destination = Val(oneLinkInXML.Attributes("sink").Value.ToString())
            flow.FlowType = Val(oneLinkInXML.Attributes("flow").Value.ToString())
            _flows.Add(flow)
        Next

    End Sub

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Keeps, in input order, each combination whose every segment passes the form's CheckMSonArch
    ''' test on this architecture.
    ''' </summary>
    Public Sub FindAllSupportedMissions(ByRef allMSC As List(Of MSCombination))
        _supportedMSCs = New List(Of MSCombination)
        For Each msc As MSCombination In allMSC
            If SupportThisMission(msc) Then
                _supportedMSCs.Add(msc)
            End If
        Next
    End Sub

    Private Function SupportThisMission(ByRef msc As MSCombination) As Boolean
        Dim allmsupported As Boolean = True
        ' Checking goes on after a failure, so CheckMSonArch runs once for every segment.
        For Each mseg As MissionSegment In msc._msCombinations
            Dim p As Boolean = adaptForm.CheckMSonArch(mseg, Me)
            If Not p Then
                allmsupported = False
            End If
        Next
        Return allmsupported
    End Function

    ''' <summary>
    ''' Returns the first instance named exactly Core, case-sensitive, in dictionary order; throws
    ''' when there is none.
    ''' </summary>
    Public Function FindCoreCompInst() As PComponentInst
        For Each c As PComponentInst In _components.Values
            If c.Name.Equals("Core") Then
                Return c
            End If
        Next
        Throw New Exception("Invalid engine: Cannot find core")
    End Function

    ''' <summary>
    ''' Expects "prefix:gen, conn, load" pieces separated by ';'. Text up to the first ':' of each
    ''' piece is dropped. Each piece needs three comma fields; an empty piece, such as one after a
    ''' trailing ';', is skipped.
    ''' </summary>
    Public Sub EPS_ParseArch(ByVal oneline As String)
        Dim onelineArray As String() = oneline.Split(";".ToCharArray())
        For Each s As String In onelineArray
            If s.Trim() = "" Then Continue For
            Dim sArray As String() = s.Split(",".ToCharArray())
            ' Example: the piece "g1:Gen, Bus, Motor" gives generator Gen, connection Bus and load
            ' Motor. A piece with no ':' keeps its whole first field, because IndexOf returns -1
            ' and Substring then starts at 0. A piece with fewer than three fields throws.
            Dim genString As String = sArray(0).Substring(sArray(0).IndexOf(":") + 1).Trim
            ' GCL looks the three names up in _componentInsts, so this needs the SharedCompInsts
            ' constructor; a name it cannot find stays Nothing.
            Dim gcl = New GCL(Me, genString, sArray(1).Trim(), sArray(2).Trim())
            _gcls.Add(gcl)


        Next
    End Sub

    ''' <summary>
    ''' Find the adaptibility of this arch given a list of mission segments
    ''' </summary>
    ''' <param name="missionsegs">list of mission segement</param>
    ''' <returns>an value of integer representing the adaptibility</returns>
    ''' <remarks></remarks>
    Public Function Adaptibility(ByRef missionsegs As List(Of MissionSegment)) As Integer
        ' Positions in missionsegselect map to adaptForm._optionalmissionsegs by index, so that
        ' list must be in the same order and at least this long. The flags are rebuilt on every
        ' call. With no segments, CalAdapt indexes -1 and throws.
        missionsegselect.Clear()
        For i As UInt32 = 1 To missionsegs.Count
            missionsegselect.Add(False)
        Next
        curAdapt = 0
        CalAdapt(missionsegselect.Count)
        Return curAdapt
    End Function

    ''' <summary>
    ''' Recursively visits every true/false assignment. It sets the top flag, recurses on the lower
    ''' flags, then clears the top flag and recurses again. For two segments the order is [T,T],
    ''' [F,T], [T,F], [F,F], and allFcases skips the last one. Every flag is False when it returns.
    ''' </summary>
    Private Sub CalAdapt(ByVal mssize As Integer)
        If mssize = 1 Then
            missionsegselect.Item(0) = True
            CalAdaptInDetail(missionsegselect)
            missionsegselect.Item(0) = False
            CalAdaptInDetail(missionsegselect)
        Else
            missionsegselect.Item(mssize - 1) = True
            CalAdapt(mssize - 1)
            missionsegselect.Item(mssize - 1) = False
            CalAdapt(mssize - 1)
        End If
    End Sub

    ''' <summary>
    ''' Adds benefit minus cost for one subset to curAdapt. Example: the chosen segments have
    ''' benefits 5 and 3, this architecture lacks them, and the cheapest other architecture needs
    ''' added components costing 2, so the subset contributes 8-2=6. If this architecture supports
    ''' them, the cost is 0 and it contributes 8.
    ''' </summary>
    Private Sub CalAdaptInDetail(ByRef missionsegselect As List(Of Boolean))
        If allFcases(missionsegselect) Then
            Return
        End If
        Dim mscstring = OutputMissionSegCombination(missionsegselect)
        Dim debugString = "MSC: " & mscstring & "."

        ' This test only labels the debug line; Costs already turns support into a zero cost.
        If Not SupportThisMSCombination(missionsegselect) Then
            debugString += " not supported,"
        End If

        Dim benefit As Integer = MSCombination.Benefit(missionsegselect, adaptForm._optionalmissionsegs)
        Dim archCost As Integer = Me.Costs(missionsegselect, adaptForm._optionalmissionsegs, adaptForm._archs)
        If archCost = MAXCOST Then
            debugString += " cost inf, "
        Else
            Dim contrib As Integer = benefit - archCost
            curAdapt += contrib
            debugString += " contributes " & benefit & "-" & archCost & "=" & contrib
        End If
        adaptForm.DebugBox.Items.Add(debugString)
    End Sub

    ''' <summary>
    ''' An empty list also gives True.
    ''' </summary>
    Public Shared Function allFcases(ByRef missionsegselect As List(Of Boolean)) As Boolean
        For Each b As Boolean In missionsegselect
            If b Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Joins the selected segments' names with ", " in index order, reading position i from
    ''' adaptForm._optionalmissionsegs.
    ''' </summary>
    Private Function OutputMissionSegCombination(ByRef msselected As List(Of Boolean)) As String
        Dim mscstring As String = String.Empty
        For pointer As Integer = 0 To msselected.Count - 1
            If msselected(pointer) Then
                Dim ms As MissionSegment = adaptForm._optionalmissionsegs(pointer)
                If String.IsNullOrEmpty(mscstring) Then
                    mscstring = ms.Name
                Else
                    mscstring += ", " & ms.Name
                End If
            End If
        Next

        Return mscstring
    End Function

    ''' <summary>
    ''' True when every selected segment is in _missionsegments. MSCombination.Contain uses
    ''' List.Contains, and MissionSegment defines no Equals, so segments match by object reference,
    ''' not by name.
    ''' </summary>
    Private Function SupportThisMSCombination(ByRef missionsegselect As List(Of Boolean)) As Boolean
        Dim pointer As UInt32 = 0
        Dim allmsupported As Boolean = True

        For pointer = 0 To missionsegselect.Count - 1
            If missionsegselect(pointer) Then
                Dim ms As MissionSegment = adaptForm._optionalmissionsegs(pointer)
                If Not _missionsegments.Contain(ms) Then
                    Return False
                End If
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Returns zero when this architecture covers the selection itself. Otherwise it returns the
    ''' lowest CostForMSC from this architecture to any other architecture that covers it, or
    ''' MAXCOST when none does.
    ''' </summary>
    Public Function Costs(ByRef missionsegselect As List(Of Boolean), ByRef optMS As List(Of MissionSegment), ByRef allArchs As List(Of Architecture)) As Integer
        If SupportThisMSCombination(missionsegselect) Then
            Return 0
        End If

        Dim mincost As Integer = MAXCOST
        For Each arch1 As Architecture In allArchs
            ' Equals here is reference identity, so only this exact instance is excluded.
            If (Not arch1.Equals(Me)) And arch1.SupportThisMSCombination(missionsegselect) Then
                Dim costMSC As Integer = CostForMSC(Me, arch1, missionsegselect, optMS)
                If mincost > costMSC Then
                    mincost = costMSC
                End If
            End If
        Next

        Return mincost
    End Function

    ''' <summary>
    ''' Only the two architectures affect the result; the selection and the segment list are
    ''' accepted but not read.
    ''' </summary>
    Public Function CostForMSC(ByRef arch1 As Architecture, ByRef archj As Architecture, ByRef msselect As List(Of Boolean), ByRef optMS As List(Of MissionSegment)) As Integer
        Return SWCost(arch1, archj)
    End Function

    ''' <summary>
    ''' Sums Cost for each component of archj whose name appears nowhere in arch1, so only the
    ''' components that have to be added count. Example: arch1 has Core and A, and archj has Core
    ''' and B with cost 4, giving 4.
    ''' </summary>
    Public Shared Function SWCost(ByRef arch1 As Architecture, ByRef archj As Architecture) As Integer
        'Only the cost of adding components is counted
        Dim sofar As Integer = 0
        Dim compinsts = arch1.GetAllComponentInsts()
        Dim compinstsi = archj.GetAllComponentInsts()

        For Each component As PComponentInst In compinstsi
            If Not HasComponent(compinsts, component) Then
                sofar += component.Cost()
            End If
        Next
        Return sofar

    End Function

    Private Shared Function HasComponent(ByRef compInstList As List(Of PComponentInst), ByRef comp2 As PComponentInst) As Boolean
        For Each comp1 As PComponentInst In compInstList
            If comp1.Name.Equals(comp2.Name) Then
                Return True
            End If
        Next
        Return False
    End Function


    'Cost for the adding the components with MSC 
    Public Function EPS_CostForMSC(ByRef arch1 As Architecture, ByRef archj As Architecture, ByRef msselect As List(Of Boolean), ByRef optMS As List(Of MissionSegment)) As Integer
        Dim compinsts = arch1.GetAllComponentInsts()
        Dim compinstsi = archj.GetAllComponentInsts()

        Dim sofar As Integer = 0
        For Each component As PComponentInst In compinstsi
            If Not compinsts.Contains(component) Then
                sofar += component.Cost()
            End If
        Next
        Return sofar
    End Function

    ''' <summary>
    ''' Each call returns a new list of the dictionary's values, so a caller can change the list
    ''' without touching _components.
    ''' </summary>
    Public Function GetAllComponentInsts() As List(Of PComponentInst)
        Return EngineGetAllComponentInsts()
    End Function

    Private Function EngineGetAllComponentInsts() As List(Of PComponentInst)
        Dim componentInsts As New List(Of PComponentInst)()
        For Each c As PComponentInst In _components.Values
            componentInsts.Add(c)
        Next
        Return componentInsts
    End Function
    ''' <summary>
    ''' Collects each GCL's generator, load and connection, adding each instance once by reference;
    ''' an unresolved name adds Nothing once.
    ''' </summary>
    Private Function GCLGetAllComponentInsts() As List(Of PComponentInst)
        Dim componentInsts As New List(Of PComponentInst)()
        For Each gcl As GCL In _gcls
            Dim c As PComponentInst
            c = gcl._generator
            If Not componentInsts.Contains(c) Then
                componentInsts.Add(c)
            End If
            c = gcl._load
            If Not componentInsts.Contains(c) Then
                componentInsts.Add(c)
            End If
            c = gcl._connection
            If Not componentInsts.Contains(c) Then
                componentInsts.Add(c)
            End If

        Next
        Return componentInsts
    End Function
End Class
