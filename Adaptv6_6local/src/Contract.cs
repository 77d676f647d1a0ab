using Microsoft.VisualBasic;

using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;

namespace Adaptv6_6local
{
    // Abstraction
    public class Contract
    {
        public string _name;

        public List<PParam> _paramList;

        public List<Rule> _assumptions;
        public List<Rule> _guarantees;

        public Contract()
        {
            _paramList = new List<PParam>();
            _assumptions = new List<Rule>();
            _guarantees = new List<Rule>();
        }

    }

    public class Component : Contract
    {
        public Component()
        {

        }
    }

    // Concrete class for a component instance
    // To support component sharing
    public class PComponentInst
    {
        // inst can be different from type name
        // e.g. CPU can be instantiated to CPUX and CPUY
        public String Name; 
        public PComponent ComponentType;
        public List<PParamInst> ParamList;

        public PComponentInst( string compName, ref PComponent compType )
        {
            ParamList = new List<PParamInst>();
            Name = compName;
            ComponentType = compType;
        }

        public void AddParam(ref PParamInst pparam)
        {
            ParamList.Add(pparam);
        }

        // PRE_COND: static cost checking has passed
        public UInt32 Cost()
        {
            // Returns the first parameter whose type is named "cost"; a component without one
            // costs 0. The text is read with Conversion.Val and rounded, and a negative or
            // oversized value makes the cast to UInt32 wrap around.
            foreach (PParamInst pParamInst in ParamList)
            {
                if (string.Equals( pParamInst._paramType._name, "cost"))
                    return (UInt32) Math.Round( Conversion.Val(pParamInst.ParamValue) );
            }
            return 0;
        }


        public String FindParamValue(String paramName)
        {
            foreach (PParamInst p in ParamList)
            {
                if (p.ParamType._name.Equals(paramName))
                    return p.ParamValue;
            }

            // An empty string means either the parameter is absent or its value is empty; callers
            // cannot tell the two apart.
            return "";
        }

    }

    // A parameter has a name and value
    // The PParam part defines its name and type
    // The Value part assigns a value
    public class PParamInst
    {
        public PParam _paramType;
        public String _paramValue;

        public PParamInst( ref PParam paramType, String paramValue )
        {
            _paramType = paramType;
            _paramValue = paramValue;
        }

        public PParam ParamType
        {
            get { return _paramType; }
            set { _paramType = value; }
        }

        public String ParamValue
        {
            get { return _paramValue; }
            set { _paramValue = value; }
        }
    }

    // Concrete class for Component
    public class PComponent : Component
    {
        String _componentFilename;

        public List<PRule> _ruleList; // For PRules, Pre-conditions


        private Adapt _adaptForm;


        // For a component file in .pcs2 format
        public PComponent(string filename, ref Adapt _adaptForm)
        {

            _ruleList = new List<PRule>();
            _componentFilename = filename;
            this._adaptForm = _adaptForm;
            ParsePaceComponent(filename);

            // each PParam is a lhs expression with a rhs value of type string
            // e.g. "cost" has string type runtime value of 100000
            PParam pParam = new PParam( "cost", "string");
            _paramList.Add(pParam);
        }


        // c.f. implementation of CreatePComponent_TSN
        public PComponent(ref Adapt _adaptForm)
        {

            _ruleList = new List<PRule>();
            _componentFilename = null; // indicates a customized component
            this._adaptForm = _adaptForm;
            
        }

        // Used in managed software

        public PComponent(ref XmlNode compXML)
        {
            _ruleList = new List<PRule>();

            XmlAttribute attr_name = compXML.Attributes["name"];
            if (attr_name == null)
                this._name = "";
            else
                this._name = attr_name.Value.ToString();


            XmlNode child = compXML.FirstChild;

            while (child != null)
            {
                attr_name = child.Attributes["name"];
                if (attr_name != null)
                {
                    string name = attr_name.Value.ToString();
                    // For time being the data type is defaulted as string; 
                    // This is not used in the GUI
                    PParam pParam = new PParam(name, "string");
                    _paramList.Add(pParam);
                }

                child = child.NextSibling;
            }
        }
        // ================ Parse Component File in PACE format .spec
        private void ParsePaceComponent(string filename)
        {
            XmlDocument xmlDoc = new XmlDocument();
            // With a null resolver, external entities and DTDs referenced by the component file
            // are not fetched.
            xmlDoc.XmlResolver = null;
            xmlDoc.Load(filename);

            XmlElement root = xmlDoc.DocumentElement;
            XmlNode name = root.SelectSingleNode("/EOConceptProjectItem/Name");
            this._name = name.InnerText;

            XmlNodeList paramList = root.SelectNodes("/EOConceptProjectItem/Parameters/Parameter");
            foreach (XmlNode item in paramList)
            {
                XmlNode aname = item.SelectSingleNode("Name");
                XmlNode atype = item.SelectSingleNode("ValueType");
                // ValueType text is expected to hold at least two parts split by '.' or ','; the
                // second part becomes the parameter type, and text without a separator makes
                // tokens[1] throw.
                string[] tokens = atype.InnerText.Split(".,".ToCharArray());
                string paramType = tokens[1];
                PParam p = new PParam(aname.InnerText, paramType);
                this._paramList.Add(p);
            }

            // Read in each rule

            XmlNodeList rules = xmlDoc.GetElementsByTagName("Relation");
            foreach (XmlNode rule in rules)
            {
                XmlNode outputParam = rule.SelectSingleNode("OutputParameter");
                // The output parameter's name is taken from its first attribute, whatever that
                // attribute is called.
                String lhs = outputParam.Attributes[0].Value;

                XmlNode operatorNode = rule.SelectSingleNode("ComparisonOperatorType");
                // A relation without a comparison operator is ignored, so only constraint rules
                // reach _ruleList.
                if (operatorNode == null)
                {
                    continue;   // Ignore utility rule
                }

                string oper = string.Empty;
                switch (operatorNode.InnerText)
                {
                    case "GreaterThan":
                        oper = ">";
                        break;
                    case "GreaterThanOrEqual":
                        oper = ">=";
                        break;
                    case "LessThanOrEqual":
                        oper = "<=";
                        break;
                    case "LessThan":
                        oper = "<";
                        break;
                    case "Equal":
                        oper = "=";
                        break;
                    // Any unrecognized operator name is read as "=".
                    default:
                        oper = "=";
                        break;
                }

                string rhs = rule.SelectSingleNode("ExpressionText").InnerText;
                // Only one trailing semicolon is removed.
                if (rhs.EndsWith(";"))
                {
                    int len = rhs.Length;
                    rhs = rhs.Substring(0, len - 1);
                }

                PRule pRule = new PRule(lhs, oper, rhs);
                this._ruleList.Add(pRule);
            }
        }


    }// end of class PComponent


    // Abstract class for a paramter
    public class Param
    {
        public String _name;
        public String _description;
        public String _dataType;

        public Param( String paramName, String dataType )
        {
            this._name = paramName;
            this._dataType = dataType;
        }
    }

   
    // A rule is a string.
    // Its interpretation will be used by a constraint solver
    public class Rule
    {
        public String constraint;
        public Rule( String constr )// for contract only
        {
            constraint = constr;
        }
    }

    // A PRule has LHS oper RHS
    public class PRule : Rule
    {
        public String _lhs; // Param name
        public String _oper;// Operator
        public String _rhs; // Param value, float or seal e.g. =3.14/4.3, <= false
        public bool _isSpecial; // two cases: mod, !
        public bool _unknownType; // to be interpreted with the PComp param defs

        // for PComponent
        public PRule( String lhs, String oper, String rhs )
            :
            base(lhs + oper + rhs)
        {
            _lhs = lhs; _oper = oper; _rhs = rhs;
            _isSpecial = false; _unknownType = false;
        }
    }

    // Only for managed software
    public class SharedCompInsts
    {
        public List<PComponentInst> _componentInsts;

        public SharedCompInsts()
        {
            _componentInsts = new List<PComponentInst>();
        }
        public void Add( ref PComponentInst compinst )
        {
            _componentInsts.Add( compinst );
        }

        public UInt32 Count()
        {
            return (UInt32)_componentInsts.Count;
        }

        public List<PComponentInst> List()
        {
            return _componentInsts;
        }
    }

    public class Flow
    {
        // From componentInsts list
        public uint Origin; 
        public uint Destination;
        public uint FlowType; // Monitoring, Command, Telemetry

    }


    // An architecture consists of
    // 1. component instances
    // 2. topology:: link list
    public class Architecture
    {
        public uint id;
        
        // Only for managed software
        // These component instances are shared between all the archs
        public SharedCompInsts _componentInsts;

        // Only for EPS
        List<GCL> _gcls;

        // id is the "key"
        // each item is a pair of id, component
        // NO dependency on order
        public Dictionary<uint, PComponentInst> _components;
        

        // Only for Engine
        public List<Flow> _flows;

        // There are several mission segments
        // Each mission segment may have different MissionSegmentInsts
        // i.e. requirements on components and resourcess
        public MSCombination _missionsegments;

        // Used to hold combination of MissionSegments
        public List<MSCombination> _supportedMSCs;
        List<bool> missionsegselect;
        int curAdapt;
        public Adapt adaptForm;
        public const int MAXCOST = int.MaxValue;
        public double algo2supportedReqMissions;
        public double algo2supportedOptionalMissons;

        // Only for managed software
        public Architecture( ref SharedCompInsts sharedcomps )
        {
            id = 0;
            _gcls = new List<GCL>();
            _components = new Dictionary<uint, PComponentInst>();
            _flows = new List<Flow>();
            missionsegselect = new List<bool>();
            curAdapt = 0;
            algo2supportedReqMissions = 0;
            algo2supportedOptionalMissons = 0;
           

            _componentInsts = sharedcomps;
        }

        // Only for EPS
        public Architecture(ref Adapt aForm)
        {
            id = 0;
            _gcls = new List<GCL>();
            _components = new Dictionary<uint, PComponentInst>();
            _flows = new List<Flow>();
            missionsegselect = new List<bool>();
            curAdapt = 0;
            algo2supportedReqMissions = 0;
            algo2supportedOptionalMissons = 0;
            
            adaptForm = aForm;
        }

        // Only for Engine
        public Architecture(ref XmlNode archXML, ref Adapt aform)
        {
            id = 0;
            _gcls = new List<GCL>();
            _components = new Dictionary<uint, PComponentInst>();
            _flows = new List<Flow>();
            missionsegselect = new List<bool>();
            curAdapt = 0;
            algo2supportedReqMissions = 0;
            algo2supportedOptionalMissons = 0;
            

            adaptForm = aform;

            // Conversion.Val reads the leading numeric part of the text and returns 0 when there
            // is none, so a malformed id becomes 0 rather than throwing.
            id = (uint)(Math.Round(Conversion.Val(archXML.Attributes["id"].Value.ToString())));

            XmlNodeList xmlDeviceList = archXML.SelectNodes("Device");

            // Accepts either "Device" or "device" elements, but not a mix: the lowercase set is
            // read only when no capitalized one exists. Links are handled the same way below.
            if (xmlDeviceList == null || xmlDeviceList.Count == 0)
                xmlDeviceList = archXML.SelectNodes("device");

            for ( int i = 0; i <= xmlDeviceList.Count-1; i = i+1 )
            {
                XmlNode deviceNode = xmlDeviceList.Item(i);

                string devName = deviceNode.Attributes["name"].Value.ToString().Trim();

                uint devId = (uint) Math.Round(Conversion.Val(deviceNode.Attributes["id"].Value.ToString()));

                PComponent compType = aform.FindComponentType(devName);
                PComponentInst compInst = new PComponentInst( devName, ref compType );
                
                XmlNode paramNode = deviceNode.FirstChild;
                while (paramNode != null)
                {
                    // Every child node of a device must carry a "name" attribute; a comment or
                    // text node has no attributes, and indexing into them throws.
                    String paramName = paramNode.Attributes["name"].Value.ToString();
                    PParam paramType = aform.ParseParamType(ref compInst, paramName);
                    if (paramType != null)
                    {
                        String paramValue = paramNode.Attributes["value"].Value.ToString().Trim();
                        if (paramName.Equals("cost"))
                        {
                            // Cost values in the file are scaled by 1,000,000 and stored as
                            // integer text, so "2.5" becomes "2500000". Convert.ToUInt32 throws
                            // OverflowException on negative results or results above
                            // UInt32.MaxValue, which means file values above about 4294.967295.
                            UInt32 paramValueFormatted = Convert.ToUInt32(Conversion.Val(paramValue) * 1000000);
                            paramValue = paramValueFormatted.ToString();
                        }


                        PParamInst paramInst = new PParamInst(ref paramType, paramValue);
                            
                        compInst.AddParam( ref paramInst );
                    }

                    paramNode = paramNode.NextSibling;


                }
                
                // Dictionary.Add throws ArgumentException on a repeated device id, so ids must be
                // unique within one architecture.
                _components.Add(devId, compInst);
            } 

            XmlNodeList links = archXML.SelectNodes("Link");

            if (links == null || links.Count == 0)
                links = archXML.SelectNodes("link");

            for (int j = 0; j <= links.Count-1; j++) 
            {
                XmlNode xmlLink = links.Item(j);
                Flow flow = new Flow();

                flow.Origin = (uint) Math.Round(Conversion.Val(xmlLink.Attributes["source"].Value.ToString()));

                flow.Destination = (uint)Math.Round(Conversion.Val(xmlLink.Attributes["sink"].Value.ToString()));

                flow.FlowType = (uint)Math.Round(Conversion.Val(xmlLink.Attributes["flow"].Value.ToString()));

                _flows.Add(flow);
            }
        }
        
        public Architecture()
        {
            id = 0;
            _gcls = new List<GCL>();
            _components = new Dictionary<uint, PComponentInst>();
            _flows = new List<Flow>();
            missionsegselect = new List<bool>();
            curAdapt = 0;
            algo2supportedReqMissions = 0;
            algo2supportedOptionalMissons = 0;
            
        }
        //============================================ FindAllSupportedMissions ===========================
        public void FindAllSupportedMissions( ref List<MSCombination> allMSC )
        {
            _supportedMSCs = new List<MSCombination>();

            foreach (MSCombination msc in allMSC)
            {
                MSCombination current = msc;
                if (SupportThisMission( ref current ))
                    _supportedMSCs.Add( current );
            }
        }

        // Key function
        // See if missionsegs demands can be met by this arch
        // at the component type level only
        // Resource quantities are checked if an architecture is selected
        private bool SupportThisMission( ref MSCombination msc )
        {
            // Starts true so a combination with no segments passes; any segment that fails on this
            // architecture turns it false.
            bool passCheck = true; // Otherwise all archs will fail

            foreach (MissionSegment mseg in msc._msCombinations)
            {
                MissionSegment segment = mseg;
                Architecture self = this;
                if ( ! adaptForm.CheckMSonArch(ref segment, ref self)  )
                    passCheck = false;
            }

            return passCheck;
        }

        public PComponentInst FindCoreCompInst()
        {
            foreach (PComponentInst c in _components.Values)
            {
                if (c.Name.Equals("Core"))
                    return c;
            }

            // Engine architectures must contain an instance named exactly "Core".
            throw new Exception("Invalid engine: Cannot find core");
        }
        // ==== Used only for EPS
        // one architecture config parser;
        public void EPS_ParseArch(string oneline)
        {
            // multiple lines to be executed on the above command lines;
            // something like
            // genX, ctrlX, posA; genY, ctrlY, posB;
            // each instruct configures a GCL
            // lines of commands as one architecture;
            string[] lines = oneline.Split((";".ToCharArray()));

            // An empty piece, such as the one after a trailing ';', is skipped; a piece with fewer
            // than three comma-separated words makes words[1] or words[2] throw. Text before the
            // first ':' in the first word is dropped.
            foreach (string s in lines)
            {
                if (s.Trim().Length == 0)
                    continue;
                string[] words = s.Split((",".ToCharArray()));
                string gname = words[0].Substring((words[0].IndexOf(":") + 1)).Trim();
                Architecture self = this;
                GCL gcl = new GCL( ref self, gname, words[1].Trim(), words[2].Trim() );
                _gcls.Add(gcl);
            }
        }



        //=========================================================================
        //============= Process all subsets of valid missions to determine costs
        //============= Key Function
        // return the number of added benefit for one
        // run
        public int Adaptibility(ref List<MissionSegment> missionsegs)
        {
            // Each missseg has a selection attribute
            UInt32 msgnum = (UInt32) missionsegs.Count;
            // Starts at 1 and runs to msgnum inclusive, so exactly msgnum flags are appended, one
            // per mission segment. The list is cleared first, so every call starts from the same
            // flags.
            missionsegselect.Clear();
            for ( UInt32 i = 1; i <= msgnum; i++ )
            {
                missionsegselect.Add(false); // by default, these are not supported
            }

            // curAdapt accumulates across all subsets within one run, so it has to be reset before
            // the recursion starts.
            curAdapt = 0;
            // Passing a count of zero would index slot -1 in CalAdapt, so this relies on
            // missionsegs being non-empty.
            CalAdapt(missionsegselect.Count); // and add up all the additional benefits with those costs
            return curAdapt;
        }


        // makes subsets of missionsegselect from empty to full   
        // Shared architectures across missions are considered in CostForMSC method

        private void CalAdapt(int mssize)
        {
            // Enumerates all 2^n true/false assignments of missionsegselect by fixing the highest
            // index and recursing on the rest; each full assignment is scored once by
            // CalAdaptInDetail. Example: with 3 segments this yields 8 calls, one of them
            // all-false.
            if ( mssize == 1 )
            {
                this.missionsegselect[0] = true;
                this.CalAdaptInDetail(ref missionsegselect);
                this.missionsegselect[0] = false;
                this.CalAdaptInDetail(ref missionsegselect);
            } else
            {
                // Index mssize-1 is the last slot still free at this depth; it is set, recursed
                // on, then cleared and recursed again, so every slot is back to false when the
                // call returns.
                this.missionsegselect[mssize - 1] = true;
                this.CalAdapt(mssize - 1);
                this.missionsegselect[mssize - 1] = false;
                this.CalAdapt(mssize - 1);
            }
        }

        //====== Case when one subset is fixed
        // missionsegselect indicates which element is taken
        private void CalAdaptInDetail(ref List<bool> missionsegselect)
        {
            int benefit, archCost;
            string mscstring, debugString;
            int contrib;

            // The all-false subset carries no mission and is skipped, so with n segments only 2^n
            // - 1 subsets reach the debug list.
            if (allFcases( ref missionsegselect ))
                return;

            mscstring = OutputMissionSegCombination(ref missionsegselect);
            debugString = "MSC: " + mscstring + ".";

            if (!SupportThisMSCombination(ref missionsegselect))
                debugString += " not supported,";
            
            // Process the benefit
            benefit = MSCombination.Benefit( ref missionsegselect, ref adaptForm._optionalmissionsegs );

            // Process the cost
            archCost = Costs( ref missionsegselect, ref adaptForm._optionalmissionsegs, ref adaptForm._archs );

            // MAXCOST means no other architecture supports this subset; the subset is reported but
            // adds nothing to curAdapt, rather than subtracting int.MaxValue.
            if (archCost == MAXCOST)
                debugString += " cost inf, ";
            else
            {
                // Example: benefit 50 and reconfiguration cost 30 add 20 to curAdapt; a cost above
                // the benefit makes the contribution negative.
                contrib = benefit - archCost;
                curAdapt += contrib;
                debugString += " contributes " + Conversions.ToString(benefit) + "-" + Conversions.ToString(archCost) + "=" + Conversions.ToString(contrib);
            }
            adaptForm.DebugBox.Items.Add(debugString);

        }

        // Exclusive combinations attribute
        public static bool allFcases( ref List<bool> missionsegselect)
        {
            foreach (bool val in missionsegselect) {
                if (val)
                    return false;
            }

            return true;
        }

        // Used for printing information
        private string OutputMissionSegCombination( ref List<bool> msselected )
        {
            string str = string.Empty;
            MissionSegment currmseg;

            for (int pointer = 0; pointer < msselected.Count; pointer++)
            {
                if (msselected[pointer])
                {
                    currmseg = adaptForm._optionalmissionsegs[pointer];
                    if (string.IsNullOrEmpty(str))
                        str = currmseg.Name;
                    else
                        str = str + ", " + currmseg.Name;
                }
            }

            return str;
        }

        
        // missionsegselect: values are changed
        private bool SupportThisMSCombination( ref List<bool> missionsegselect )
        {
            UInt32 pc;
            MissionSegment currmseg;

            uint optmsegcount = (uint)(missionsegselect.Count - 1);

            // Index i of the flag list is matched to _optionalmissionsegs[i], so both lists must
            // have the same order and the optional list must be at least as long. With an empty
            // flag list, Count - 1 wraps to uint.MaxValue and the loop would index out of range.
            for (pc = 0; pc <= optmsegcount; pc = pc + 1)
            {
                if (missionsegselect[(int)pc])
                {
                    currmseg = this.adaptForm._optionalmissionsegs[(int)pc];
                    if (!this._missionsegments.Contain(ref currmseg))
                        return false; // cannot support this combination
                }
            }
            return true;
        }

        // Does not support cyclic connections
        // This is the key function * invoked by Adapt Form pace mapper
        // This function answers "How much to switch an arch to conduct the missions in missionsegselect"
        // Notice the returned function is cost not benefit
        public int Costs(ref List<bool> missionsegselect, ref List<MissionSegment> optMS, ref List<Architecture> allArchs)
        {            
            // Get the one with least cost
            int min;

            // satisfy the current missions
            if (SupportThisMSCombination( ref missionsegselect ))
                return 0;

            // Gather the costs across architectures
            min = MAXCOST;
            foreach (Architecture archj in allArchs)
            {
                // Exclude comparison to itself
                if (!archj.Equals(this) && archj.SupportThisMSCombination(ref missionsegselect))  
                {
                    Architecture self = this;
                    Architecture other = archj;
                    int dist = CostForMSC(ref self, ref other, ref missionsegselect, ref optMS);
                    if (min > dist)
                        min = dist;                    
                }
            }

            return min; // 
        }


        // Hypothetically, assume arch1 was used to implement arch2 and embed as many subsystems as possible
        // Then incrementally modify the new architecture using arch2 to meet mission segments
        public int CostForMSC(ref Architecture arch1, ref Architecture archj, ref List<bool> msselect, ref List<MissionSegment> optMS)
        {
            return SWCost(ref arch1, ref archj);
        }

        // calculate the cost of arch2 given arch1

        // Assume this arch was intended first without migration
        // Now a new arch tries to conduct a target msc 
        // Shared architectures across missions
        
        public static int SWCost(ref Architecture arch1, ref Architecture archj)
        {
            int totalcost = 0;

            List<PComponentInst> compInstList1 = arch1.GetAllComponentInsts();
            List<PComponentInst> compInstList2 = archj.GetAllComponentInsts();

            // Charges for each component of archj: its full cost when arch1 has no instance of the
            // same name, otherwise only the increase in cost. Example: 3,000,000 in archj against
            // 2,000,000 in arch1 adds 1,000,000; if archj's is cheaper, it adds 0.
            foreach (PComponentInst comp in compInstList2)
            {
                PComponentInst current = comp;
                // comp may already exist, we only have to evolve already existed components
                if (HasComponent(ref compInstList1, ref current))
                {
                    // if compInstList1 has comp2, then change cost from one to the altered one.                
                    PComponentInst existsComp = FindComponentWithSameType(ref compInstList1, ref current);
                    if (existsComp == null)
                    {
                        MessageBox.Show("Internal Error");
                        return 0;
                    }

                    UInt32 rjc = comp.Cost();
                    UInt32 r1c = existsComp.Cost();

                    UInt32 differenceincost;
                    // Comparison is done in UInt32 so that rjc - r1c runs only when it cannot go
                    // below zero.
                    if (rjc < r1c)  // arj is less expensive than ar1
                    {
                        differenceincost = 0; // Shrink the subsystem (e.g. 128mb SDRAM to 64 mb SDRAM)
                        // Does not need to change the quantity of the irem. Try to minimize the number of supptes needed
                    }
                    else
                        differenceincost = rjc - r1c;
                    // Cost values above int.MaxValue become negative when cast, which would lower
                    // the total.
                    totalcost += (int)differenceincost;
                }

                else
                { // Consider component rjc does not exist in comp1
                    totalcost += (int)comp.Cost();
                }
            }

            return totalcost;
        }

        // Does not properly handle the special case of multiple same comps
        // e.g. CPUX and CPUY both of CPU type
        // For managed software, Assume every TSN component has a unique type
        public static PComponentInst FindComponentWithSameType(ref List<PComponentInst> compList, ref PComponentInst comp)
        {
            foreach (PComponentInst c in compList)
            {
                // Matches by instance name, not by ComponentType, so CPUX and CPUY are never
                // treated as the same component.
                if (c.Name.Equals(comp.Name)) // The type name uniquely identifies a type
                    return c;
            }
            return null;
        }
        private static bool HasComponent(ref List<PComponentInst> compInstList, ref PComponentInst comp2) // search to see if compInstList has comp2
        {
            foreach (PComponentInst comp1 in compInstList)
            {
                if (comp1.Name.Equals(comp2.Name))
                    return true;
            }
            return false;
        }

        // Calculate the extra cost required to
        // Used for Paces old data
        public int EPS_CostForMSC(ref Architecture arch1, ref Architecture archj, ref List<bool> msselect, ref List<MissionSegment> optMS)
        {
            List<PComponentInst> compInstList1 = arch1.GetAllComponentInsts();
            List<PComponentInst> compInstList2 = archj.GetAllComponentInsts();
            int extracost = 0;

            foreach (PComponentInst c in compInstList2)
            {                
                // List.Contains compares references here, so a component counts as present only if
                // it is the very same instance object.
                if ( !compInstList1.Contains( c ) )
                    extracost += (int) c.Cost();
            }

            return extracost;
        }

        public List<PComponentInst> GetAllComponentInsts()
        {
            // Always reads from _components; the GCL list is not consulted here.
            return EngineGetAllComponentInsts();
        }

        private List<PComponentInst> EngineGetAllComponentInsts()
        {
            List<PComponentInst> componentInsts = new List<PComponentInst>();
            foreach (PComponentInst component in this._components.Values)
            {
                componentInsts.Add(component);
            }

            return componentInsts;
        }
        private List<PComponentInst> GCLGetAllComponentInsts()
        {
            List<PComponentInst> componentInsts = new List<PComponentInst>();

            foreach (GCL eachgcl in _gcls)
            {
                PComponentInst comp = eachgcl._generator;
                if (!componentInsts.Contains(comp))
                    componentInsts.Add(comp);
                comp = eachgcl._load;
                if (!componentInsts.Contains(comp))
                    componentInsts.Add(comp);
                comp = eachgcl._connection;
                if (!componentInsts.Contains(comp))
                    componentInsts.Add(comp);
            }

            return componentInsts;
        }

    }


    public class GCL
    {
        // Instances and Types
        public PComponentInst _generator;
        public PComponentInst _connection;
        public PComponentInst _load;

        public GCL( ref Architecture arch, string gen, string conn, string ld )
        {
            _generator = null;
            _connection = null;
            _load = null;

            // A name that matches no shared instance leaves its field null. When several instances
            // share a name, the last one wins.
            foreach (PComponentInst ip in arch._componentInsts._componentInsts)
            {
                if (string.Equals(ip.Name, gen))
                    _generator = ip;
                if (string.Equals(conn, ip.Name))
                    _connection = ip;
                if (string.Equals(ld, ip.Name))
                    _load = ip;
            }
        }
    }

    
    

    public class PParam : Param
    {
        public PParam( String paramName, String dataType )
            :
            base(paramName, dataType)
        {
        }
    }

    // A set of mission segments; required when its segments make it so
    public class MSCombination
    {
        public List<MissionSegment> _msCombinations;
        public bool _isRequired;

        public MSCombination()
        {
            _msCombinations = new List<MissionSegment>();
            _isRequired = false;
        }

        public void Add( MissionSegment mseg )
        {
            _msCombinations.Add(mseg);
        }

        // Compares by reference
        public bool Contain( ref MissionSegment ms )
        {
            return _msCombinations.Contains(ms);
        }

        // Sum of the benefits of the selected positions of optMS
        public static int Benefit( ref List<bool> missionsegselect, ref List<MissionSegment> optMS )
        {
            int b = 0;
            for (int pointer = 0; pointer < missionsegselect.Count; pointer++)
            {
                if (missionsegselect[pointer])
                    b += optMS[pointer].Benefit;
            }
            return b;
        }
    }

    public class MissionSegment
    {
        public string Name;        // Rename to ID?
        public int Benefit;        // BENEFIT_VALUE,
        public bool IsRequired;    // REQUIRED_FLAG
        public int EnumUnit;
        public MissionSegment( string msname, string req ) // "" no required # can be only req or unknown
        {
            this.Name = string.Empty;
            this.Benefit = 0;
            this.IsRequired = false;
            this.EnumUnit = -1;

            this.Name = msname;

            // Any text containing "required" marks the segment as required, so "not required"
            // counts too.
            if (req.Contains("required"))
                this.IsRequired = true;
            else
                this.IsRequired = false;
        }

        // Only for managed software
        // from xml
        // Read a xml node and return a constructed MSegment
        public MissionSegment(ref XmlNode xmlMission)
        {
            this.Name = string.Empty;
            this.Benefit = 0;
            this.IsRequired = false;
            this.EnumUnit = -1;

            XmlAttribute attr_name = xmlMission.Attributes["name"];
            if (attr_name == null)
                this.Name = "";
            else
                this.Name = attr_name.Value.ToString();

            XmlAttribute attr_required = xmlMission.Attributes["required"];
            // A missing "required" attribute means the segment is required; only the value "true",
            // in any letter case, keeps it required when the attribute is present.
            if (attr_required == null)
                this.IsRequired = true;
            else
            {
                if (attr_required.Value.ToString().Equals("true", StringComparison.OrdinalIgnoreCase))
                    this.IsRequired = true;
                else
                    this.IsRequired = false;
            }

            XmlAttribute attr_enumunit = xmlMission.Attributes["enumunit"];
            if (attr_enumunit == null)
                this.EnumUnit = -1;
            else
                this.EnumUnit = (int)(Math.Round(Conversion.Val(attr_enumunit.Value.ToString())));

            XmlNode child = xmlMission.FirstChild;
            while (child != null)
            {
                
                // Making sure that name of benefit not null before performing operation on it
                XmlAttribute attr_benefit = child.Attributes["name"];
                // Only the first child named "benefit" is read; the method returns at that point,
                // so later children are never looked at. A child without attributes, such as text,
                // makes child.Attributes null and throws.
                if (attr_benefit != null)
                {
                    if ("benefit".Equals(attr_benefit.Value.ToString(), StringComparison.OrdinalIgnoreCase))
                    {
                        this.Benefit = (int)(Math.Round(Conversion.Val(child.Attributes["value"].Value.ToString())));
                        return;
                    }
            }

                child = child.NextSibling;
            }

        }
    }//end class MissionSegment
}
