/*
 * Tests how the field results handler behaves: each test seeds format and reference rows through
 * Host, attaches the handler, then edits cells and checks the values and column error codes the
 * handler leaves. Rows added before Attach are only input; the checks run after an edit that comes
 * after Attach. Recorder is a handler plugin that the first test loads from a copy of this test
 * assembly. The Result prefix and Result_ build the result rows most tests share, and they differ
 * only in time, parameter, value, unit and remark.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using SyreRa.EDP;
using Xunit;

namespace Tests.Plugin.Handler
{
    /// <summary>A handler plugin as the engine finds it in Plugins/Handlers: it notes its calls in the format.</summary>
    public class Recorder
    {
        /// <summary>
        /// ExtendedProperties returns null for a missing key, and object-plus-string concatenation
        /// treats null as empty, so the first call stores "before;" and the second makes it
        /// "before;after;".
        /// </summary>
        public void BeforeAddDataHandlers(EddFormatDefinition efd) => efd.ExtendedProperties["calls"] += "before;";
        public void AfterAddDataHandlers(EddFormatDefinition efd) => efd.ExtendedProperties["calls"] += "after;";
    }
}

public class FieldResultsTests
{
    /// <summary>
    /// xUnit creates a new instance of the test class for each test, so every test gets its own
    /// Host with freshly loaded schemas and empty tables.
    /// </summary>
    private readonly Host _Host = new Host();
    /// <summary>
    /// The prefix stops after the hour, so Result_ appends minutes and seconds: "00:00" gives
    /// 2024-03-15 10:00:00 and "05:00" gives 10:05:00.
    /// </summary>
    private const string Result = "sys_loc_code=MW01;sys_sample_code=MW01-e1;fraction=N;sample_matrix_code=WG;result_date=2024-03-15 10:";

    private DataRow Result_(string time, string cas, string value, string unit, string remark = "")
        => _Host.Add("FieldResults_v1", $"{Result}{time};cas_rn={cas};result_value={value};result_unit={unit};remark={remark}");

    [Fact]
    public void AttachWiresTheRoutinesAndCallsThePluginsAroundIt()
    {
        string folder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName());
        Directory.CreateDirectory(Path.Combine(folder, "Plugins", "Handlers"));
        // The test assembly holds Recorder, so copying it into Plugins/Handlers under a new name
        // lets the handler find that type there as a plugin.
        File.Copy(GetType().Assembly.Location, Path.Combine(folder, "Plugins", "Handlers", "Recorder.dll"));
        // The format file name is set inside the temporary folder, next to the Plugins directory,
        // and the test then expects the plugin calls.
        _Host.Efd.Filename = Path.Combine(folder, "EDGE_Handler.xsd");
        _Host.Add("rt_mth_anl_group_member", "method_analyte_group_code=FIELD;cas_rn=PH;remark=numeric");
        DataRow ph = Result_("00:00", "PH", "7", "pH units", "FIELD");
        _Host.Attach();
        // Both plugin hooks ran, once each and in this order, around the wiring done by
        // AddDataHandlers.
        Assert.Equal("before;after;", _Host.Efd.ExtendedProperties["calls"]);
        // PH is listed as a numeric member of the FIELD group, so a non-numeric value entered
        // after attaching must be flagged.
        ph["result_value"] = "abc";
        Assert.Equal("ERR_RESULT_VALUE", ph.GetColumnError("result_value"));
    }

    [Fact]
    public void TextResultIsAcceptedOnlyForAnEdgeTextMember()
    {
        _Host.Add("rt_mth_anl_group_member", "method_analyte_group_code=FIELD;cas_rn=PH;remark=numeric");
        _Host.Add("rt_mth_anl_group_member", "method_analyte_group_code=FIELD;cas_rn=COLOR;remark=EDGE_TEXT");
        // The COLOR row starts empty and gets text only after Attach, so its check runs on that
        // edit.
        DataRow ph = Result_("00:00", "PH", "7", "pH units", "FIELD"), color = Result_("00:00", "COLOR", "", "", "FIELD");
        _Host.Attach();
        ph["result_value"] = "abc";
        color["result_value"] = "murky";
        Assert.Equal("ERR_RESULT_VALUE", ph.GetColumnError("result_value"));
        // COLOR's member remark is EDGE_TEXT, so free text raises no error, while the same kind of
        // edit on PH does.
        Assert.Equal("", color.GetColumnError("result_value"));
        ph["result_value"] = "7.2";
        // A valid number removes the ERR_RESULT_VALUE code that the earlier edit set.
        Assert.Equal("", ph.GetColumnError("result_value"));
    }

    [Fact]
    public void ActionLevelsFlagResultsOutsideTheirRange()
    {
        // ALL has an empty lookup_desc and MW02_STD names MW02, and the later checks show a level
        // only applies at the location it names.
        _Host.Add("rt_lookup", "lookup_type=EDGE_ACTION_LEVEL;lookup_code=ALL;lookup_desc=");
        _Host.Add("rt_lookup", "lookup_type=EDGE_ACTION_LEVEL;lookup_code=MW02_STD;lookup_desc=MW02");
        _Host.Add("dt_action_level_parameter", "action_level_code=MW02_STD;param_code=COND;unit=uS/cm;warning_level=1000");
        // The factor 1000 turns mS/cm into uS/cm, so a reading given in mS/cm is multiplied by
        // 1000 before it is compared with a level in uS/cm.
        _Host.Add("rt_unit_conversion_factor", "reported_unit=mS/cm;target_unit=uS/cm;conversion_factor=1000");
        DataRow cond = Result_("00:00", "COND", "500", "uS/cm");
        cond["sys_loc_code"] = "MW02";
        _Host.Attach();
        cond["result_value"] = "1500";
        // 1500 uS/cm is above MW02_STD's warning level of 1000 at MW02.
        Assert.Equal("ERR_ATTENTION", cond.GetColumnError("result_value"));
        cond["result_value"] = "900";
        Assert.Equal("", cond.GetColumnError("result_value"));
        cond["result_unit"] = "mS/cm";
        // The 900 stays, but it is now read as 900 mS/cm, which is 900000 uS/cm, far above 1000.
        Assert.Equal("ERR_ATTENTION", cond.GetColumnError("result_value"));
        // A unit without a conversion factor clears the flag.
        cond["result_unit"] = "S/m";
        Assert.Equal("", cond.GetColumnError("result_value"));
        // The level is bound to MW02.
        cond["sys_loc_code"] = "MW01";
        cond["result_unit"] = "uS/cm";
        cond["result_value"] = "1500";
        Assert.Equal("", cond.GetColumnError("result_value"));
        // Each level converts the result afresh: 0.5 mS/cm is below ALL's minimum, and within MW02_STD.
        _Host.Add("dt_action_level_parameter", "action_level_code=ALL;param_code=COND;unit=uS/cm;warning_level_min=2000");
        cond["sys_loc_code"] = "MW02";
        cond["result_unit"] = "mS/cm";
        cond["result_value"] = "0.5";
        // 0.5 mS/cm times 1000 is 500 uS/cm. That is under MW02_STD's warning level of 1000, and
        // the test expects no flag after both levels are checked.
        Assert.Equal("", cond.GetColumnError("result_value"));
    }

    [Fact]
    public void EmptyResultNeedsALimitAQualifierAndNoDetection()
    {
        // The row has no result_value, so the empty-result rule applies: a quantitation limit,
        // detect_flag N and a qualifier.
        DataRow benzene = _Host.Add("FieldResults_v1", Result + "00:00;cas_rn=BENZENE;quantitation_limit=1;detect_flag=N;qualifier=<");
        _Host.Attach();
        benzene["qualifier"] = ">";
        Assert.Equal("", benzene.GetColumnError("result_value"));
        benzene["qualifier"] = DBNull.Value;
        // Once the qualifier is removed the empty result lacks it, and ERR_QUAL is set on
        // result_value rather than on qualifier.
        Assert.Equal("ERR_QUAL", benzene.GetColumnError("result_value"));
    }

    [Fact]
    public void AlkalinityIsCalculatedFromTitratorAndVolume()
    {
        // The remark placeholders {ALK}, {VOL} and {TITRATOR} mark which member of the Alkalinity
        // group plays each role in the calculation.
        _Host.Add("rt_mth_anl_group_member", "method_analyte_group_code=Alkalinity;cas_rn=ALK;remark={ALK};default_units=mg/L");
        _Host.Add("rt_mth_anl_group_member", "method_analyte_group_code=Alkalinity;cas_rn=VOL;remark={VOL};default_units=mL");
        _Host.Add("rt_mth_anl_group_member", "method_analyte_group_code=Alkalinity;cas_rn=TITR;remark={TITRATOR};default_units=mL");
        // The FieldSample_v1 row for sample MW01-e1 receives the calculated value with its unit as
        // text.
        _Host.Add("FieldSample_v1", "sys_loc_code=MW01;sys_sample_code=MW01-e1");
        Result_("00:00", "VOL", "50", "mL");
        DataRow titrator = Result_("00:00", "TITR", "", "mL");
        _Host.Attach();
        titrator["result_value"] = "12.5";
        // 12.5 mL of titrator with a 50 mL volume is expected to give 25. The ALK row is created
        // by the handler, because none was added.
        Assert.Equal("25", _Host.Rows("FieldResults_v1", "cas_rn='ALK'").Single()["result_value"]);
        Assert.Equal("25 mg/L", _Host.Efd.Tables["FieldSample_v1"].Rows[0]["alkalinity_calc_value"]);
    }

    [Fact]
    public void PurgeFlowRatesElapsedTimeAndTheOverallRateFlag()
    {
        foreach (string[] remap in new[] { new[] { "cas_rn", "VOL_PURGE", "PURGE" }, new[] { "cas_rn", "FLOW_RATE", "FLOW" }, new[] { "cas_rn", "ELAPSED_TIME", "ELAPSED" }, new[] { "unit", "ELAPSED_TIME", "sec" } })
        {
            // The remaps translate the handler's fixed names into this package's codes: purge
            // volume PURGE, flow rate FLOW, elapsed time ELAPSED, and elapsed time in sec.
            _Host.Add("rt_remap_detail", $"remap_code=edge_alert_purge;column_name={remap[0]};external_value={remap[1]};internal_value={remap[2]}");
        }
        _Host.Add("dt_action_level_parameter", "action_level_code=PURGE_STD;param_code=FLOW;unit=mL/min;warning_level=200");
        // The location's alert_purge_criteria points the overall rate check at the PURGE_STD
        // action level, which warns above 200 mL/min.
        _Host.Add("Location_v1", "sys_loc_code=MW01;alert_purge_criteria=PURGE_STD");
        DataRow purge = _Host.Add("WaterLevel_Purge", "sys_loc_code=MW01;sys_sample_code=MW01-e1;vol_unit=L;start_reading_date=2024-03-15 09:55:00");
        Result_("00:00", "PURGE", "1.0", "L");
        DataRow second = Result_("05:00", "PURGE", "", "L");
        _Host.Attach();
        second["result_value"] = "2.5";
        // 1.0 L at 10:00 and 2.5 L at 10:05 give 1.5 L over 5 minutes, which is 0.3 L/min, stated
        // as 300 mL/min.
        Assert.Equal("300", _Host.Rows("FieldResults_v1", "cas_rn='FLOW' and result_date='2024-03-15 10:05:00'").Single()["result_value"]);
        // 10:00 to 10:05 is 300 seconds.
        Assert.Equal("300", _Host.Rows("FieldResults_v1", "cas_rn='ELAPSED'").Single()["result_value"]);
        // Purging starts at 09:55, so 2.5 L over the 10 minutes to 10:05 gives 250 mL/min. That is
        // above PURGE_STD's 200, so the purge row is flagged.
        Assert.Equal("250", purge["overall_flow_rate"]);
        Assert.Equal("CustomUserError", purge.GetColumnError("overall_flow_rate"));
        // A new unit recalculates from the first reading on.
        purge["vol_unit"] = "gal";
        DataRow first = _Host.Rows("FieldResults_v1", "cas_rn='FLOW' and result_date='2024-03-15 10:00:00'").Single();
        // With volumes in gallons, the first reading's 1.0 over the 5 minutes from the 09:55 start
        // gives 0.2 gal/min.
        Assert.Equal("0.2", first["result_value"]);
        Assert.Equal("gal/min", first["result_unit"]);
        Assert.Equal("", purge.GetColumnError("overall_flow_rate"));
        // Without a unit the rate is given in mL/min.
        purge["vol_unit"] = DBNull.Value;
        second["result_value"] = "2.6";
        DataRow rate = _Host.Rows("FieldResults_v1", "cas_rn='FLOW' and result_date='2024-03-15 10:05:00'").Single();
        // (2.6 - 1.0) over 5 minutes gives 0.32, and with no volume unit it is labelled mL/min.
        Assert.Equal(new object[] { "0.32", "mL/min" }, new[] { rate["result_value"], rate["result_unit"] });
    }

    [Fact]
    public void DrawdownIsTheDepthLessThePreviousDepth()
    {
        _Host.Add("rt_remap_detail", "remap_code=DrawDownCalc;column_name=cas_rn;external_value=DEPTH_TO_WATER;internal_value=DTW");
        _Host.Add("rt_remap_detail", "remap_code=DrawDownCalc;column_name=cas_rn;external_value=DRAWDOWN;internal_value=DD");
        Result_("00:00", "DTW", "10.20", "ft");
        DataRow later = Result_("30:00", "DTW", "", "ft");
        _Host.Attach();
        later["result_value"] = "12.46";
        // 12.46 - 10.20 = 2.26 ft, kept to one decimal as 2.3. The DD row is created by the
        // handler.
        Assert.Equal("2.3", _Host.Rows("FieldResults_v1", "cas_rn='DD'").Single()["result_value"]);
    }

    [Fact]
    public void WaterLevelQualifierOnTheWarningListAsksAboutTheDepth()
    {
        _Host.Add("rt_lookup", "lookup_type=EDGE_FLD_QUALIFIER_WARNING;lookup_code=DRY;lookup_desc=");
        DataRow level = _Host.Add("WaterLevel", "sys_loc_code=MW01;water_level_depth=12.4");
        _Host.Attach();
        level["fld_qualifier"] = "DRY";
        // DRY is on the qualifier warning list, so a depth that is still entered gets
        // ConditionalMissingValue.
        Assert.Equal("ConditionalMissingValue", level.GetColumnError("water_level_depth"));
        level["water_level_depth"] = DBNull.Value;
        // With the qualifier still set but the depth cleared, the code changes to
        // MissingValueWarning instead of being removed.
        Assert.Equal("MissingValueWarning", level.GetColumnError("water_level_depth"));
        level["fld_qualifier"] = DBNull.Value;
        Assert.Equal("", level.GetColumnError("water_level_depth"));
    }
}
