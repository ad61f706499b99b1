/*
 * Tests the handler's work on record-keeping tables: well redevelopment times, volumes and rates,
 * safety records copied from the current task's pre-job entry, equipment test names, and the
 * public mapping functions called directly on the handler. Each test seeds rows through Host,
 * attaches, then edits a cell or deletes a row and checks what the handler recalculated. The
 * safety test reaches the current task through the static main window, which lives for the whole
 * test process.
 */
using System;
using System.Data;
using System.Linq;
using SyreRa.EDGE.Forms;
using Xunit;

public class RecordTests
{
    private readonly Host _Host = new Host();

    /// <summary>
    /// The extra values must begin with ';' because the base string ends with stoptime and has no
    /// separator.
    /// </summary>
    private DataRow Redevelopment(string type, string start, string stop, string values = "")
        => _Host.Add("Well_Redevelopment", $"sys_loc_code=MW01;devtype={type};devdate=2024-03-15;starttime={start};stoptime={stop}" + values);

    [Fact]
    public void RedevelopmentTimesVolumesAndRates()
    {
        DataRow surge = Redevelopment("S", "08:00", "", ";totalvol=45");
        DataRow first = Redevelopment("R", "09:00", "09:10", ";totaltime=10;intervvol=2");
        DataRow second = Redevelopment("R", "09:10", "09:20", ";totaltime=10");
        DataRow third = Redevelopment("R", "09:20", "09:30", ";totaltime=10;intervvol=5");
        _Host.Attach();
        surge["stoptime"] = "09:30";
        // The surge runs from 08:00 to 09:30, which is 90 minutes, and 45 / 90 gives a rate of
        // 0.5.
        Assert.Equal(new object[] { "90", "0.5" }, new[] { surge["totaltime"], surge["flowrate"] });
        second["intervvol"] = "3";
        // Development totals add up the interval volumes by start time: the first row's 2 plus the
        // second's 3 gives 5, and 5 more gives 10 for the third. The second row's rate is 3 / 10 =
        // 0.3.
        Assert.Equal(new object[] { "5", "0.3", "10" }, new[] { second["totalvoldev"], second["flowratedev"], third["totalvoldev"] });
        // A deleted row recalculates what is left of the location.
        first.Delete();
        // Without the first row's 2, the totals become 3 and 3 + 5 = 8.
        Assert.Equal(new object[] { "3", "8" }, new[] { second["totalvoldev"], third["totalvoldev"] });
        // A new date recalculates the rows of that date.
        second["totaltime"] = DBNull.Value;
        // Setting a column to the value it already holds still raises the DataTable column-change
        // events, so the same date triggers a recalculation. That refills the cleared totaltime
        // from 09:10 to 09:20, which is 10.
        second["devdate"] = "2024-03-15";
        Assert.Equal("10", second["totaltime"]);
    }

    [Fact]
    public void PostJobSafetyRecordIsFilledFromTheTasksPreJobRecord()
    {
        var tasks = new DataTable();
        tasks.Columns.Add("task_code");
        // GetInstance makes a Main if none exists, and the constructor stores it statically, so
        // the task set here is the one the handler will see.
        Main.GetInstance().GetTaskChooser().Task.DataRow = tasks.Rows.Add("T1");
        _Host.Add("Safety", "task_code=T1;measurement_date=2024-03-15 07:00;param_unit=pre-job;param_code=PPE;param_value=vest;remark=early");
        _Host.Add("Safety", "task_code=T1;measurement_date=2024-03-15 08:00;param_unit=pre-job;param_code=PPE;param_value=hard hat;remark=sunny");
        _Host.Add("Safety", "task_code=T2;measurement_date=2024-03-15 09:00;param_unit=pre-job;param_code=PPE;param_value=gloves;remark=other task");
        DataRow post = _Host.Add("Safety", "task_code=T1;measurement_date=2024-03-15 16:00;remark=windy");
        _Host.Attach();
        post["param_unit"] = "post-job";
        // The post-job row takes parameter code and value from T1's latest pre-job record (08:00,
        // hard hat), not the earlier vest or task T2's gloves, and keeps its own date and remark.
        Assert.Equal(new object[] { "2024-03-15 16:00", "post-job", "PPE", "hard hat", "windy" },
            new[] { "measurement_date", "param_unit", "param_code", "param_value", "remark" }.Select(c => post[c]));
    }

    [Fact]
    public void TestNameIsFacilityWellAndDate()
    {
        DataRow test = _Host.Add("EquipmentActivity", "activity_type=EQUIPMENT_TEST;parameter_code=TEST_NAME;measurement_date=2024-03-15");
        _Host.Attach();
        test["sys_loc_code"] = "MW01";
        // The name is the location, then the date as month, day and year: 2024-03-15 becomes
        // 03152024.
        Assert.Equal("MW01-03152024", test["parameter_value"]);
        _Host.Add("Facility_ReadOnly", "facility_code=F1");
        // The location is set again to the same value only to raise the change event, so the name
        // is rebuilt now that a facility exists.
        test["sys_loc_code"] = "MW01";
        Assert.Equal("F1-MW01-03152024", test["parameter_value"]);
        _Host.Add("Facility_ReadOnly", "facility_code=F2");
        test["sys_loc_code"] = "MW01";
        // With two facility rows, the name still uses F1.
        Assert.Equal("F1-MW01-03152024", test["parameter_value"]);
    }

    [Fact]
    public void MappingFunctionsReadTheEddRow()
    {
        _Host.Add("rt_remap_detail", "remap_code=EDGE_WELL_REDEV;column_name=cas_rn;external_value=totalvol;internal_value=REDEV_VOL");
        _Host.Add("rt_remap_detail", "remap_code=EDGE_WELL_REDEV;column_name=unit;external_value=gal;internal_value=gallons");
        _Host.Add("rt_remap_detail", "remap_code=EDGE_INSPECTION;column_name=param_code;external_value=Inspection_No;internal_value=INSP_NO");
        _Host.Add("dt_sample", "sample_id=7;sys_sample_code=MW01-e1");
        DataRow redevelopment = Redevelopment("R", "09:00", "09:10");
        DataRow sample = _Host.Add("FieldSample_MultiLocation", "sys_sample_code=MW01-e1;sample_date=2024-03-15;sample_time=10:45;depth_to_bottom=20");
        DataRow inspection = _Host.Add("Inspection", "Inspection_No=3;Priority=High");
        DataRow other = _Host.Add("FieldSample_MultiLocation", "sys_sample_code=MW01-e2");
        EDGE_Handler handler = _Host.Attach();
        // The parameter remap goes from external to internal (totalvol to REDEV_VOL), while the
        // unit remap goes back from internal to external (gallons to gal).
        Assert.Equal("REDEV_VOL", handler.GetWellRedevelopmentRemapParam(redevelopment, "totalvol"));
        Assert.Equal("gal", handler.GetWellRedevelopmentRemapUnit(redevelopment, "gallons"));
        // The expected text uses the current culture's short "g" format, so the test holds under
        // any culture setting.
        Assert.Equal(new DateTime(2024, 3, 15, 9, 10, 0).ToString("g"), handler.GetDevelopmentDate(redevelopment));
        // The column name is passed with a trailing space, and the value still counts as present.
        Assert.True(handler.WellRedevelopmentValuePresent(redevelopment, "starttime "));
        Assert.Equal(new DateTime(2024, 3, 15, 10, 45, 0).ToString("g"), handler.CombineDateTime(sample, null));
        Assert.True(handler.IsDryIndicator(sample, null));
        Assert.Equal(new object[] { "INSP_NO", "Priority", true, false }, new[] { handler.Inspection_InspectionNo(inspection, null), handler.Inspection_Priority(inspection, null), handler.Inspection_HasPriority(inspection, null), handler.Inspection_HasDeadline(inspection, null) });
        Assert.Equal(new[] { "FIELD", "N", "INITIAL", "1" }, new[] { "AnalyticMethod", "Fraction", "TestType", "ColumnNumber" }.Select(d => handler.GetTestData(sample, null, d)));
        // HasValueAny takes '|'-separated names with surrounding spaces and is true because
        // sample_time has a value, even though field_ph is empty.
        Assert.Equal(new[] { true, false, true, false }, new[] { handler.IsSample(sample, null), handler.IsValue(sample, null, "field_ph"), handler.HasValueAny(sample, null, "field_ph| sample_time"), handler.FieldCheck(sample, null, "field_ph") });
        Assert.True(handler.HasValue(sample, null, "sample_date"));
        // MW01-e1 already has sample_id 7 in dt_sample. MW01-e2 gets 8, and asking again still
        // gives 8, so the first call registered the new code.
        Assert.Equal(new[] { 7, 8, 8 }, new[] { handler.GetSampleIdtest(sample, null), handler.GetSampleIdtest(other, null), handler.GetSampleIdtest(other, null) });
        // Consecutive calls return consecutive numbers.
        Assert.Equal(new[] { 45, 46 }, new[] { handler.GetTempTestId(sample, null), handler.GetTempTestId(sample, null) });
    }
}
