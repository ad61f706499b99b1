/*
 * Tests the handler on sample and water-level data: sample code numbering, LNAPL depth and
 * thickness, barometric correction of logged depths with the header warning, well data from
 * history and location, well segment diameters, and multi-location sample checks including
 * advanced action levels. Each test seeds rows through Host, attaches the handler, then edits
 * cells and checks the derived cells and column errors. LoggedLevel supplies the logger reference,
 * data and header rows that two tests share.
 */
using System;
using System.Data;
using System.Linq;
using Xunit;

public class SampleAndWellTests
{
    private readonly Host _Host = new Host();

    [Fact]
    public void SampleCodesFollowTheLocationTheTaskVersionAndTheDepths()
    {
        // A task code like X{4} carries a version number, and the sample code then uses that
        // number.
        DataRow water = _Host.Add("FieldSample_v1", "task_code=T1"), versioned = _Host.Add("FieldSample_v1", "task_code=X{4}");
        DataRow next = _Host.Add("FieldSample_v1", "task_code=T1"), soil = _Host.Add("FieldSample_v1", "task_code=T1;sys_loc_code=MW1");
        _Host.Attach();
        water["sys_loc_code"] = "MW1";
        water["sample_matrix_code"] = "WG";
        Assert.Equal("MW1-e1", water["sys_sample_code"]);
        versioned["sys_loc_code"] = "MW1";
        versioned["sample_matrix_code"] = "WG";
        Assert.Equal("MW1-e4", versioned["sys_sample_code"]);
        next["sys_loc_code"] = "MW1";
        next["sample_matrix_code"] = "WG";
        // After MW1-e4 exists at MW1, the next water sample continues at e5.
        Assert.Equal("MW1-e5", next["sys_sample_code"]);
        // A soil sample waits for both depths and their unit.
        soil["sample_matrix_code"] = "SO";
        soil["start_depth"] = "0";
        soil["end_depth"] = "5";
        // Two depths without their unit are not enough to build a soil sample code.
        Assert.True(soil.IsNull("sys_sample_code"));
        soil["depth_unit"] = "ft";
        // The soil sample gets e1 even though water rows at MW1 hold e1, e4 and e5, and its depth
        // range and unit are appended.
        Assert.Equal("MW1-e1(0-5ft)", soil["sys_sample_code"]);
        // A soil code without its depths still counts.
        soil["sys_sample_code"] = "MW1-e3";
        DataRow more = _Host.Add("FieldSample_v1", "task_code=T1;sys_loc_code=MW1;sample_matrix_code=SO;start_depth=5;end_depth=10");
        more["depth_unit"] = "ft";
        // The soil row's code was set to MW1-e3 without depths, so the next soil sample gets e4.
        // This new row was added after Attach and is still handled on its edit.
        Assert.Equal("MW1-e4(5-10ft)", more["sys_sample_code"]);
    }

    [Fact]
    public void LnaplGroupDepthAndThickness()
    {
        // A group of type LNAPL listing MW01 as a member names the product at that location.
        _Host.Add("rt_group", "group_code=GASOLINE;group_type=LNAPL");
        _Host.Add("rt_group_member", "group_code=GASOLINE;member_code=MW01");
        DataRow level = _Host.Add("WaterLevel", "water_level_depth=12.40");
        _Host.Attach();
        level["sys_loc_code"] = "MW01";
        Assert.Equal("GASOLINE", level["lnapl_cas_rn"]);
        level["lnapl_depth"] = "11.9";
        // 12.40 - 11.9 gives a thickness of 0.50, shown with two decimals.
        Assert.Equal("0.50", level["lnapl_thickness"]);
        level["lnapl_depth"] = "12.9";
        Assert.Equal("", level["lnapl_thickness"]);
        // A product depth of 12.9 lies below the 12.40 water depth, so the thickness is cleared
        // and the water depth is flagged.
        Assert.Equal("ERR_GROUND_WATER_BEL_PROD", level.GetColumnError("water_level_depth"));
        level["lnapl_depth"] = "0";
        Assert.Equal("ERR_GROUND_WATER", level.GetColumnError("lnapl_depth"));
        level["lnapl_depth"] = "11";
        Assert.Equal("", level.GetColumnError("lnapl_depth"));
        // A product depth of 11 lies above the water, and both depth errors are removed.
        Assert.Equal("", level.GetColumnError("water_level_depth"));
    }

    private DataRow LoggedLevel()
    {
        // These reference rows give the calibration pressure (14.7 PSI), the logger id, the
        // current barometric pressure (14.5 PSI) with a threshold of 0.362 in value3, and the
        // flagged series.
        _Host.Add("Live_Logger_Ref", "sys_loc_code=MW01;value_parameter=TROLL_BP;sample_date=2024-03-01;value1=14.7;unit1=PSI");
        _Host.Add("Live_Logger_Ref", "sys_loc_code=MW01;value_parameter=LOCATION_BARO;value1=LOGGER-7");
        _Host.Add("Live_Logger_Ref", "value_parameter=WS_BAROP;value1=14.5;value3=0.362;unit1=PSI");
        _Host.Add("Live_Logger_Ref", "value_parameter=FLAG_SERIES;value1=DTW|BARO");
        _Host.Add("Live_Logger_Data", "sys_loc_code=MW01;header_id=H1");
        // datum_2 is BARO, the series whose qualifier the difference check writes to on the
        // header.
        _Host.Add("Live_Logger_Data_Header", "header_id=H1;datum_1=LEVEL;datum_2=BARO");
        return _Host.Add("WaterLevel", "depth_unit=ft;dtw_realtime=10");
    }

    [Fact]
    public void LiveLoggerReadingsCorrectTheDepthToWater()
    {
        DataRow level = LoggedLevel();
        _Host.Attach();
        level["sys_loc_code"] = "MW01";
        Assert.Equal(new object[] { "14.7", "14.5", "LOGGER-7" }, new[] { level["bp_time_of_calibration"], level["bp_current"], level["logger_id"] });
        // The 0.2 PSI pressure difference lowers the real-time depth of 10 ft to 9.538.
        Assert.Equal("9.538", level["corrected_dtw"]);
        level["depth_unit"] = "m";
        // In metres the same pressure difference is taken off as a different length, so the result
        // is 9.859.
        Assert.Equal("9.859", level["corrected_dtw"]);
        // An unknown depth unit leaves the depth as it was.
        level["depth_unit"] = "yd";
        Assert.Equal("9.859", level["corrected_dtw"]);
        // A calibration pressure in inHg is converted to PSI first.
        _Host.Add("rt_unit_conversion_factor", "reported_unit=inHg;target_unit=PSI;conversion_factor=0.491154");
        _Host.Efd.Tables["Live_Logger_Ref"].Rows[0]["unit1"] = "inHg";
        // The reference unit is changed before the value is written, and 29.93 inHg times 0.491154
        // is about 14.700 PSI, just above 14.7.
        level["bp_time_of_calibration"] = "29.93";
        level["depth_unit"] = "ft";
        // The slightly larger pressure difference takes the depth from 9.538 to 9.537. Changing
        // depth_unit back to ft triggers the recalculation.
        Assert.Equal("9.537", level["corrected_dtw"]);
    }

    [Fact]
    public void DifferenceFromTheCorrectedDepthPastTheThresholdWarnsTheHeader()
    {
        DataRow level = LoggedLevel();
        DataRow header = _Host.Efd.Tables["Live_Logger_Data_Header"].Rows[0];
        _Host.Attach();
        level["sys_loc_code"] = "MW01";
        level["water_level_depth"] = "10";
        // Measured 10 against a corrected 9.538 is a difference of 0.462, which is above the 0.362
        // threshold.
        Assert.Equal("WARN", header["datum_qualifier_2"]);
        Assert.Equal("ERR_ATTENTION", level.GetColumnError("corrected_dtw"));
        // A difference exactly at the threshold is not flagged.
        level["water_level_depth"] = "9.9";
        Assert.Equal("", header["datum_qualifier_2"]);
        Assert.Equal("", level.GetColumnError("corrected_dtw"));
        Assert.Equal("", header.GetColumnError("datum_qualifier_2"));
        // Without its header row the difference is still checked.
        _Host.Efd.Tables["Live_Logger_Data"].Rows[0]["header_id"] = "H2";
        level["water_level_depth"] = "9.8";
        Assert.Equal("", level.GetColumnError("corrected_dtw"));
    }

    [Fact]
    public void WellDepthAndDiameterComeFromHistoryAndLocation()
    {
        _Host.Add("EDGE_Historical", "sys_loc_code=MW01;value_parameter=MEASURED_DEPTH;value=24.8;unit=ft");
        _Host.Add("EDGE_Historical", "sys_loc_code=MW01;value_parameter=inner_diameter;value=2;unit=in");
        _Host.Add("Location_v1", "sys_loc_code=MW01;total_depth=25;depth_to_top_of_screen=15");
        DataRow level = _Host.Add("WaterLevel", "water_level_depth=12");
        _Host.Attach();
        level["sys_loc_code"] = "MW01";
        Assert.Equal(new object[] { "24.8", "ft", "25", "15", "2", "in" },
            new[] { "measured_depth_of_well", "depth_unit", "total_depth_readonly", "top_of_screen_readyonly", "well_diameter", "diameter_unit" }.Select(c => level[c]));
    }

    [Fact]
    public void WellSegmentsOfTheLocationTakeTheirDiameters()
    {
        DataRow cover = _Host.Add("WellSegment", "sys_loc_code=MW01;inner_diameter=6");
        DataRow cap = _Host.Add("WellSegment", "sys_loc_code=MW01;segment_type=TOP_CAP;inner_diameter=2");
        DataRow other = _Host.Add("WellSegment", "sys_loc_code=MW02;segment_type=TOP_CAP;inner_diameter=4");
        _Host.Attach();
        cover["segment_type"] = "PROTECTIVE_COVER";
        // A protective cover is expected to end at depth 0.
        Assert.Equal("0", cover["end_depth"]);
        Assert.Equal("2.05", cap["outer_diameter"]);
        // Setting one MW01 segment also fills the MW01 top cap's outer diameter (2 becomes 2.05),
        // while the MW02 cap is left empty.
        Assert.True(other.IsNull("outer_diameter"));
    }

    [Fact]
    public void MultiLocationSampleChecksItsFields()
    {
        _Host.Add("Location_v1", "sys_loc_code=MW01;total_depth=25;elevation=105.5");
        _Host.Add("FieldSample_v1", "EDGE_rowID=1;sys_loc_code=MW01;sample_matrix_code=WG;task_code=T1");
        // The child row links to its parent FieldSample_v1 row because its EDGE_parent_rowID
        // matches the parent's EDGE_rowID of 1.
        DataRow child = _Host.Add("FieldSample_MultiLocation", "EDGE_parent_rowID=1;depth_to_product=8");
        _Host.Attach();
        child["field_ph"] = "15";
        // A pH of 15 lies outside the accepted range, and 7 clears the code.
        Assert.Equal("PhOutsideRange", child.GetColumnError("field_ph"));
        child["field_ph"] = "7";
        Assert.Equal("", child.GetColumnError("field_ph"));
        child["sys_loc_code"] = "MW01";
        Assert.Equal("25", child["total_depth_readonly"]);
        child["lake_elevation"] = "95.5";
        Assert.Equal("10", child["depth_to_water"]);
        // Elevation 105.5 minus lake elevation 95.5 gives a depth to water of 10, and 10 minus the
        // depth to product of 8 gives a thickness of 2.
        Assert.Equal("2", child["product_thickness"]);
        _Host.Efd.Tables["FieldSample_v1"].Rows[0]["sys_loc_code"] = "MW01";
        // Changing the parent's location rebuilds the child's sample code from the parent's
        // location and WG matrix.
        Assert.Equal("MW01-e1", child["sys_sample_code"]);
    }

    [Fact]
    public void AdvancedActionLevelsCheckTheMultiLocationFields()
    {
        // Advanced action levels only apply when this setting is Y.
        _Host.Add("rt_lookup", "lookup_type=EDGE_SETTING;lookup_code=useAdvanceActionLevels;lookup_desc=Y");
        _Host.Add("rt_lookup", "lookup_type=EDGE_ACTION_LEVEL;lookup_code=GW;lookup_desc=");
        _Host.Add("rt_remap_detail", "remap_code=EDGE_FS_MULTI_LOC;column_name=cas_rn;external_value=field_ph;internal_value=PH");
        _Host.Add("rt_remap_detail", "remap_code=EDGE_FS_MULTI_LOC;column_name=unit;external_value=field_ph;internal_value=pH units");
        // The remaps translate field_ph into parameter PH in pH units, so the GW range of 6.5 to
        // 8.5 applies: 9 is flagged and 7 is not.
        _Host.Add("dt_action_level_parameter", "action_level_code=GW;param_code=PH;unit=pH units;warning_level=8.5;warning_level_min=6.5");
        DataRow sample = _Host.Add("FieldSample_MultiLocation", "sys_loc_code=MW01;sample_date=2024-03-15");
        _Host.Attach();
        sample["field_ph"] = "9";
        Assert.Equal("ERR_ATTENTION", sample.GetColumnError("field_ph"));
        sample["field_ph"] = "7";
        Assert.Equal("", sample.GetColumnError("field_ph"));
    }
}
