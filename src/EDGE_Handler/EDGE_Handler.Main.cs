/*
 * Sets the handler up and routes cell edits to its routines. AddDataHandlers runs the plugins'
 * BeforeAddDataHandlers, reads the settings, the purge remap codes and the action levels from the
 * package, then hooks a ColumnChanged handler to each named table that the format has, plus the
 * Well_Redevelopment delete events, and finally runs the plugins' AfterAddDataHandlers. Each table
 * handler lower-cases the changed column's name and switches on it to choose the calculation and
 * error routines to run. The helpers below read rt_lookup, remap, action-level and unit-conversion
 * data from Efd.package. Remap and action-level answers are kept per key, so later lookups of the
 * same key do not read the package again.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using SyreRa.EDP;
using log4net;

/// <summary>
/// The main part of the handler: its settings, table accessors and helpers, and the method the host
/// calls to attach the routines to the format's tables.
/// </summary>
public partial class EDGE_Handler : EddCustomHandler
{
    /// <summary>
    /// Static, so every handler instance shares it. The calculation routines log caught exceptions
    /// here and do not rethrow them.
    /// </summary>
    private static readonly ILog _Log = LogManager.GetLogger(typeof(EDGE_Handler));

    private const string COLUMN_WELL_DEV_TYPE = "devtype";
    private const string COLUMN_WELL_DEV_DATE = "devdate";
    private const string COLUMN_WELL_DEV_START_TIME = "starttime";
    private const string COLUMN_WELL_DEV_STOP_TIME = "stoptime";
    private const string COLUMN_WELL_DEV_TOTAL_TIME = "totaltime";
    private const string COLUMN_WELL_DEV_TOTAL_VOL = "totalvol";
    private const string COLUMN_WELL_DEV_ITERVAL_VOL = "intervvol";
    private const string COLUMN_WELL_DEV_TOTAL_VOL_DEV = "totalvoldev";
    private const string COLUMN_WELL_DEV_FLOW = "flowrate";
    private const string COLUMN_WELL_DEV_FLOW_DEV = "flowratedev";
    private const string REMAP_CODE_WELL_DEV = "EDGE_WELL_REDEV";
    private const string REMAP_CODE_WELL_DEV_PARM = "cas_rn";
    private const string REMAP_CODE_WELL_DEV_UNIT = "unit";
    private const string segment_PROTECTIVE_COVER = "PROTECTIVE_COVER";
    /// <summary>
    /// Calculations add " HH:mm:ss" to this format and compare result_date as text, so stored
    /// result_date values must use the same layout for equality filters to find a row.
    /// </summary>
    private const string MyDateformat = "yyyy-MM-dd";

    private string VALUE_WELL_REDEV_SYSLOCCODE = string.Empty;
    private string VALUE_WELL_REDEV_DEVTYPE = string.Empty;

    /// <summary>
    /// One EDGE_ACTION_LEVEL lookup row. EDGE_ActionLevel treats an empty Location as applying to
    /// every location.
    /// </summary>
    private class ActionLevel
    {
        public string Location;
        public string Code;
    }

    /// <summary>
    /// Empty until AddDataHandlers fills it, so EDGE_ActionLevel flags nothing before the handler
    /// is attached.
    /// </summary>
    private List<ActionLevel> actionLevelsList = new List<ActionLevel>();
    /// <summary>
    /// Created on first use by GetALKCasrn. It stays null until then.
    /// </summary>
    private Dictionary<string, string> _alkCasrnCache;
    private Dictionary<string, string> _alkUnitCache;
    /// <summary>
    /// Keyed "remapCode|column|externalValue". A remap that is not found is stored as "", so it is
    /// not looked up again.
    /// </summary>
    private readonly Dictionary<string, string> _remapCache = new Dictionary<string, string>();
    private readonly Dictionary<string, string> _actionLevelCache = new Dictionary<string, string>();
    private int iGW;
    /// <summary>
    /// CallPlugins enumerates this list, so DetectPluginHandlerObjects must run before it. A null
    /// list would throw in that foreach.
    /// </summary>
    private List<object> _PluginHandlerObjects;
    private object _customSampleCodeObject;

    // Settings, read from the package's rt_lookup rows of type EDGE_SETTING when the handler attaches.
    private string useAdvanceActionLevels = "N";
    /// <summary>
    /// Only a setting of "Y", in any case, turns this on. Its default is off.
    /// </summary>
    private bool schemaActionLevelMatrixCheck;
    /// <summary>
    /// Defaults to on. Any other stored text, including an empty lookup_desc, turns it off.
    /// </summary>
    private bool populate_measured_depth_of_well;
    private string lnaplGroupCode = "LNAPL";
    private string fldQualifierWarning = "EDGE_FLD_QUALIFIER_WARNING";
    private string equipmentActivityType = "EQUIPMENT_TEST";
    private string equipmentActivityTestname = "TEST_NAME";
    private string primaryorsecondary = "primary";
    private string analytic_method = "FIELD";
    private string fraction = "N";
    private string test_type = "INITIAL";
    private string column_number = "1";
    // The cas_rn values that EDGE_Flow_Calc reads from the edge_alert_purge remap.
    private string VOL_PURGE = string.Empty;
    private string Elapsed_Time = string.Empty;

    /// <summary>
    /// Each accessor looks the table up by name on every access. The as-cast gives null when the
    /// table is absent or is not an EddTable.
    /// </summary>
    private EddTable FieldResults_v1 => Efd.Tables["FieldResults_v1"] as EddTable;
    private EddTable FieldSample_v1 => Efd.Tables["FieldSample_v1"] as EddTable;
    private EddTable Location_v1 => Efd.Tables["Location_v1"] as EddTable;
    private EddTable Facility_ReadOnly => Efd.Tables["Facility_ReadOnly"] as EddTable;
    private EddTable Well_Redevelopment => Efd.Tables["Well_Redevelopment"] as EddTable;
    private EddTable Live_Logger_Ref => Efd.Tables["Live_Logger_Ref"] as EddTable;
    private EddTable EDGE_Historical => Efd.Tables["EDGE_Historical"] as EddTable;
    private EddTable SafetyTable => Efd.Tables["Safety"] as EddTable;

    /// <summary>
    /// The plugins receive Efd twice: before any setting is read, and after every handler is
    /// attached.
    /// </summary>
    public override void AddDataHandlers()
    {
        DetectPluginHandlerObjects();
        CallPlugins("BeforeAddDataHandlers");
        // Keeps the raw lookup_desc text, unlike the two flags below, which become true only for
        // "Y".
        useAdvanceActionLevels = Setting("useAdvanceActionLevels", useAdvanceActionLevels);
        schemaActionLevelMatrixCheck = Setting("schemaActionLevelMatrixCheck", "N").ToUpper() == "Y";
        populate_measured_depth_of_well = Setting("populate_measured_depth_of_well", "Y").ToUpper() == "Y";
        lnaplGroupCode = Setting("lnaplGroupCode", lnaplGroupCode);
        fldQualifierWarning = Setting("fldQualifierWarning", fldQualifierWarning);
        equipmentActivityType = Setting("equipmentActivityType", equipmentActivityType);
        equipmentActivityTestname = Setting("equipmentActivityTestname", equipmentActivityTestname);
        primaryorsecondary = Setting("primaryorsecondary", primaryorsecondary);
        analytic_method = Setting("analytic_method", analytic_method);
        fraction = Setting("fraction", fraction);
        test_type = Setting("test_type", test_type);
        column_number = Setting("column_number", column_number);
        // Resolved through the remap cache. EDGE_Flow_Calc asks for the same keys, so both get the
        // same cas_rn, or "" when no remap exists.
        VOL_PURGE = GetCachedRemapInternal("cas_rn", "VOL_PURGE", "edge_alert_purge", ref Efd.package);
        Elapsed_Time = GetCachedRemapInternal("cas_rn", "ELAPSED_TIME", "edge_alert_purge", ref Efd.package);
        // Action levels: rt_lookup rows of type EDGE_ACTION_LEVEL, the code in lookup_code and an
        // optional location in lookup_desc.
        actionLevelsList = Lookup("EDGE_ACTION_LEVEL").Select(r => new ActionLevel { Code = r["lookup_code"].ToString(), Location = r["lookup_desc"].ToString() }).ToList();

        // Handlers are added with += and not replaced, so calling AddDataHandlers twice would run
        // every routine twice on each edit.
        Attach("FieldResults_v1", FieldResults_ColumnChanged);
        Attach("FieldSample_v1", FieldSample_ColumnChanged);
        Attach("WaterLevel", WaterLevel_ColumnChanged);
        Attach("WaterLevel_Purge", WaterLevelPurge_ColumnChanged);
        Attach("WellSegment", WellSegment_ColumnChanged);
        Attach("FieldSample_MultiLocation", CheckFieldSampleMultiLocation);
        Attach("Safety", PopulateSafetyRecord);
        Attach("EquipmentActivity", EquipmentActivity_ColumnChanged);
        Attach("Well_Redevelopment", WellRedevelopment_ColumnChanged);
        // Null when the format has no Well_Redevelopment table, and then no delete events are
        // hooked.
        if (Well_Redevelopment != null)
        {
            Well_Redevelopment.RowDeleting += WellRedevelopment_RowDeleting;
            Well_Redevelopment.RowDeleted += WellRedevelopment_RowDeleted;
        }
        CallPlugins("AfterAddDataHandlers");
    }

    /// <summary>
    /// Tables that the format lacks are skipped silently, so the same handler works with formats
    /// that have only some of these tables.
    /// </summary>
    private void Attach(string tableName, DataColumnChangeEventHandler handler)
    {
        if (Efd.Tables.Contains(tableName))
        {
            Efd.Tables[tableName].ColumnChanged += handler;
        }
    }

    /// <summary>
    /// Calls the method by name with Efd as its single argument. A plugin without a matching public
    /// method makes InvokeMember throw.
    /// </summary>
    private void CallPlugins(string methodName)
    {
        foreach (object plugin in _PluginHandlerObjects)
        {
            plugin.GetType().InvokeMember(methodName, BindingFlags.InvokeMethod, null, plugin, new object[] { Efd });
        }
    }

    /// <summary>
    /// Without an rt_lookup table this returns no rows, so every Setting returns its default and
    /// the action-level list is empty.
    /// </summary>
    private IEnumerable<DataRow> Lookup(string lookupType)
    {
        DataTable lookup = Efd.package.Tables["rt_lookup"];
        return lookup == null ? new DataRow[0] : lookup.Select($"lookup_type = '{lookupType.Replace("'", "''")}'");
    }

    /// <summary>
    /// lookup_code is matched ignoring case, and the first match wins. Example: a row with code
    /// "FRACTION" and desc "T" makes the fraction setting "T".
    /// </summary>
    private string Setting(string name, string defaultValue)
    {
        DataRow row = Lookup("EDGE_SETTING").FirstOrDefault(r => string.Equals(r["lookup_code"].ToString(), name, StringComparison.OrdinalIgnoreCase));
        return row == null ? defaultValue : row["lookup_desc"].ToString();
    }

    /// <summary>
    /// The goto case chains mean that a result_value edit runs the alkalinity, flow and drawdown
    /// calculations and then ERR00, ERR01 and ERR05. A cas_rn edit runs the row overload of the
    /// drawdown routine and then the same three checks.
    /// </summary>
    private void FieldResults_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        switch (e.Column.ColumnName.ToLower())
        {
            case "result_value":
                EDGE_Alk_Calc(e);
                EDGE_Flow_Calc(e);
                EDGE_Drawdown_Calc(e);
                goto case "remark";
            case "cas_rn":
                EDGE_Drawdown_Calc(e.Row);
                goto case "remark";
            case "remark":
            case "result_unit":
            case "sample_matrix_code":
            case "sys_loc_code":
            case "qualifier":
            case "detect_flag":
            case "quantitation_limit":
                EDGE_ERR00(e);
                EDGE_ERR01(e);
                EDGE_ERR05(e);
                break;
        }
    }

    /// <summary>
    /// A sys_sample_code edit refreshes the multi-location data only when that table exists and is
    /// an EddTable.
    /// </summary>
    private void FieldSample_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        switch (e.Column.ColumnName.ToLower())
        {
            case "sys_loc_code":
            case "sample_matrix_code":
            case "task_code":
            case "start_depth":
            case "end_depth":
            case "depth_unit":
                EDGE_ERR02(e);
                break;
            case "sys_sample_code":
                if (Efd.Tables["FieldSample_MultiLocation"] is EddTable multiLocation)
                {
                    RefreshFieldSampleMultiLocationData(multiLocation);
                }
                break;
        }
    }

    /// <summary>
    /// A water_level_depth edit runs the warning and difference routines and then falls through to
    /// the LNAPL error and thickness steps. A sys_loc_code edit pulls both live-logger groups.
    /// </summary>
    private void WaterLevel_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        switch (e.Column.ColumnName.ToLower())
        {
            case "sys_loc_code":
                RetrieveLNAPLCasRn(e);
                EDGE_GetWellDepth(e);
                EDGE_GetWell_Info(e);
                EDGE_ERR13(e);
                GetDataFromLiveLoggerRef(e, "TROLL_BP");
                GetDataFromLiveLoggerRef(e, "WS_BAROP");
                break;
            case "water_level_depth":
                EDGE_WL_Warning(e);
                FindDifference(e);
                goto case "lnapl_depth";
            case "lnapl_depth":
                LnaplERR(e);
                GetLnaplThickness(e.Row, "water_level_depth", "lnapl_depth", "lnapl_thickness");
                break;
            case "fld_qualifier":
                EDGE_WL_Warning(e);
                break;
            case "dtw_realtime":
            case "bp_current":
            case "bp_time_of_calibration":
            case "depth_unit":
                Calc_CorrectedDtW(e);
                break;
            case "corrected_dtw":
                FindDifference(e);
                break;
        }
    }

    /// <summary>
    /// RefreshPurgeValue reassigns result_value on the sample's earlier purge-volume rows, which
    /// fires FieldResults_ColumnChanged for each. UpdateFlowData then recalculates from the
    /// earliest of them. start_reading_date is passed as raw text and compared with result_date as
    /// text.
    /// </summary>
    private void WaterLevelPurge_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        string column = e.Column.ColumnName.ToLower();
        if (column == "vol_unit" || column == "start_reading_date")
        {
            RefreshPurgeValue(VOL_PURGE, e.Row["sys_loc_code"].ToString(), e.Row["sys_sample_code"].ToString(), e.Row["start_reading_date"].ToString());
            UpdateFlowData(e.Row);
        }
    }

    private void WellSegment_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        string column = e.Column.ColumnName.ToLower();
        if (column == "sys_loc_code" || column == "segment_type")
        {
            EDGE_ERR010(e);
            EDGE_ERR11(e);
        }
    }

    // parameter_value is written by GenerateTestNameSchema, so its own change is not handled.
    private void EquipmentActivity_ColumnChanged(object sender, DataColumnChangeEventArgs e)
    {
        if (!e.Column.ColumnName.Equals("parameter_value", StringComparison.OrdinalIgnoreCase))
        {
            GenerateTestNameSchema(e);
        }
    }

    /// <summary>Sets result to b - a when both parse as numbers.</summary>
    private bool CalculateDifferences(string a, string b, ref decimal result)
    {
        // Example: a "10.5" and b "12" set result to 1.5. If either fails to parse, result is left
        // as it was.
        if (decimal.TryParse(a, out decimal first) && decimal.TryParse(b, out decimal second))
        {
            result = second - first;
            return true;
        }
        return false;
    }

    /// <summary>The factor from rt_unit_conversion_factor that turns reportedUnit into targetUnit, or null.</summary>
    private double? GetConversionFactor(string reportedUnit, string targetUnit)
    {
        DataTable factors = Efd.package.Tables["rt_unit_conversion_factor"];
        if (factors == null)
        {
            return null;
        }
        DataRow[] rows = factors.Select($"reported_unit='{reportedUnit.Replace("'", "''")}' and target_unit='{targetUnit.Replace("'", "''")}'");
        // Uses only the first matching row. A conversion_factor that does not parse gives null,
        // the same as no row.
        return rows.Length > 0 && double.TryParse(rows[0]["conversion_factor"].ToString(), out double factor) ? factor : (double?)null;
    }

    private string GetCachedRemapInternal(string column, string externalValue, string remapCode, ref DataSet package)
    {
        // Example key: "edge_alert_purge|cas_rn|VOL_PURGE". A null remap is stored as "".
        string key = remapCode + "|" + column + "|" + externalValue;
        if (!_remapCache.ContainsKey(key))
        {
            _remapCache[key] = GetRemapInternal(remapCode, column, externalValue, ref package) ?? string.Empty;
        }
        return _remapCache[key];
    }

    /// <summary>The warning level of the action level for the cas_rn, or "" when it has none.</summary>
    private string GetCachedActionLevel(string actionLevelCode, string casrn, ref DataSet package)
    {
        string key = actionLevelCode + "|" + casrn;
        if (!_actionLevelCache.ContainsKey(key))
        {
            DataTable levels = package.Tables["dt_action_level_parameter"];
            // A missing table, or no matching row, caches "" for the key too.
            DataRow[] rows = levels == null ? new DataRow[0] : levels.Select($"action_level_code='{actionLevelCode.Replace("'", "''")}' and param_code='{casrn.Replace("'", "''")}'");
            _actionLevelCache[key] = rows.Length > 0 ? rows[0]["warning_level"].ToString() : string.Empty;
        }
        return _actionLevelCache[key];
    }

    /// <summary>"value|date" of the latest result of the cas_rn for the location and sample, or "" when there is none.</summary>
    private string GetMaxResultDateValue(string casrn, string sys_loc_code, string sys_sample_code)
    {
        DataRow[] rows = FieldResults_v1.Select($"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and cas_rn='{casrn.Replace("'", "''")}'", "result_date DESC");
        // Ordered by result_date DESC, so rows[0] is the latest result. EDGE_Flow_Calc splits this
        // string on '|'.
        return rows.Length > 0 ? rows[0]["result_value"] + "|" + rows[0]["result_date"] : string.Empty;
    }

    /// <summary>
    /// Returns the location's alert_purge_criteria. The level argument is not used in the lookup.
    /// </summary>
    private string getPurgeActionlevel(string sys_loc_code, string level)
    {
        return getAlertPurgevalue(sys_loc_code);
    }

    /// <summary>
    /// Flags the value column with ERR_ATTENTION when the value, converted to the limit's unit, lies
    /// outside a warning range of an action level that applies to the row's location.
    /// </summary>
    private void EDGE_ActionLevel(DataColumnChangeEventArgs e, string value, string date, string casrn, string unit, string matrix, string valueColumn, string dateColumn, string unitColumn)
    {
        DataColumn column = e.Row.Table.Columns[valueColumn];
        // The flag is cleared first, so an edit that brings the value back into range, or makes it
        // unparseable, removes a flag set by an earlier edit.
        RemoveError(e.Row, column, EddErrors.ERR_ATTENTION);
        DataTable levels = Efd.package.Tables["dt_action_level_parameter"];
        if (levels == null || string.IsNullOrEmpty(casrn) || !double.TryParse(value, out double result))
        {
            return;
        }
        string location = e.Row["sys_loc_code"].ToString();
        // Location match ignores case. Entries with no location apply to every row.
        foreach (ActionLevel level in actionLevelsList.Where(l => string.IsNullOrEmpty(l.Location) || string.Compare(l.Location, location, true) == 0))
        {
            string filter = $"param_code='{casrn.Replace("'", "''")}' and action_level_code='{level.Code.Replace("'", "''")}'";
            // Without a matrix, limit rows of every matrix are checked.
            if (!string.IsNullOrEmpty(matrix))
            {
                filter += $" and matrix='{matrix.Replace("'", "''")}'";
            }
            foreach (DataRow dr in levels.Select(filter))
            {
                // Same unit, ignoring case, uses factor 1. When no factor is found the limit row
                // is skipped. Example: 5 mg/L against a limit in ug/L with factor 1000 and
                // warning_level 4000 gives 5000 > 4000, so the column is flagged. A blank bound is
                // ignored.
                double? factor = string.Compare(unit, dr["unit"].ToString(), true) == 0 ? 1.0 : GetConversionFactor(unit ?? string.Empty, dr["unit"].ToString());
                if (factor.HasValue && ((double.TryParse(dr["warning_level"].ToString(), out double max) && result * factor > max) || (double.TryParse(dr["warning_level_min"].ToString(), out double min) && result * factor < min)))
                {
                    AddError(e.Row, column, EddErrors.ERR_ATTENTION);
                }
            }
        }
    }

    /// <summary>The depth to water at a forebay location: its elevation less the lake elevation.</summary>
    private void Calc_Forebay(DataRow row)
    {
        // Nothing is written when the location is missing or either value fails to parse. Example:
        // elevation 250.125 and lake 248.5 give "1.625".
        DataRow[] locations = Location_v1.Select($"sys_loc_code='{row["sys_loc_code"].ToString().Replace("'", "''")}'");
        if (locations.Length > 0 && double.TryParse(locations[0]["elevation"].ToString(), out double elevation) && double.TryParse(row["lake_elevation"].ToString(), out double lake))
        {
            row["depth_to_water"] = Math.Round(elevation - lake, 3).ToString();
        }
    }

    /// <summary>The parameter code that the EDGE_INSPECTION remap gives the inspection field, or the field's own name.</summary>
    private object InspectionStandardParamCode(string field, DataRow eddRow)
    {
        // Returns the field name unchanged when the remap gives null.
        return GetRemapInternal("EDGE_INSPECTION", "param_code", field, ref Efd.package) ?? field;
    }
}
