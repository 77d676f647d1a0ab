/*
 * Drives the form through its private click handlers by reflection and checks the lines they leave
 * in the list box. Loaded walks up from the test binary's folder to the example folder and makes
 * it the current directory, which the form's bare file names need. That setting is process-wide,
 * so the tests run one at a time. The later tests call Architecture's methods directly, some on
 * hand-built architectures.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Adaptv6_6local;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Adapt v6.6 driven through its own buttons on the inputs in 001's example folder.
public class Adapt66Tests
{
    const BindingFlags Flags = BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public;

    static void Click(Adapt f, string handler)
    {
        // Handlers get a null sender, which none of them reads.
        typeof(Adapt).GetMethod(handler, Flags).Invoke(f, new object[] { null, EventArgs.Empty });
    }

    static List<string> Lines(Adapt f)
    {
        return ((ListBox)typeof(Adapt).GetField("DebugBox", Flags).GetValue(f)).Items.Cast<object>().Select(o => o.ToString()).ToList();
    }

    static Adapt Loaded()
    {
        var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
        // Climbs until some parent holds the example folder; if none does, Parent turns null past
        // the root and the loop throws.
        while (!Directory.Exists(Path.Combine(dir.FullName, "Adaptv6_6local/example")))
            dir = dir.Parent;
        Environment.CurrentDirectory = Path.Combine(dir.FullName, "Adaptv6_6local/example");
        var f = new Adapt();
        Click(f, "FromXML_Click");
        return f;
    }

    static List<string> Scores(Adapt f)
    {
        return Lines(f).Where(l => l.StartsWith("Adaptibility: ")).ToList();
    }

    [Fact]
    public void FromXmlReadsTheInputsWithCostsInMillions()
    {
        var f = Loaded();
        Assert.Contains("Total: 3 component types,3 architectures,5 mission segments.", Lines(f));
        Assert.Equal(new uint[] { 1500000, 100000 }, f._archs[0]._components.Values.Select(c => c.Cost()));
    }

    [Fact]
    public void PrevAlgoScoresEachArchitectureTheSameEachTime()
    {
        var f = Loaded();
        Click(f, "PrevAlgo_Click");
        Assert.Contains("MSC: highclimbrate, largecruisedistance. not supported, contributes 750000-650000=100000", Lines(f));
        Click(f, "PrevAlgo_Click");
        var once = new[] { "Adaptibility: 450000", "Adaptibility: 1250000", "Adaptibility: 1500000" };
        // Two clicks give the same three scores twice, so one scoring run leaves nothing that
        // changes the next.
        Assert.Equal(once.Concat(once), Scores(f));
    }

    [Fact]
    public void NewAlgoFindsTheBestArchitectureWithinTheThreshold()
    {
        var f = Loaded();
        Click(f, "NewAlgo_Click");
        var lines = Lines(f);
        Assert.Contains("Total Missions=4", lines);
        Assert.Contains("Mission 1: take-off , lowclimbrate , midcruisedistance : required", lines);
        // Switch costs of 650000 and 250000 give 1 - cost / 1600000 = 0.59375 and 0.84375, and a
        // cost of 0 gives 1.
        Assert.Equal(new[] { " SWCost: 650000", " SWCost: 250000", " SWCost: 0" }, lines.Where(l => l.StartsWith(" SWCost")));
        Assert.Equal(new[] { "Adaptibility: 0.59375", "Adaptibility: 0.84375", "Adaptibility: 1" }, Scores(f));
    }

    static Architecture WithParts(params object[] parts)
    {
        var arch = new Architecture();
        // parts alternates name and cost; keys are the even indexes, and each instance has no
        // component type and just a cost parameter.
        for (int i = 0; i < parts.Length; i += 2)
        {
            PComponent type = null;
            var inst = new PComponentInst((string)parts[i], ref type);
            var costType = new PParam("cost", "string");
            var cost = new PParamInst(ref costType, parts[i + 1].ToString());
            inst.AddParam(ref cost);
            arch._components.Add((uint)i, inst);
        }
        return arch;
    }

    [Fact]
    public void SWCostChargesAddedComponentsAndCostIncreasesOnly()
    {
        var small = WithParts("Core", 0, "Fan", 100);
        var large = WithParts("Core", 0, "Fan", 250, "Tank", 40);
        // Small to large charges the Fan increase 250 - 100 = 150 plus the added Tank's 40, 190 in
        // all; the reverse, a decrease and a removal, costs 0.
        Assert.Equal(190, Architecture.SWCost(ref small, ref large));
        Assert.Equal(0, Architecture.SWCost(ref large, ref small));
    }

    [Fact]
    public void FindAllSupportedMissionsDropsCombinationsWithAFailingSegment()
    {
        var f = Loaded();
        var seg = f._missionsegs.ToDictionary(m => m.Name);
        var takeOff = new MSCombination();
        takeOff.Add(seg["take-off"]);
        var farAway = new MSCombination();
        farAway.Add(seg["take-off"]);
        farAway.Add(seg["largecruisedistance"]);
        // The empty combination has no segment that can fail, so it is kept, while the first
        // architecture fails largecruisedistance and the second combination is dropped.
        var all = new List<MSCombination> { takeOff, farAway, new MSCombination() };
        f._archs[0].FindAllSupportedMissions(ref all);
        Assert.Equal(new[] { takeOff, all[2] }, f._archs[0]._supportedMSCs);
    }

    [Fact]
    public void EpsArchitectureLineMayEndWithASemicolon()
    {
        var shared = new SharedCompInsts();
        var arch = new Architecture(ref shared);
        arch.EPS_ParseArch("a:genX, ctrlX, posA; genY, ctrlY, posB;");
        // Two groups give two GCL entries, so the trailing semicolon adds none; _gcls is private,
        // hence the reflection.
        Assert.Equal(2, ((List<GCL>)typeof(Architecture).GetField("_gcls", Flags).GetValue(arch)).Count);
    }
}
