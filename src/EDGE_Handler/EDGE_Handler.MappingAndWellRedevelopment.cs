/*
 * Supplies row-level callbacks for EDD mapping, most of which test whether a column is non-null or
 * pass a column name to a shared lookup, and finds plugin handler objects in a Plugins/Handlers
 * folder beside the format file. It also keeps derived well-redevelopment columns in step as cells
 * change. Column-change events route to total-time, flow-rate and cumulative-volume calculations,
 * which all draw on one helper that groups rows by location, development type and date and sorts
 * them by time text. Deleting a row is split over two events: RowDeleting stores the row's
 * location and type in fields, and RowDeleted reads them to recompute that group. Field-sample
 * column changes dispatch to well lookup, product thickness, action-level or pH checks.
 */
using SyreRa.EDGE;
using SyreRa.EDGE.Extra;
using SyreRa.EDP;
using log4net;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using LogManager = log4net.LogManager;

public partial class EDGE_Handler : EddCustomHandler
{
    /// <summary>
    /// Counter behind GetTempTestId, which increments before returning, so the first id handed out
    /// is 45, then 46. It lives for the life of this handler instance.
    /// </summary>
    private int _tempTestId = 44;

    /// <summary>
    /// The inspection callbacks below mostly come in pairs: a Has* predicate that is true when the
    /// named column is non-null, and a getter that passes the same column name to
    /// InspectionStandardParamCode. Inspection_No has only the getter.
    /// </summary>
    public object Inspection_InspectionNo(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Inspection_No", eddRow);
    }

    public bool Inspection_HasDescription(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("Description");
    }

    public object Inspection_Description(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Description", eddRow);
    }

    public bool Inspection_HasPriority(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("Priority");
    }

    public object Inspection_Priority(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Priority", eddRow);
    }

    public bool Inspection_HasCorrectiveAction(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("Corrective_Action");
    }

    public object Inspection_CorrectiveAction(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Corrective_Action", eddRow);
    }

    public bool Inspection_HasAssignedTo(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("Assigned_to");
    }

    public object Inspection_AssignedTo(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Assigned_to", eddRow);
    }

    public bool Inspection_HasDeadline(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("Deadline");
    }

    public object Inspection_Deadline(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Deadline", eddRow);
    }

    public bool Inspection_HasConfirmationInit(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("Confirmation_Init");
    }

    public object Inspection_ConfirmationInit(DataRow eddRow, DataRow targetRow)
    {
        return InspectionStandardParamCode("Confirmation_Init", eddRow);
    }

    /// <summary>
    /// Rebuilds _PluginHandlerObjects from every DLL in the handler plugin folder. An exported type
    /// qualifies only if it has both BeforeAddDataHandlers and AfterAddDataHandlers taking a single
    /// EddFormatDefinition-typed parameter. The first type exposing GetCustomSysSampleCode becomes
    /// _customSampleCodeObject. When that type also qualifies, the same instance is added, so it is
    /// not created twice. Any exception ends the scan and is logged, and objects added before it
    /// stay in the list.
    /// </summary>
    private void DetectPluginHandlerObjects()
    {
        _PluginHandlerObjects = new List<object>();
        try
        {
            string path = Efd.Filename;
            // Keeps only the directory part of the format file path. A path without a separator
            // makes Substring throw, and the catch below logs that.
            path = path.Substring(0, path.LastIndexOf(Path.DirectorySeparatorChar));
            path = Path.Combine(path, "Plugins");
            path = Path.Combine(path, "Handlers");
            if (Directory.Exists(path))
            {
                string[] files = Directory.GetFiles(path, "*.dll");
                checked
                {
                    for (int nFile = 0; nFile < files.Length; nFile += 1)
                    {
                        Assembly assembly = Assembly.LoadFrom(files[nFile]);
                        object handlerObj;
                        Type[] allTypes = assembly.GetExportedTypes();
                        for (int nType = 0; nType < allTypes.Length; nType += 1)
                        {
                            Type type = allTypes[nType];
                            // Matches case-insensitively anywhere in the full name, so a type such
                            // as My.Plugin.Handler.Custom is inspected.
                            if (type.FullName.ToLower().Contains(".plugin.handler."))
                            {
                                handlerObj = null;
                                var hasBefore = false;
                                var hasAfter = false;
                                MethodInfo[] methods = type.GetMethods();
                                for (int nMethod = 0; nMethod < methods.Length; nMethod += 1)
                                {
                                    MethodInfo method = methods[nMethod];
                                    // Names are compared ignoring case, so a method named
                                    // beforeadddatahandlers also counts.
                                    if (string.Compare(method.Name, "BeforeAddDataHandlers", true) == 0 || string.Compare(method.Name, "AfterAddDataHandlers", true) == 0)
                                    {
                                        if (method.GetParameters().Length == 1 && method.GetParameters()[0].ParameterType.FullName.ToLower().StartsWith(typeof(EddFormatDefinition).FullName.ToLower()))
                                        {
                                            // Only the two hook names reach this point, so the
                                            // first letter tells them apart: 'b' means Before and
                                            // 'a' means After.
                                            hasBefore = hasBefore | method.Name.ToLower().StartsWith("b");
                                            hasAfter = hasAfter | method.Name.ToLower().StartsWith("a");
                                        }
                                    }
                                    else if (_customSampleCodeObject is null && string.Compare(method.Name, "GetCustomSysSampleCode", true) == 0)
                                    {
                                        // Runs only until a sample-code provider is found.
                                        // CreateInstance needs a public parameterless constructor
                                        // on the type.
                                        _customSampleCodeObject = assembly.CreateInstance(type.FullName);
                                        handlerObj = _customSampleCodeObject;
                                    }
                                }

                                // A type that defines only one of the two hooks is not registered.
                                if (hasBefore)
                                {
                                    if (hasAfter)
                                    {
                                        // Reuses the sample-code instance when this type supplied
                                        // it, so both roles share one object.
                                        if (handlerObj is null)
                                            handlerObj = assembly.CreateInstance(type.FullName);
                                        _PluginHandlerObjects.Add(handlerObj);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }
        catch (Exception ex)
        {
            // Only logged, not rethrown, so a bad plugin leaves the handler running with whatever
            // was collected so far.
            _Log.Error(ex.Message, ex);
        }
    }

    /// <summary>
    /// eddRow is not used. The parameter code is translated through the internal remap table, while
    /// the unit (next method) goes through the external one.
    /// </summary>
    public object GetWellRedevelopmentRemapParam(DataRow eddRow, string param)
    {
        return GetRemapInternal(REMAP_CODE_WELL_DEV, REMAP_CODE_WELL_DEV_PARM, param, ref Efd.package);
    }

    public object GetWellRedevelopmentRemapUnit(DataRow eddRow, string unit)
    {
        return GetRemapExternal(REMAP_CODE_WELL_DEV, REMAP_CODE_WELL_DEV_UNIT, unit, ref Efd.package);
    }

    /// <summary>
    /// Combines the development date with the time of day of the stop time and formats the result
    /// with "g". For example, a stop time of 14:30 gives that date at 14:30. Without a parseable
    /// stop time, the result is the date at midnight, still formatted with a time part. A missing
    /// or unparseable date returns null.
    /// </summary>
    public object GetDevelopmentDate(DataRow eddRow)
    {
        object obj;
        if (!eddRow.IsNull(COLUMN_WELL_DEV_DATE) && DateTime.TryParse(eddRow[COLUMN_WELL_DEV_DATE].ToString(), out var devDate))
        {
            if (!eddRow.IsNull(COLUMN_WELL_DEV_STOP_TIME) && DateTime.TryParse(eddRow[COLUMN_WELL_DEV_STOP_TIME].ToString(), out var devTime))
            {
                obj = (devDate.Date + devTime.TimeOfDay).ToString("g");
            }
            else
            {
                obj = devDate.Date.ToString("g");
            }
        }
        else
        {
            obj = null;
        }

        return obj;
    }

    /// <summary>
    /// The parameter is trimmed before being used as a column name.
    /// </summary>
    public bool WellRedevelopmentValuePresent(DataRow eddRow, string param)
    {
        return !eddRow.IsNull(param.Trim());
    }

    /// <summary>
    /// Acts only for EDGE data outside loading. A date change recomputes every row of the same
    /// location and type. A start or stop change recomputes total time. If this handler is attached
    /// to the table it writes to, the total time it writes raises this event again and cascades
    /// into the flow and volume calculations.
    /// </summary>
    private void WellRedevelopment_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        if (IsEdge && !IsLoading)
        {
            string colName = e.Column.ColumnName.ToLower();
            // The column name is lowercased and compared case-sensitively, so the COLUMN_
            // constants must be lowercase to match.
            if (Operators.CompareString(colName, COLUMN_WELL_DEV_DATE, false) != 0)
            {
                if (Operators.CompareString(colName, COLUMN_WELL_DEV_START_TIME, false) != 0 && Operators.CompareString(colName, COLUMN_WELL_DEV_STOP_TIME, false) != 0)
                {
                    if (Operators.CompareString(colName, COLUMN_WELL_DEV_TOTAL_TIME, false) == 0)
                    {
                        CalculateFlowRate(e.Row);
                        CalculateFlowRateDev(e.Row);
                        CalculateTotalVolDev(e.Row);
                    }
                    else if (Operators.CompareString(colName, COLUMN_WELL_DEV_TOTAL_VOL, false) == 0)
                    {
                        CalculateFlowRate(e.Row);
                    }
                    else if (Operators.CompareString(colName, COLUMN_WELL_DEV_ITERVAL_VOL, false) == 0)
                    {
                        // Cumulative volume is updated before the per-interval flow rate, and each
                        // only reads the columns it needs.
                        CalculateTotalVolDev(e.Row);
                        CalculateFlowRateDev(e.Row);
                    }
                }
                else
                {
                    CalculateTotalTime(e.Row);
                }
            }
            else if (!e.Row.IsNull(COLUMN_WELL_DEV_TYPE))
            {
                CalculateAllWellredevRows(Conversions.ToString(e.Row["sys_loc_code"]), Conversions.ToString(e.Row[COLUMN_WELL_DEV_TYPE]));
            }
        }
    }

    private void WellRedevelopment_RowDeleting(object sender, DataRowChangeEventArgs e)
    {
        if (IsEdge && !IsLoading)
        {
            // The values are captured here because a row's fields can no longer be read once it is
            // deleted.
            VALUE_WELL_REDEV_SYSLOCCODE = Conversions.ToString(e.Row["sys_loc_code"]);
            VALUE_WELL_REDEV_DEVTYPE = Conversions.ToString(e.Row[COLUMN_WELL_DEV_TYPE]);
        }
    }

    private void WellRedevelopment_RowDeleted(object sender, DataRowChangeEventArgs e)
    {
        // Has no IsEdge/IsLoading guard and uses whatever location and type the last RowDeleting
        // stored.
        CalculateAllWellredevRows(VALUE_WELL_REDEV_SYSLOCCODE, VALUE_WELL_REDEV_DEVTYPE);
    }

    /// <summary>
    /// Runs only when both start and stop times are present. For types other than "R", the start
    /// time of the earliest row of the same location, type and date is the reference. When eddRow
    /// is that earliest row, every later row gets its stop time minus that reference start, in
    /// minutes. For example, a first start of 08:00 and a later stop of 09:30 give 90. For "R",
    /// eddRow uses its own start. If the reference start is missing, startTime stays empty and
    /// nothing is written.
    /// </summary>
    private void CalculateTotalTime(DataRow eddRow)
    {
        string startTime = "";
        if (!eddRow.IsNull(COLUMN_WELL_DEV_START_TIME) && !eddRow.IsNull(COLUMN_WELL_DEV_STOP_TIME))
        {
            string devType = eddRow[COLUMN_WELL_DEV_TYPE].ToString();
            if (!devType.Equals("R"))
            {
                List<DataRow> rowList = GetTimeSortedRowsForDate(eddRow.Table, COLUMN_WELL_DEV_START_TIME, eddRow["sys_loc_code"].ToString(), devType, eddRow[COLUMN_WELL_DEV_DATE].ToString());
                // The group is sorted by start time, but eddRow is placed by its stop time when it
                // is not already in the list.
                InsertInPlace(rowList, eddRow, COLUMN_WELL_DEV_STOP_TIME);
                if (rowList.Count > 0 && !rowList[0].IsNull(COLUMN_WELL_DEV_START_TIME))
                {
                    startTime = Conversions.ToString(rowList[0][COLUMN_WELL_DEV_START_TIME]);
                    if (eddRow == rowList[0] && DateTime.TryParse(startTime, out var startTimeParsed))
                    {
                        string stopTime;
                        DateTime stopTimeParsed;
                        var loopTo = (short)(rowList.Count - 1);
                        for (int i = 1; i <= loopTo; i += 1)
                        {
                            stopTime = rowList[i][COLUMN_WELL_DEV_STOP_TIME].ToString();
                            if (DateTime.TryParse(stopTime, out stopTimeParsed))
                            {
                                // Ticks are subtracted directly, so a stop earlier than the start
                                // yields negative minutes.
                                var timeSpan = new TimeSpan(stopTimeParsed.Ticks - startTimeParsed.Ticks);
                                rowList[i][COLUMN_WELL_DEV_TOTAL_TIME] = timeSpan.TotalMinutes.ToString();
                            }
                        }
                    }
                }
            }
            else
            {
                // Type "R" rows measure only their own start-to-stop interval.
                startTime = eddRow[COLUMN_WELL_DEV_START_TIME].ToString();
            }

            string stopTimeString = eddRow[COLUMN_WELL_DEV_STOP_TIME].ToString();
            if (DateTime.TryParse(startTime, out var parsedStartTime) && DateTime.TryParse(stopTimeString, out var parsedStopTime))
            {
                var timeSpan = new TimeSpan(parsedStopTime.Ticks - parsedStartTime.Ticks);
                eddRow[COLUMN_WELL_DEV_TOTAL_TIME] = timeSpan.TotalMinutes.ToString();
            }
        }
    }

    /// <summary>
    /// Filters rows that are not deleted and match location, type and, unless devDate is empty, the
    /// date text. It then sorts them by the text of timeField. Because this is a text sort, times
    /// need a consistent format: "10:00" sorts before "9:00".
    /// </summary>
    private List<DataRow> GetTimeSortedRowsForDate(DataTable table, string timeField, string sysLocCode, string devType, string devDate)
    {
        var new_list = new List<DataRow>();
        foreach (DataRow row in table.Rows)
        {
            if (row.RowState != DataRowState.Deleted
                && Conversions.ToBoolean(Operators.CompareObjectEqual(row["sys_loc_code"], sysLocCode, false))
                && Conversions.ToBoolean(Operators.CompareObjectEqual(row[COLUMN_WELL_DEV_TYPE], devType, false))
                && (string.IsNullOrEmpty(devDate) || Conversions.ToBoolean(Operators.CompareObjectEqual(row[COLUMN_WELL_DEV_DATE], devDate, false))))
            {
                new_list.Add(row);
            }
        }

        // List.Sort is unstable, so rows with equal time text may come out in any order.
        new_list.Sort(delegate (DataRow dr1, DataRow dr2) { return string.Compare(dr1[timeField].ToString(), dr2[timeField].ToString()); });
        return new_list;
    }

    /// <summary>
    /// Flow is total volume over total time, rounded to 2 places. For example, 150 over 60 gives
    /// 2.5. When either input is missing or not numeric, the existing flow value is left unchanged.
    /// </summary>
    private void CalculateFlowRate(DataRow eddRow)
    {
        if (!eddRow.IsNull(COLUMN_WELL_DEV_TOTAL_TIME) && !eddRow.IsNull(COLUMN_WELL_DEV_TOTAL_VOL) && double.TryParse(eddRow[COLUMN_WELL_DEV_TOTAL_TIME].ToString(), out var totalTime) && double.TryParse(eddRow[COLUMN_WELL_DEV_TOTAL_VOL].ToString(), out var totalVol))
        {
            // This is double division, so a total time of 0 gives Infinity, or NaN for 0/0, rather
            // than an exception.
            eddRow[COLUMN_WELL_DEV_FLOW] = Math.Round(totalVol / totalTime, 2);
        }
    }

    /// <summary>
    /// Same calculation using the interval volume, except that missing or non-numeric input clears
    /// the column to DBNull.
    /// </summary>
    private void CalculateFlowRateDev(DataRow eddRow)
    {
        if (!eddRow.IsNull(COLUMN_WELL_DEV_TOTAL_TIME) && !eddRow.IsNull(COLUMN_WELL_DEV_ITERVAL_VOL) && double.TryParse(eddRow[COLUMN_WELL_DEV_TOTAL_TIME].ToString(), out var totalTime) && double.TryParse(eddRow[COLUMN_WELL_DEV_ITERVAL_VOL].ToString(), out var interValVol))
        {
            eddRow[COLUMN_WELL_DEV_FLOW_DEV] = Math.Round(interValVol / totalTime, 2);
        }
        else
        {
            eddRow[COLUMN_WELL_DEV_FLOW_DEV] = DBNull.Value;
        }
    }

    /// <summary>
    /// Applies only to type "R". Rows of the same location and date are ordered by start time, and
    /// interval volumes are summed in that order. Only rows starting at or after eddRow receive the
    /// running total, so earlier rows keep their values. For example, intervals 5, 3 and 4 with
    /// eddRow second set the second row to 8 and the third to 12. An "R" row missing its date or
    /// total time has its cumulative volume cleared.
    /// </summary>
    private void CalculateTotalVolDev(DataRow eddRow)
    {
        double cumul;
        if ((!eddRow.IsNull(COLUMN_WELL_DEV_DATE) && !eddRow.IsNull(COLUMN_WELL_DEV_TOTAL_TIME)) && !eddRow.IsNull(COLUMN_WELL_DEV_TYPE) && Operators.ConditionalCompareObjectEqual(eddRow[COLUMN_WELL_DEV_TYPE], "R", false))
        {
            cumul = 0d;
            List<DataRow> rowList = GetTimeSortedRowsForDate(eddRow.Table, COLUMN_WELL_DEV_START_TIME, eddRow["sys_loc_code"].ToString(), "R", eddRow[COLUMN_WELL_DEV_DATE].ToString());
            InsertInPlace(rowList, eddRow, COLUMN_WELL_DEV_START_TIME);
            checked
            {
                foreach (DataRow row in rowList)
                {
                    if (!row.IsNull(COLUMN_WELL_DEV_ITERVAL_VOL) && !row.IsNull(COLUMN_WELL_DEV_START_TIME))
                    {
                        if (double.TryParse(row[COLUMN_WELL_DEV_ITERVAL_VOL].ToString(), out var testResult))
                        {
                            cumul += testResult;
                        }

                        // Rows before eddRow still add to the running sum but are not rewritten.
                        if (Operators.ConditionalCompareObjectGreaterEqual(row[COLUMN_WELL_DEV_START_TIME], eddRow[COLUMN_WELL_DEV_START_TIME], false))
                        {
                            row[COLUMN_WELL_DEV_TOTAL_VOL_DEV] = cumul;
                        }
                    }
                }
            }
        }
        else if (!eddRow.IsNull(COLUMN_WELL_DEV_TYPE) && Operators.ConditionalCompareObjectEqual(eddRow[COLUMN_WELL_DEV_TYPE], "R", false))
        {
            eddRow[COLUMN_WELL_DEV_TOTAL_VOL_DEV] = DBNull.Value;
        }
    }

    /// <summary>
    /// When eddRow is absent, it is inserted before the first row whose sort_column text compares
    /// greater, otherwise appended. For example, a list of 08:00 and 10:00 with eddRow at 09:00
    /// places eddRow at index 1. The list is only mutated, and nothing is returned.
    /// </summary>
    private void InsertInPlace(List<DataRow> rows, DataRow eddRow, string sort_column)
    {
        if (!rows.Contains(eddRow))
        {
            checked
            {
                for (int i = 0, loopTo = rows.Count - 1; i <= loopTo; i += 1)
                {
                    if (Operators.CompareString(rows[i][sort_column].ToString(), eddRow[sort_column].ToString(), false) > 0)
                    {
                        rows.Insert(i, eddRow);
                        return;
                    }
                }

                rows.Add(eddRow);
            }
        }
    }

    /// <summary>
    /// Works across all dates for one location and type, sorted by start time. CalculateTotalTime
    /// is called on the first row of each run of consecutive rows sharing a date. Because the sort
    /// is by time rather than date, one date can form several runs and be recomputed more than
    /// once.
    /// </summary>
    private void CalculateAllWellredevRows(string sys_loc_code, string devType)
    {
        List<DataRow> rows = GetTimeSortedRowsForDate(Well_Redevelopment, COLUMN_WELL_DEV_START_TIME, sys_loc_code, devType, "");
        string date = "";
        string last_date = "";
        foreach (DataRow row in rows)
        {
            date = Conversions.ToString(row[COLUMN_WELL_DEV_DATE]);
            if (!string.Equals(last_date, date))
            {
                CalculateTotalTime(row);
                last_date = date;
            }
        }
    }

    /// <summary>
    /// True when dry_indicator_yn is "y" in any case. Otherwise true when any of the three depth
    /// columns holds a value.
    /// </summary>
    public bool IsDryIndicator(DataRow eddRow, DataRow targetRow)
    {
        return Operators.CompareString(eddRow["dry_indicator_yn"].ToString().ToLower(), "y", false) == 0
            ? true
            : HasValueAny(eddRow, targetRow, "depth_to_water|depth_to_product|depth_to_bottom");
    }

    /// <summary>
    /// Maps a case-insensitive keyword to one of four handler fields. Any other keyword returns
    /// null.
    /// </summary>
    public string GetTestData(DataRow eddRow, DataRow targetRow, string testData)
    {
        string result = null;
        string td = testData.ToLower();
        if (Operators.CompareString(td, "analyticmethod", false) == 0)
        {
            result = analytic_method;
        }
        else if (Operators.CompareString(td, "fraction", false) == 0)
        {
            result = fraction;
        }
        else if (Operators.CompareString(td, "testtype", false) == 0)
        {
            result = test_type;
        }
        else if (Operators.CompareString(td, "columnnumber", false) == 0)
        {
            result = column_number;
        }

        return result;
    }

    /// <summary>
    /// Joins the date and time text with a space before parsing. For example, a time of "14:05" on
    /// the sample date becomes that moment formatted with "g". Returns null if either part is
    /// missing or the result does not parse.
    /// </summary>
    public string CombineDateTime(DataRow eddRow, DataRow targetRow)
    {
        string result = null;
        if (!eddRow.IsNull("sample_date") && !eddRow.IsNull("sample_time") && DateTime.TryParse(string.Format("{0} {1}", eddRow["sample_date"].ToString(), eddRow["sample_time"].ToString()), out var dateResult))
        {
            result = dateResult.ToString("g");
        }

        return result;
    }

    public bool IsSample(DataRow eddRow, DataRow targetRow)
    {
        return !eddRow.IsNull("sys_sample_code");
    }

    /// <summary>
    /// Requires both the trimmed field and sys_sample_code to be non-null.
    /// </summary>
    public bool IsValue(DataRow eddRow, DataRow targetRow, string field)
    {
        return !eddRow.IsNull(field.Trim()) && IsSample(eddRow, targetRow);
    }

    public bool HasValue(DataRow eddRow, DataRow targetRow, string field1)
    {
        return !eddRow.IsNull(field1.Trim());
    }

    /// <summary>
    /// Field names are separated by '|' and trimmed. The first non-null column ends the search with
    /// true.
    /// </summary>
    public bool HasValueAny(DataRow eddRow, DataRow targetRow, string fields)
    {
        string[] fieldSplit = fields.Split('|');
        foreach (string field in fieldSplit)
        {
            if (!eddRow.IsNull(field.Trim()))
                return true;
        }

        return false;
    }

    /// <summary>
    /// Copies sys_sample_code from the FieldSample_v1 row whose EDGE_rowID equals this row's
    /// EDGE_parent_rowID. Only the first match is used. Comment rows and rows without a parent are
    /// skipped.
    /// </summary>
    private void RefreshFieldSampleMultiLocationData(EddTable eddTable)
    {
        foreach (DataRow dr in eddTable.Rows)
        {
            if (!Efd.IsCommentRow(dr) && !dr.IsNull("EDGE_parent_rowID"))
            {
                DataRow[] rows = FieldSample_v1.Select(string.Format("EDGE_rowID = '{0}'", dr["EDGE_parent_rowID"].ToString()));
                if (rows.Length > 0)
                {
                    dr["sys_sample_code"] = rows[0]["sys_sample_code"].ToString();
                }
            }
        }
    }

    /// <summary>
    /// Dispatches on the lowercased column name, and columns not listed are ignored. Action-level
    /// checks run only when useAdvanceActionLevels is "y" in any case. Without that setting, only
    /// pH gets a fallback range check.
    /// </summary>
    private void CheckFieldSampleMultiLocation(object sender, DataColumnChangeEventArgs e)
    {
        string colName = e.Column.ColumnName.ToLower();
        switch (colName)
        {
            case "sys_loc_code":
                {
                    EDGE_GetWell_Info(e);
                    break;
                }

            case "depth_to_water":
            case "depth_to_product":
                {
                    GetLnaplThickness(e.Row, "depth_to_water", "depth_to_product", "product_thickness");
                    break;
                }

            case "field_ph":
                {
                    if (useAdvanceActionLevels.ToLower().Equals("y"))
                    {
                        // The CAS number and unit come from the EDGE_FS_MULTI_LOC remap keyed by
                        // the column name, and the unit is passed twice.
                        EDGE_ActionLevel(e, e.Row["field_ph"].ToString(), e.Row["sample_date"].ToString(), GetRemapInternal("EDGE_FS_MULTI_LOC", "cas_rn", "field_ph", ref Efd.package), GetRemapInternal("EDGE_FS_MULTI_LOC", "unit", "field_ph", ref Efd.package), string.Empty, e.Column.ColumnName.ToLower(), "sample_date", GetRemapInternal("EDGE_FS_MULTI_LOC", "unit", "field_ph", ref Efd.package));
                    }
                    else
                    {
                        CheckPh(e.Row);
                    }

                    break;
                }

            case "field_temp":
            case "field_do":
            case "field_orp":
            case "field_cond":
            case "field_color":
            case "field_odor":
            case "field_sheen":
            case "vol_bailed":
                {
                    if (useAdvanceActionLevels.ToLower().Equals("y"))
                    {
                        EDGE_ActionLevel(e, e.Row[e.Column.ColumnName].ToString(), e.Row["sample_date"].ToString(), GetRemapInternal("EDGE_FS_MULTI_LOC", "cas_rn", e.Column.ColumnName, ref Efd.package), GetRemapInternal("EDGE_FS_MULTI_LOC", "unit", e.Column.ColumnName, ref Efd.package), string.Empty, e.Column.ColumnName.ToLower(), "sample_date", GetRemapInternal("EDGE_FS_MULTI_LOC", "unit", e.Column.ColumnName, ref Efd.package));
                    }

                    break;
                }

            case "cas_other1":
            case "cas_other2":
            case "cas_other3":
            case "cas_other4":
            case "cas_other5":
                {
                    if (useAdvanceActionLevels.ToLower().Equals("y"))
                    {
                        // These columns take their unit from a sibling column, e.g. cas_other2
                        // reads cas_other2_unit, instead of from the remap.
                        EDGE_ActionLevel(e, e.Row[e.Column.ColumnName].ToString(), e.Row["sample_date"].ToString(), GetRemapInternal("EDGE_FS_MULTI_LOC", "cas_rn", e.Column.ColumnName, ref Efd.package), e.Row[e.Column.ColumnName + "_unit"].ToString(), string.Empty, e.Column.ColumnName.ToLower(), "sample_date", e.Column.ColumnName + "_unit");
                    }

                    break;
                }

            case "lake_elevation":
                {
                    Calc_Forebay(e.Row);
                    break;
                }
        }
    }

    /// <summary>
    /// Flags pH outside 0 to 14, with both bounds allowed, so 14.0 passes and 14.1 is flagged. An
    /// empty or non-numeric value clears the error.
    /// </summary>
    private void CheckPh(DataRow dataRow)
    {
        if (!dataRow.IsNull("field_ph") && double.TryParse(dataRow["field_ph"].ToString(), out var ph))
        {
            if (ph < 0.0 || ph > 14.0)
            {
                AddError(dataRow, dataRow.Table.Columns["field_ph"], EddErrors.PhOutsideRange);
            }
            else
            {
                RemoveError(dataRow, dataRow.Table.Columns["field_ph"], EddErrors.PhOutsideRange);
            }
        }
        else
        {
            RemoveError(dataRow, dataRow.Table.Columns["field_ph"], EddErrors.PhOutsideRange);
        }
    }

    public bool FieldCheck(DataRow eddRow, DataRow targetRow, string field)
    {
        return !eddRow.IsNull(field);
    }

    public int GetSampleIdtest(DataRow eddRow, DataRow targetRow)
    {
        return GetSampleId(eddRow, targetRow);
    }

    public int GetTempTestId(DataRow eddRow, DataRow targetRow)
    {
        // checked makes the increment throw OverflowException once the counter passes
        // int.MaxValue.
        checked
        {
            _tempTestId += 1;
            return _tempTestId;
        }
    }

    /// <summary>
    /// Fires only when the activity type and parameter code match the configured equipment values,
    /// the proposed value is non-empty, and a location is set. It writes facility-well-date, or
    /// well-date when no facility row is found, into parameter_value. For example, facility F1 and
    /// well MW-1 give "F1-MW-1-" followed by the eight MMddyyyy digits. measurement_date must
    /// convert to a date, or Conversions.ToDate throws.
    /// </summary>
    private void GenerateTestNameSchema(DataColumnChangeEventArgs e)
    {
        DataRow facilityRow = null;
        string result = string.Empty;
        if (e.Row["activity_type"].ToString().Equals(equipmentActivityType) && !e.ProposedValue.ToString().Equals(string.Empty) && e.Row["parameter_code"].ToString().Equals(equipmentActivityTestname) && !e.Row["sys_loc_code"].ToString().Equals(string.Empty))
        {
            // When the first facility row is a comment row, the second row is used instead.
            if (Facility_ReadOnly.Rows.Count > 1)
            {
                if (Efd.IsCommentRow(Facility_ReadOnly.Rows[0]))
                {
                    facilityRow = Facility_ReadOnly.Rows[1];
                }
                else
                {
                    facilityRow = Facility_ReadOnly.Rows[0];
                }
            }
            else if (Facility_ReadOnly.Rows.Count == 1 && !Efd.IsCommentRow(Facility_ReadOnly.Rows[0]))
            {
                facilityRow = Facility_ReadOnly.Rows[0];
            }

            if (facilityRow is not null)
            {
                string facility = facilityRow["facility_code"].ToString();
                string well = e.Row["sys_loc_code"].ToString();
                DateTime sampleDate = Conversions.ToDate(e.Row["measurement_date"]);
                result = facility + "-" + well + "-" + sampleDate.ToString("MMddyyyy");
            }
            else
            {
                result = e.Row["sys_loc_code"].ToString() + "-" + Conversions.ToDate(e.Row["measurement_date"]).ToString("MMddyyyy");
            }

            e.Row["parameter_value"] = result;
        }
    }
}
