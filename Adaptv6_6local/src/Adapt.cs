/*
 * Reads component types, architectures and mission segments from three XML files and scores how
 * adaptable each architecture is, writing every step to the form's list box. Loading clears all
 * state, reads components, then architectures, then missions, and last records on each
 * architecture the single segments its core component instance meets. The previous algorithm
 * leaves the score to each architecture, working over the optional segments. The new one builds
 * every mission as one segment per EnumUnit group and counts the missions each architecture
 * supports. It then scores the architecture by the cheapest one within the switch-cost threshold
 * that supports the most missions.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Xml;

namespace Adaptv6_6local
{
    // Loads components, architectures and mission segments from XML, enumerates mission
    // combinations and scores each architecture. ResetData runs before each load.
    public partial class Adapt : Form
    {
        /// <summary>
        /// Bare file names, so they resolve against the process's current directory; the tests set
        /// that directory before loading.
        /// </summary>
        private string _xmlPlatformFilename = "engineplatform.xml";
        private string _xmlMissionFilename = "missions.xml";
        private string _xmlArchitecturesFilename = "architectures.xml";

        // Parameter provided by RFI
        private UInt32 _costThreshold = 800000;

        /// <summary>
        /// Public so other classes and the tests can read them; ResetData replaces rather than
        /// clears them, so a reference taken before a reload keeps the old items.
        /// </summary>
        public List<PComponent> _components = new List<PComponent>();
        public List<Architecture> _archs = new List<Architecture>();
        public List<MissionSegment> _missionsegs = new List<MissionSegment>();
        public List<MissionSegment> _optionalmissionsegs = new List<MissionSegment>();

        /// <summary>
        /// Every mission combination, null until the new algorithm first runs and rebuilt on each
        /// run; the count below is how many of them are optional and is the divisor of the
        /// partial-coverage score.
        /// </summary>
        private List<MSCombination> _allMSCs = null;
        private double _allMSCsOptionalMissions = 0;

        public Adapt()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Called first on every load, so a second load does not append to the first one's data.
        /// </summary>
        private void ResetData()
        {
            _components = new List<PComponent>();
            _archs = new List<Architecture>();
            _missionsegs = new List<MissionSegment>();
            _optionalmissionsegs = new List<MissionSegment>();
            _allMSCs = null;
            _allMSCsOptionalMissions = 0;
        }

        // ================ XML ================
        // The first composite_argument of the file, when its type is one of types; null otherwise.
        private static XmlNode ReadComposite(string filename, params string[] types)
        {
            // Load throws on a missing or malformed file and nothing on the load path catches it;
            // only the first composite_argument anywhere in the file is considered, and the type
            // match ignores case, so "Platform" also passes.
            XmlDocument doc = new XmlDocument();
            doc.Load(filename);
            XmlNode composite = doc.GetElementsByTagName("composite_argument").Item(0);
            XmlAttribute type = composite == null ? null : composite.Attributes["type"];
            if (type == null || Array.FindIndex(types, t => t.Equals(type.Value, StringComparison.OrdinalIgnoreCase)) < 0)
                return null;
            return composite;
        }

        private void XMLReadInComponents()
        {
            XmlNode platform = ReadComposite(_xmlPlatformFilename, "platform");
            if (platform == null)
            {
                MessageBox.Show("Platform not found");
                return;
            }
            // Searches the whole file, not just the platform node, so every component element at
            // any depth becomes a type, in file order; compXML exists only because a foreach
            // variable cannot be passed by ref.
            foreach (XmlNode node in platform.OwnerDocument.GetElementsByTagName("component"))
            {
                XmlNode compXML = node;
                _components.Add(new PComponent(ref compXML));
            }
        }

        private void XMLReadInArchitectures()
        {
            XmlNode archs = ReadComposite(_xmlArchitecturesFilename, "optimized_architecture_set", "architectures");
            if (archs == null)
            {
                MessageBox.Show("Architectures not found");
                return;
            }
            // The form cannot pass itself by ref, hence the local copy; each architecture receives
            // the form, and architectures are read only after the components.
            Adapt self = this;
            foreach (XmlNode node in archs.ChildNodes)
            {
                XmlNode archXML = node;
                _archs.Add(new Architecture(ref archXML, ref self));
            }
        }

        private void XMLReadInMissions()
        {
            XmlNode missions = ReadComposite(_xmlMissionFilename, "missions");
            if (missions == null)
            {
                MessageBox.Show("Missions not found");
                return;
            }
            // Document order decides the EnumUnit grouping.
            foreach (XmlNode node in missions.ChildNodes)
            {
                XmlNode missionXML = node;
                MissionSegment missionsegment = new MissionSegment(ref missionXML);
                _missionsegs.Add(missionsegment);
                // Optional segments go into both lists; the previous algorithm scores over the
                // optional list alone.
                if (!missionsegment.IsRequired)
                    _optionalmissionsegs.Add(missionsegment);
            }
        }

        private void ReportInputs()
        {
            // Needs both architectures and missions, which is why it runs last in the load.
            UpdateMissionsInArchs();
            // A read that failed above shows here as a count of 0, after its message box.
            DebugBox.Items.Add("Total: " + _components.Count + " component types," + _archs.Count + " architectures," + _missionsegs.Count + " mission segments.");
            DebugBox.Items.Add("Select Algorithm and press the button...");
        }

        // Each architecture's _missionsegments are the segments CheckMSonArch accepts on it.
        private void UpdateMissionsInArchs()
        {
            foreach (Architecture arch in _archs)
            {
                MSCombination msc = new MSCombination();
                Architecture a = arch;
                foreach (MissionSegment ms in _missionsegs)
                {
                    MissionSegment m = ms;
                    if (CheckMSonArch(ref m, ref a))
                        msc.Add(ms);
                }
                arch._missionsegments = msc;
            }
        }

        public PComponent FindComponentType(string compName)
        {
            // The first case-insensitive match wins, so a later duplicate name is never returned;
            // null when no type matches.
            foreach (PComponent pcomp in _components)
            {
                if (string.Compare(compName, pcomp._name, true) == 0)
                    return pcomp;
            }
            return null;
        }

        // Matches the text before the first '=' against the type's parameters, ignoring case.
        public PParam ParseParamType(ref PComponentInst comp, string compLineTk)
        {
            // A token without '=' is taken whole, so "thrust = 5" and "Thrust" both name a
            // parameter called Thrust; null when the type has no such parameter.
            string pname = compLineTk.Split('=')[0].Trim();
            foreach (PParam param in comp.ComponentType._paramList)
            {
                if (string.Compare(param._name, pname, true) == 0)
                    return param;
            }
            return null;
        }

        /// <summary>
        /// Val reads the leading number of the text and gives 0 when there is none; Math.Round
        /// rounds halves to even, so 1234.5 becomes 1234 and 1235.5 becomes 1236.
        /// </summary>
        private static double CoreValue(PComponentInst core, string name)
        {
            // Whole numbers, as the parameters are read into unsigned integers
            return (UInt32)Math.Round(Conversion.Val(core.FindParamValue(name)));
        }

        private static double Range(PComponentInst core)
        {
            double TSFC = Conversion.Val(core.FindParamValue("TSFC"));
            double weightReq = CoreValue(core, "aircraftweight");
            double Mcr = Conversion.Val(core.FindParamValue("M_in"));
            // Fixed altitude for the speed of sound; the lapse-rate term treats it as metres,
            // giving a temperature of 288.15 - 45.5 = 242.65 and a speed of sound near 312.
            UInt32 Altitude = 7000;
            double FuelLb = CoreValue(core, "totalfuel");
            // A zero from totalfuel, whether the value is absent or really zero, falls back to
            // total_fuel.
            if (FuelLb == 0)
                FuelLb = CoreValue(core, "total_fuel");
            // Mach times the speed of sound gives cruise speed, and dividing by 1852 metres per
            // nautical mile gives the range that the cruise checks compare with 700, 2000 and
            // 4000; with positive fuel and Mach, a zero TSFC or weight makes the result infinite,
            // which passes every distance check.
            return FuelLb * Mcr * Math.Sqrt(1.4 * 287.1 * (288.15 - 6.5 * Altitude / 1000)) / (9.81 * TSFC / 35035 * 0.05 * weightReq) / 1852;
        }

        // Whether the core instance of arch meets the mission segment; unknown names never do.
        public bool CheckMSonArch(ref MissionSegment ms, ref Architecture arch)
        {
            // The thresholds use the core instance's rounded values, which are read before the
            // switch even for the segments that always pass.
            PComponentInst coreComp = arch.FindCoreCompInst();
            double throttReq = CoreValue(coreComp, "Thrust_Takeoff_Req");
            double NumEng = CoreValue(coreComp, "NumEngines");
            double weightReq = CoreValue(coreComp, "aircraftweight");
            // A string switch is case-sensitive, so "Take-off" falls to default and fails; a new
            // segment kind needs its own case here.
            switch (ms.Name)
            {
                case "base":
                case "base_mission":
                case "take-off":
                case "land":
                    return true;
                case "engine-failure-takeoff":
                    // Passes when the thrust of the remaining engines exceeds 0.11 of the weight:
                    // 20000 thrust, 100000 weight and 2 engines give 0.2 and pass, while a single
                    // engine gives 0 and fails.
                    return !(throttReq / weightReq * (NumEng - 1) <= 0.11);
                case "highclimbrate":
                    // Total thrust over weight: the same 20000 and 100000 with 2 engines give 0.4,
                    // which meets both climb rates.
                    return throttReq * NumEng / weightReq >= 0.3;
                case "lowclimbrate":
                    return throttReq * NumEng / weightReq >= 0.15;
                case "largecruisedistance":
                    return Range(coreComp) >= 4000;
                case "midcruisedistance":
                    return Range(coreComp) >= 2000;
                case "shortcruisedistance":
                    return Range(coreComp) >= 700;
                default:
                    return false;
            }
        }

        // ================ Algorithm Previous ================
        private void Main_PrevAlgo()
        {
            DebugBox.Items.Add("");
            DebugBox.Items.Add("Enumerations:");
            // Labels are 1-based list positions; without a prior load the loop finds no
            // architectures and prints only the header.
            int archIndex = 1;
            foreach (Architecture arch in _archs)
            {
                DebugBox.Items.Add("Architecture " + archIndex);
                int thisArchAdaptability = arch.Adaptibility(ref _optionalmissionsegs);
                DebugBox.Items.Add("Adaptibility: " + thisArchAdaptability);
                DebugBox.Items.Add("");
                archIndex++;
            }
            DebugBox.Refresh();
        }

        // ================ Algorithm New ================
        private void Main_NewAlgo()
        {
            // Rebuilds every mission and each architecture's counts on every click, so the mission
            // listing prints again each time; with no segments loaded, GenAllMSCSpace throws.
            UpdateSupportedMSCsInArchs();
            DebugBox.Items.Add("Total Missions=" + _allMSCs.Count);
            DebugBox.Items.Add("");
            int archIndex = 1;
            foreach (Architecture arch in _archs)
            {
                double adaptibility;
                // A positive id labels the architecture, otherwise its 1-based position; the cast
                // gives both branches one type.
                DebugBox.Items.Add("Architecture " + (arch.id <= 0 ? (uint)archIndex : arch.id));
                DebugBox.Items.Add(" Supported req missions: " + arch.algo2supportedReqMissions + ", optional missions: " + arch.algo2supportedOptionalMissons);

                // The candidates include this architecture at cost 0, so it wins unless another
                // covers more missions or ties at cost 0 and is enumerated first.
                Architecture bestarch = LeastCostMaxMissionsArchs(arch, _costThreshold);
                int swcost = 0;
                if (bestarch == null)
                    adaptibility = 0;
                else
                {
                    Architecture a = arch;
                    // With the 800000 threshold, a full-coverage best architecture 250000 away
                    // scores 1 - 250000 / 2 / 800000 = 0.84375 and one 650000 away scores 0.59375;
                    // under partial coverage, 2 supported optional missions out of 4 score 0.25.
                    swcost = Architecture.SWCost(ref a, ref bestarch);
                    // Full coverage scores 1 less half the switch cost's share of the threshold;
                    // partial coverage scores half the optional share.
                    if (bestarch.algo2supportedReqMissions + bestarch.algo2supportedOptionalMissons == _allMSCs.Count)
                        adaptibility = swcost == 0 ? 1 : 1 - Convert.ToDouble(swcost) / 2 / Convert.ToDouble(_costThreshold);
                    else if (bestarch.algo2supportedOptionalMissons == 0)
                        adaptibility = 0;
                    else
                        adaptibility = bestarch.algo2supportedOptionalMissons / 2 / _allMSCsOptionalMissions;
                }
                if (bestarch == null)
                    DebugBox.Items.Add(" No best arch found");
                else
                    DebugBox.Items.Add(" Best arch with tolerable extra cost: support required=" + bestarch.algo2supportedReqMissions + ", opt=" + bestarch.algo2supportedOptionalMissons);
                DebugBox.Items.Add(" SWCost: " + swcost);
                DebugBox.Items.Add("Adaptibility: " + Conversions.ToString(adaptibility));
                DebugBox.Items.Add("");
                archIndex++;
            }
        }

        // The cheapest of the architectures within the threshold that support the most missions
        private Architecture LeastCostMaxMissionsArchs(Architecture arch, UInt32 costThreshold)
        {
            // Strict less-than keeps the first candidate on a cost tie, in the dictionary's
            // enumeration order; null only when there are no candidates.
            Architecture bestArch = null;
            double minArchCost = double.MaxValue;
            foreach (KeyValuePair<Architecture, UInt32> archcost in FindArchsWithinCostThresholdWithMaxMissions(arch, costThreshold))
            {
                if (archcost.Value < minArchCost)
                {
                    minArchCost = archcost.Value;
                    bestArch = archcost.Key;
                }
            }
            return bestArch;
        }

        private Dictionary<Architecture, UInt32> FindArchsWithinCostThresholdWithMaxMissions(Architecture arch, UInt32 costThreshold)
        {
            Dictionary<Architecture, UInt32> archscache = FindArchsWithinCostThreshold(arch, costThreshold);
            double maxMissions = 0;
            foreach (Architecture candidate in archscache.Keys)
                maxMissions = Math.Max(maxMissions, candidate.algo2supportedReqMissions + candidate.algo2supportedOptionalMissons);
            // When no candidate supports anything, all of them tie at 0 and the whole set is
            // returned.
            if (maxMissions == 0)
                return archscache;
            Dictionary<Architecture, UInt32> returnedDic = new Dictionary<Architecture, UInt32>();
            foreach (KeyValuePair<Architecture, UInt32> archcost in archscache)
            {
                // With whole counts, the 0.5 margin keeps exactly those at the maximum: with a
                // maximum of 3, candidates at 3 stay and one at 2 goes.
                if (archcost.Key.algo2supportedOptionalMissons + archcost.Key.algo2supportedReqMissions >= maxMissions - 0.5)
                    returnedDic.Add(archcost.Key, archcost.Value);
            }
            return returnedDic;
        }

        // All architectures whose switch cost from arch is within costThreshold; arch itself at 0
        private Dictionary<Architecture, UInt32> FindArchsWithinCostThreshold(Architecture arch, UInt32 costThreshold)
        {
            Dictionary<Architecture, UInt32> archCostList = new Dictionary<Architecture, UInt32>();
            foreach (Architecture candidateArch in _archs)
            {
                // The architecture itself goes in at cost 0 without computing a switch cost to
                // itself; a switch cost equal to the threshold still counts as within it.
                if (!arch.Equals(candidateArch))
                {
                    Architecture a = arch, c = candidateArch;
                    int swcost = Architecture.SWCost(ref a, ref c);
                    if (swcost <= costThreshold)
                        archCostList.Add(candidateArch, (UInt32)swcost);
                }
                else
                    archCostList.Add(arch, 0);
            }
            return archCostList;
        }

        private void UpdateSupportedMSCsInArchs()
        {
            // Must run first, because FindAllSupportedMissions and the membership test both read
            // the freshly built _allMSCs.
            GenAllMSCSpace();
            foreach (Architecture arch in _archs)
            {
                arch.FindAllSupportedMissions(ref _allMSCs);
                // Counts are reset before counting, so repeated clicks do not accumulate;
                // supported combinations absent from _allMSCs are skipped.
                arch.algo2supportedReqMissions = 0;
                arch.algo2supportedOptionalMissons = 0;
                foreach (MSCombination msc in arch._supportedMSCs)
                {
                    if (!MSCsContain1MSC(_allMSCs, msc))
                        continue;
                    if (msc._isRequired)
                        arch.algo2supportedReqMissions += 1;
                    else
                        arch.algo2supportedOptionalMissons += 1;
                }
            }
        }

        // True when allMSC holds a combination with the same segments in the same order
        private static bool MSCsContain1MSC(List<MSCombination> allMSC, MSCombination msc)
        {
            // Lengths are compared first, so the element loop never indexes past either list;
            // order matters, and two empty combinations match.
            foreach (MSCombination templateMSC in allMSC)
            {
                if (templateMSC._msCombinations.Count != msc._msCombinations.Count)
                    continue;
                int i = 0;
                while (i < msc._msCombinations.Count && msc._msCombinations[i].Equals(templateMSC._msCombinations[i]))
                    i++;
                if (i == msc._msCombinations.Count)
                    return true;
            }
            return false;
        }

        // Segments with the same EnumUnit form a group; a mission takes one segment of each group.
        private void GenAllMSCSpace()
        {
            List<MSCombination> MSCsByGroup = new List<MSCombination>();
            foreach (MissionSegment ms in _missionsegs)
            {
                // A segment opens a new group whenever its EnumUnit exceeds the groups so far,
                // otherwise it joins group EnumUnit; units 1, 2, 2, 3, 3 in file order give groups
                // of 1, 2 and 2 segments. An EnumUnit below 1 indexes before the first group and
                // throws.
                if (ms.EnumUnit > MSCsByGroup.Count)
                {
                    MSCombination msc = new MSCombination();
                    msc.Add(ms);
                    MSCsByGroup.Add(msc);
                }
                else
                    MSCsByGroup[ms.EnumUnit - 1].Add(ms);
            }

            _allMSCs = new List<MSCombination>();
            // One 1-based choice per group, overwritten in place as the recursion advances.
            List<int> groupSelection = new List<int>();
            for (int i = 1; i <= MSCsByGroup.Count; i++)
                groupSelection.Add(1);
            // Yields the product of the group sizes, 1 × 2 × 2 = 4 for the groups above; with no
            // groups, the call indexes an empty list and throws.
            EnumGroupedMissionSegmentsRecursive(1, groupSelection, MSCsByGroup, _allMSCs);
            // Reset here as well as in ResetData, because each run of the new algorithm rebuilds
            // the list.
            _allMSCsOptionalMissions = 0;
            int missionNo = 1;
            foreach (MSCombination msc in _allMSCs)
            {
                DebugBox.Items.Add("Mission " + missionNo + ": " + DisplayMission(msc));
                if (!msc._isRequired)
                    _allMSCsOptionalMissions += 1;
                missionNo++;
            }
        }

        private static string DisplayMission(MSCombination mission)
        {
            string mscStr = "";
            // Each name carries a trailing space and every later one a leading comma, giving
            // "take-off , lowclimbrate : required".
            foreach (MissionSegment ms in mission._msCombinations)
                mscStr += string.IsNullOrEmpty(mscStr) ? ms.Name + " " : ", " + ms.Name + " ";
            return mscStr + (mission._isRequired ? ": required" : ": optional");
        }

        private static void EnumGroupedMissionSegmentsRecursive(int enumUnitNo, List<int> msgroupSelection, List<MSCombination> MSByGroup, List<MSCombination> allMSCs)
        {
            // Each level picks one segment of its group and recurses to the next, and the deepest
            // level emits a combination, so later groups vary fastest and mission 1 takes the
            // first segment of every group.
            for (int selection = 1; selection <= MSByGroup[enumUnitNo - 1]._msCombinations.Count; selection++)
            {
                msgroupSelection[enumUnitNo - 1] = selection;
                if (enumUnitNo == MSByGroup.Count)
                    allMSCs.Add(CreateMSCAccordingToSelection(msgroupSelection, MSByGroup));
                else
                    EnumGroupedMissionSegmentsRecursive(enumUnitNo + 1, msgroupSelection, MSByGroup, allMSCs);
            }
        }

        // Required only when every selected segment is required
        private static MSCombination CreateMSCAccordingToSelection(List<int> msgroupSelection, List<MSCombination> MSByGroup)
        {
            MSCombination msc = new MSCombination();
            msc._isRequired = true;
            for (int group = 1; group <= msgroupSelection.Count; group++)
            {
                // Selections and groups are both 1-based, hence the - 1 on both indexes.
                MissionSegment ms = MSByGroup[group - 1]._msCombinations[msgroupSelection[group - 1] - 1];
                msc.Add(ms);
                if (!ms.IsRequired)
                    msc._isRequired = false;
            }
            return msc;
        }

        // ================ Buttons ================
        private void FromXML_Click(object sender, EventArgs e)
        {
            // Components come before architectures and missions come last, and ReportInputs needs
            // all of them.
            ResetData();
            XMLReadInComponents();
            XMLReadInArchitectures();
            XMLReadInMissions();
            ReportInputs();
        }

        private void PrevAlgo_Click(object sender, EventArgs e)
        {
            // Reuses the last load and never clears the list box, so each click appends another
            // full set of scores.
            Main_PrevAlgo();
        }

        private void NewAlgo_Click(object sender, EventArgs e)
        {
            DebugBox.Items.Add("CostThreshold: " + _costThreshold);
            Main_NewAlgo();
            DebugBox.Refresh();
        }
    }
}
