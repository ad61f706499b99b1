/*
 * Fills in derived values on field data tables in response to column changes. It copies the latest
 * pre-job safety row into a post-job row, copies logger reference values and sets water-level
 * qualifier errors. It also computes alkalinity, purge flow rate, elapsed time and drawdown. Each
 * calculation reads related readings from FieldResults_v1 through GetResultValueAH and the
 * GetprevResult lookups, then writes its output through UpdateResultValue. That method updates a
 * row matching location, sample, second-precision date, fraction and cas_rn, or adds one, so a
 * rerun replaces its earlier result instead of duplicating it. The alkalinity and flow
 * calculations return early unless IsEdge is set and IsLoading is clear, and the alkalinity, flow
 * and drawdown calculations log exceptions instead of letting them propagate.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;
using SyreRa.EDGE;
using SyreRa.EDGE.Extra;
using SyreRa.EDGE.Extra.Helpers;
using SyreRa.EDGE.Forms;
using SyreRa.EDP;
using log4net;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

public partial class EDGE_Handler : EddCustomHandler {
	/// <summary>
	/// Acts only when param_unit is set to post-job (case-insensitive), then fills the row's empty
	/// cells from the selected task's pre-job row with the latest parseable measurement_date.
	/// measurement_date and param_unit are never copied, so its own writes do not pass the
	/// param_unit check and re-run it.
	/// </summary>
	private void PopulateSafetyRecord(object sender, DataColumnChangeEventArgs e) {
		if (e.Column.ColumnName.ToLower().Equals("param_unit") && e.Row["param_unit"].ToString().ToLower().Equals("post-job")) {
			DataRow preJobRow = null;
			// The task code comes from the main window's task chooser, so candidates are limited
			// to whichever task is selected when the edit happens.
			string taskCode = Main.GetInstance().GetTaskChooser().GetTask()
				.DataRow["task_code"]
				.ToString();
			DateTime preJobDate = DateTime.Now;
			DateTime rowDate = DateTime.Now;
			// Only pre-job rows of the current task are candidates.
			IEnumerator enumerator = SafetyTable.Select(string.Format("{0} = '{1}' AND {2} = '{3}'", "task_code", taskCode.Replace("'", "''"), "param_unit", "pre-job")).GetEnumerator();
			while (enumerator.MoveNext()) {
				DataRow row = enumerator.Current as DataRow;
				// Rows with an empty or unparseable measurement_date are skipped; a failed
				// TryParse sets preJobDate to DateTime.MinValue, but it is overwritten before any
				// row is picked.
				if (row == null || string.IsNullOrEmpty(row["measurement_date"].ToString()) || !DateTime.TryParse(row["measurement_date"].ToString(), out preJobDate)) {
					continue;
				}
				preJobRow = row;
				break;
			}
			// Continues the same enumerator. A later row replaces the pick when its date is
			// not earlier than the picked row's date, so the latest row wins.
			while (enumerator.MoveNext()) {
				DataRow row = enumerator.Current as DataRow;
				// Example: pre-job rows at 08:00, 09:30 and another 09:30 in that order; the
				// second replaces the first, and the third replaces the second because an equal
				// date also passes the <= 0 test.
				if (row != null && !string.IsNullOrEmpty(row["measurement_date"].ToString()) && DateTime.TryParse(row["measurement_date"].ToString(), out rowDate) && DateTime.Compare(preJobDate, rowDate) <= 0) {
					preJobRow = row;
					preJobDate = rowDate;
				}
			}
			// With no qualifying pre-job row the post-job row is left as edited.
			if (preJobRow != null) {
				foreach (DataColumn dataColumn in preJobRow.Table.Columns) {
					// Only cells whose text is empty, including DBNull, are filled, so values
					// already entered in the post-job row are kept.
					if (!dataColumn.ColumnName.Equals("measurement_date") && !dataColumn.ColumnName.Equals("param_unit") && string.IsNullOrEmpty(e.Row[dataColumn].ToString())) {
						e.Row[dataColumn] = preJobRow[dataColumn];
					}
				}
			}
		}
	}

	/// <summary>
	/// Fills logger fields on the edited row from Live_Logger_Ref; nothing happens while loading,
	/// outside EDGE mode or without the reference table. valuegroup is compared upper-cased to pick
	/// a branch, but the filters use it as passed.
	/// </summary>
	public void GetDataFromLiveLoggerRef(DataColumnChangeEventArgs e, string valuegroup) {
		if (Live_Logger_Ref != null && IsEdge && !IsLoading) {
			if (string.CompareOrdinal(valuegroup.ToUpper(), "TROLL_BP") == 0) {
				// The first reference row for this location and value group supplies the
				// deployment date and calibration value; with no match both fields stay as they
				// are.
				DataRow[] array = Live_Logger_Ref.Select(string.Format("sys_loc_code='{0}' and value_parameter = '{1}'", e.Row["sys_loc_code"].ToString().Replace("'", "''"), valuegroup));
				if (array.Length > 0) {
					// The deployment date is stored as a short date string, dropping its time
					// part; an unparseable sample_date leaves date_of_deployment unchanged while
					// bp_time_of_calibration is still set.
					if (DateTime.TryParse(Conversions.ToString(array[0]["sample_date"]), out DateTime result)) {
						e.Row["date_of_deployment"] = result.ToShortDateString();
					}
					e.Row["bp_time_of_calibration"] = array[0]["value1"];
				}
				// The logger id comes from a separate LOCATION_BARO row for the same location and
				// is looked up even when the TROLL_BP lookup found nothing.
				DataRow[] array2 = Live_Logger_Ref.Select(string.Format("sys_loc_code='{0}' and value_parameter = '{1}'", e.Row["sys_loc_code"].ToString().Replace("'", "''"), "LOCATION_BARO"));
				if (array2.Length > 0) {
					e.Row["logger_id"] = array2[0]["value1"];
				}
			} else if (string.CompareOrdinal(valuegroup.ToUpper(), "WS_BAROP") == 0) {
				// This lookup has no location filter, so the first WS_BAROP row in the reference
				// table supplies bp_current for whichever row this runs on.
				DataRow[] array3 = Live_Logger_Ref.Select($"value_parameter = '{valuegroup}'");
				if (array3.Length > 0) {
					e.Row["bp_current"] = array3[0]["value1"];
				}
			}
		}
	}

	/// <summary>
	/// Returns cas_rn of the first Alkalinity group member whose remark contains lookupcode, such
	/// as "{ALK}". Hits and misses (stored as "") are memoized in _alkCasrnCache, so later changes
	/// to the group table are not seen for a code already looked up; callers treat "" as not
	/// configured.
	/// </summary>
	public string GetALKCasrn(string lookupcode) {
		if (_alkCasrnCache == null) {
			_alkCasrnCache = new Dictionary<string, string>();
		}
		if (!_alkCasrnCache.ContainsKey(lookupcode)) {
			string analyte_group_code = "Alkalinity";
			DataRow[] array = Efd.package.Tables["rt_mth_anl_group_member"].Select($"method_analyte_group_code='{analyte_group_code}' and remark like '%{lookupcode}%'");
			if (array.Length > 0) {
				_alkCasrnCache.Add(lookupcode, Conversions.ToString(array[0]["cas_rn"]));
			} else {
				_alkCasrnCache.Add(lookupcode, "");
			}
		}
		return _alkCasrnCache[lookupcode];
	}

	/// <summary>
	/// Same lookup as GetALKCasrn but returns default_units and keeps its own cache, so a code's
	/// cas_rn and unit are resolved and memoized separately.
	/// </summary>
	public string GetALKCasrnUnit(string lookupcode) {
		if (_alkUnitCache == null) {
			_alkUnitCache = new Dictionary<string, string>();
		}
		if (!_alkUnitCache.ContainsKey(lookupcode)) {
			string analyte_group_code = "Alkalinity";
			DataRow[] array = Efd.package.Tables["rt_mth_anl_group_member"].Select($"method_analyte_group_code='{analyte_group_code}' and remark like '%{lookupcode}%'");
			if (array.Length > 0) {
				_alkUnitCache.Add(lookupcode, Conversions.ToString(array[0]["default_units"]));
			} else {
				_alkUnitCache.Add(lookupcode, "");
			}
		}
		return _alkUnitCache[lookupcode];
	}

	/// <summary>
	/// Upserts a calculated result in FieldResults_v1. An existing match only gets its value and
	/// unit replaced; matrix, remark, task and method are written only when a new row is created.
	/// </summary>
	private void UpdateResultValue(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date, string value, string unit, string matrix, string remark, string task, string analytic_method) {
		// The date is formatted to whole seconds with the handler's date format, and the same text
		// is used both to match and to store, so times differing only in milliseconds share one
		// row.
		string format = MyDateformat + " HH:mm:ss";
		DataRow[] array = Efd.Tables["FieldResults_v1"].Select($"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date='{curr_date.ToString(format)}' and fraction='{fraction}' and cas_rn='{casrn}'");
		if (array.Length > 0) {
			array[0]["result_value"] = value;
			array[0]["result_unit"] = unit;
			return;
		}
		DataRow dataRow = Efd.Tables["FieldResults_v1"].NewRow();
		dataRow["sys_loc_code"] = sys_loc_code;
		dataRow["sys_sample_code"] = sys_sample_code;
		dataRow["result_date"] = curr_date.ToString(format);
		dataRow["fraction"] = fraction;
		dataRow["cas_rn"] = casrn;
		dataRow["result_value"] = value;
		dataRow["result_unit"] = unit;
		dataRow["sample_matrix_code"] = matrix;
		dataRow["remark"] = remark;
		dataRow["task_code"] = task;
		dataRow["analytic_method"] = analytic_method;
		Efd.Tables["FieldResults_v1"].Rows.Add(dataRow);
	}

	/// <summary>
	/// Writes "value unit" text, e.g. value 4.8 and unit mg/L give "4.8 mg/L", into the named
	/// column of the first FieldSample_v1 row for the sample; with no sample row nothing is
	/// written.
	/// </summary>
	private void UpdateFieldSampleValue(string field, string sys_sample_code, string value, string unit) {
		DataRow[] array = Efd.Tables["FieldSample_v1"].Select($"sys_sample_code='{sys_sample_code.Replace("'", "''")}'");
		if (array.Length > 0) {
			array[0][field] = value + " " + unit;
		}
	}

	/// <summary>
	/// Reassigns each earlier reading's result_value to itself; a DataRow assignment raises the
	/// table's column change events, so handlers attached to FieldResults_v1 run again for those
	/// rows.
	/// </summary>
	public void RefreshPurgeValue(string casrn, string sys_loc_code, string sys_sample_code, string start_date) {
		DataRow[] array = Efd.Tables["FieldResults_v1"].Select($"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date<'{start_date}'  and cas_rn='{casrn}' ");
		if (array.Length <= 0) {
			return;
		}
		foreach (DataRow dataRow in array) {
			dataRow["result_value"] = dataRow["result_value"];
		}
	}

	/// <summary>
	/// Returns the result_value text for an exact match on location, sample, second-precision date,
	/// fraction and cas_rn, or "" when none exists; callers read "" as a missing reading.
	/// </summary>
	public string GetResultValueAH(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date) {
		string format = MyDateformat + " HH:mm:ss";
		string text = $"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date='{curr_date.ToString(format)}' and fraction='{fraction}' and cas_rn='{casrn}'";
		DataRow[] array = Efd.Tables["FieldResults_v1"].Select(text);
		string result;
		if (array.Length > 0) {
			result = array[0]["result_value"].ToString();
		} else {
			result = "";
		}
		return result;
	}

	/// <summary>
	/// Looks at readings earlier than curr_date for the same analyte, newest first, and returns the
	/// date of the first that is not currentDataRow; "" means there is no earlier reading.
	/// </summary>
	public string GetprevResultDate(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date, DataRow currentDataRow) {
		string format = MyDateformat + " HH:mm:ss";
		string filterExpression = $"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date<'{curr_date.ToString(format)}' and fraction='{fraction}' and cas_rn='{casrn}' ";
		DataRow[] array = Efd.Tables["FieldResults_v1"].Select(filterExpression, "result_date DESC");
		if (array.Length > 0) {
			foreach (DataRow dataRow in array) {
				// Skipping currentDataRow keeps the edited row from being reported as its own
				// predecessor.
				if (!dataRow.Equals(currentDataRow)) {
					return dataRow["result_date"].ToString();
				}
			}
		}
		return "";
	}

	/// <summary>
	/// Uses the same filter, ordering and exclusion as GetprevResultDate, so for unchanged data the
	/// two return the date and value of the same previous reading.
	/// </summary>
	public string GetprevResultValueAH(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date, DataRow currentDataRow) {
		string format = MyDateformat + " HH:mm:ss";
		string filterExpression = $"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date<'{curr_date.ToString(format)}' and fraction='{fraction}' and cas_rn='{casrn}' ";
		DataRow[] array = Efd.Tables["FieldResults_v1"].Select(filterExpression, "result_date DESC");
		if (array.Length > 0) {
			foreach (DataRow dataRow in array) {
				if (!dataRow.Equals(currentDataRow)) {
					return dataRow["result_value"].ToString();
				}
			}
		}
		return "";
	}

	/// <summary>
	/// Recomputes alkalinity when a volume or titrator reading changes, pairing it with the other
	/// reading at the same date, location, sample and fraction.
	/// </summary>
	private void EDGE_Alk_Calc(DataColumnChangeEventArgs e) {
		if (!IsEdge || IsLoading) {
			return;
		}
		string alkCasrn = GetALKCasrn("{ALK}");
		string volumeCasrn = GetALKCasrn("{VOL}");
		string titratorCasrn = GetALKCasrn("{TITRATOR}");
		string alkUnit = GetALKCasrnUnit("{ALK}");
		string casrn = e.Row["cas_rn"].ToString();
		if (string.CompareOrdinal(casrn, volumeCasrn) != 0 && string.CompareOrdinal(casrn, titratorCasrn) != 0) {
			return;
		}
		DataRow dataRow = e.Row;
		try {
			// All three alkalinity codes must be configured (non-empty) and the row must carry its
			// key fields and a value; otherwise nothing is computed.
			if (volumeCasrn.Length > 0 && titratorCasrn.Length > 0 && alkCasrn.Length > 0 && !dataRow.IsNull("cas_rn") && !dataRow.IsNull("result_value") && !dataRow.IsNull("sys_sample_code") && !dataRow.IsNull("sys_loc_code") && !dataRow.IsNull("result_date")) {
				// -1 marks a missing or unparseable reading; the later test needs titrator >= 0
				// and volume > 0, which also rules out division by zero.
				double titrator = -1.0;
				double volume = -1.0;
				DateTime curr_date = Conversions.ToDate(dataRow["result_date"]);
				string sysSampleCode = dataRow["sys_sample_code"].ToString().Trim();
				string sysLocCode = dataRow["sys_loc_code"].ToString().Trim();
				string resultFraction = dataRow["fraction"].ToString().Trim();
				string matrix = Conversions.ToString(dataRow["sample_matrix_code"]);
				string remark = Conversions.ToString(dataRow["remark"]);
				string taskCode = dataRow["task_code"].ToString();
				string analyticMethod = dataRow["analytic_method"].ToString();
				string resultValueAH = GetResultValueAH(titratorCasrn, sysLocCode, sysSampleCode, resultFraction, curr_date);
				double result;
				if (string.CompareOrdinal(resultValueAH, "") != 0 && double.TryParse(resultValueAH, out result)) {
					titrator = result;
				}
				string resultValueAH2 = GetResultValueAH(volumeCasrn, sysLocCode, sysSampleCode, resultFraction, curr_date);
				double result2;
				if (string.CompareOrdinal(resultValueAH2, "") != 0 && double.TryParse(resultValueAH2, out result2)) {
					volume = result2;
				}
				if (titrator >= 0.0 && volume > 0.0) {
					// Alkalinity = 100 / volume * titrator, rounded to 3 places. Example: volume
					// 50 and titrator 2.4 give 100 / 50 * 2.4 = 4.8.
					double alkalinity = Math.Round(100.0 / volume * titrator, 3);
					// The result is stored at the inputs' date and also copied, with its unit,
					// into the sample's alkalinity_calc_value.
					UpdateResultValue(alkCasrn, sysLocCode, sysSampleCode, resultFraction, curr_date, Conversions.ToString(alkalinity), alkUnit, matrix, remark, taskCode, analyticMethod);
					UpdateFieldSampleValue("alkalinity_calc_value", sysSampleCode, Conversions.ToString(alkalinity), alkUnit);
				}
			}
		} catch (Exception ex) {
			// Failures such as an unconvertible result_date end the calculation here, leaving any
			// earlier alkalinity result as it was.
			_Log.Error(ex.Message, ex);
		}
	}

	/// <summary>
	/// When fld_qualifier is one of the lookup codes of type fldQualifierWarning, a filled depth
	/// gets ConditionalMissingValue and an empty depth gets MissingValueWarning; otherwise both are
	/// cleared. Each branch removes the other error, so at most one of the two remains.
	/// </summary>
	private void EDGE_WL_Warning(DataColumnChangeEventArgs e) {
		DataRow row = e.Row;
		if (IsEdge) {
			List<string> list = new List<string>();
			string text = row["fld_qualifier"].ToString();
			// With no qualifier the code list stays empty, which leads to the clearing branch.
			if (!string.IsNullOrEmpty(text)) {
				DataRow[] array = Efd.package.Tables["rt_lookup"].Select($"lookup_type='{fldQualifierWarning}' ");
				foreach (DataRow dataRow in array) {
					list.Add(dataRow["lookup_code"].ToString());
				}
			}
			if (!string.IsNullOrEmpty(row["water_level_depth"].ToString()) && list.Contains(text)) {
				RemoveError(e.Row, e.Row.Table.Columns["water_level_depth"], EddErrors.MissingValueWarning);
				AddError(e.Row, e.Row.Table.Columns["water_level_depth"], EddErrors.ConditionalMissingValue);
			} else if (list.Contains(text)) {
				RemoveError(e.Row, e.Row.Table.Columns["water_level_depth"], EddErrors.ConditionalMissingValue);
				AddError(e.Row, e.Row.Table.Columns["water_level_depth"], EddErrors.MissingValueWarning);
			} else {
				RemoveError(e.Row, e.Row.Table.Columns["water_level_depth"], EddErrors.MissingValueWarning);
				RemoveError(e.Row, e.Row.Table.Columns["water_level_depth"], EddErrors.ConditionalMissingValue);
			}
		}
	}

	/// <summary>
	/// Computes the purge flow rate for a changed cumulative VOL_PURGE reading from the volume
	/// added since the previous reading over the time between them. It also computes an overall
	/// rate for the whole purge, stores it on the WaterLevel_Purge row and flags it against the
	/// location's action level.
	/// </summary>
	private void EDGE_Flow_Calc(DataColumnChangeEventArgs e) {
		if (!IsEdge || IsLoading) {
			return;
		}
		string prev_date = string.Empty;
		string startReading = string.Empty;
		string volPurgeCasrn = GetCachedRemapInternal("cas_rn", "VOL_PURGE", "edge_alert_purge", ref Efd.package);
		string flowRateCasrn = GetCachedRemapInternal("cas_rn", "FLOW_RATE", "edge_alert_purge", ref Efd.package);
		string elapsedTimeCasrn = Elapsed_Time;
		string elapsedTimeUnit = GetCachedRemapInternal("unit", "ELAPSED_TIME", "edge_alert_purge", ref Efd.package);
		// mL/min stays the unit when there is no purge row or its vol_unit is not one of the
		// listed spellings; volumes are then used unscaled.
		string flowRateUnit = "mL/min";
		if (string.CompareOrdinal(e.Row["cas_rn"].ToString(), volPurgeCasrn) != 0) {
			return;
		}
		DataRow dataRow = e.Row;
		try {
			double flowRate = 0.0;
			double volume = 0.0;
			if (flowRateCasrn.Length > 0 && volPurgeCasrn.Length > 0 && !dataRow.IsNull("cas_rn") && !dataRow.IsNull("result_value") && !dataRow.IsNull("sys_sample_code") && !dataRow.IsNull("sys_loc_code") && !dataRow.IsNull("result_date")) {
				double prevVolume = 0.0;
				double overallFlowRate = 0.0;
				DateTime resultDate = Conversions.ToDate(dataRow["result_date"]);
				DateTime startdate = Conversions.ToDate(dataRow["result_date"]);
				string sysSampleCode = dataRow["sys_sample_code"].ToString().Trim();
				string sysLocCode = dataRow["sys_loc_code"].ToString().Trim();
				string resultFraction = dataRow["fraction"].ToString().Trim();
				string matrix = dataRow["sample_matrix_code"].ToString();
				string remark = dataRow["remark"].ToString();
				string taskCode = dataRow["task_code"].ToString();
				string analyticMethod = dataRow["analytic_method"].ToString();
				string totalVolume = string.Empty;
				string latestDate = string.Empty;
				double totalVolumeValue = 0.0;
				DateTime latestResultDate = Conversions.ToDate(dataRow["result_date"]);
				DateTime prevDate = default(DateTime);
				long overallSeconds = 0L;
				// The returned text is split at '|' into total volume and latest reading date;
				// text without '|' makes the [1] index throw, which the catch logs, ending the
				// calculation.
				string[] totalAndDate = GetMaxResultDateValue(volPurgeCasrn, sysLocCode, sysSampleCode).Split('|');
				totalVolume = totalAndDate[0];
				latestDate = totalAndDate[1];
				string actionlevelPurge = getPurgeActionlevel(sysLocCode, primaryorsecondary).Trim();
				string cachedActionLevel = GetCachedActionLevel(actionlevelPurge, flowRateCasrn, ref Efd.package);
				DataRow[] purgeRows = e.Row.Table.DataSet.Tables["WaterLevel_Purge"].Select($"sys_loc_code='{sysLocCode.Replace("'", "''")}' and sys_sample_code='{sysSampleCode.Replace("'", "''")}'");
				string volUnit = "mL";
				bool fromLiters = false;
				// The first purge row for the location and sample sets the volume unit and the
				// purge start time.
				if (purgeRows.Length > 0 && !purgeRows[0].IsNull("vol_unit")) {
					volUnit = purgeRows[0]["vol_unit"].ToString().Trim();
					switch (volUnit.ToLower()) {
						case "ml":
						case "ml.":
						case "milliliter":
							flowRateUnit = volUnit + "/min";
							break;
						case "l":
						case "lit.":
						case "lit":
						case "liter":
							// Liters are reported as "mL/min" and scaled by 1000 below.
							// Gallon units keep their own name and are not scaled.
							flowRateUnit = "m" + volUnit + "/min";
							fromLiters = true;
							break;
						case "g":
						case "gal.":
						case "gal":
						case "gallon":
						case "gallons":
							flowRateUnit = volUnit + "/min";
							break;
					}
					startReading = purgeRows[0]["start_reading_date"].ToString();
					if (startReading.Length > 0) {
						// A non-date start_reading_date makes DateTime.Parse throw into the catch.
						startdate = DateTime.Parse(startReading);
					}
				}
				prev_date = GetprevResultDate(volPurgeCasrn, sysLocCode, sysSampleCode, resultFraction, resultDate, e.Row);
				if (prev_date.Length > 0) {
					prevDate = DateTime.Parse(prev_date);
				}
				string prevResultValueAH = GetprevResultValueAH(volPurgeCasrn, sysLocCode, sysSampleCode, resultFraction, resultDate, e.Row);
				string resultValue = e.Row["result_value"].ToString();
				// overallSeconds stays 0 when the latest date does not parse, which skips the
				// overall rate below.
				if (DateTime.TryParse(latestDate, out latestResultDate)) {
					overallSeconds = DateAndTime.DateDiff(DateInterval.Second, startdate, latestResultDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
				}
				long intervalSeconds;
				// With no earlier reading and no start_reading_date the start is this reading's
				// own date, giving 0 seconds and no calculation.
				if (prev_date.Length > 0) {
					intervalSeconds = DateAndTime.DateDiff(DateInterval.Second, prevDate, resultDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
				} else {
					intervalSeconds = DateAndTime.DateDiff(DateInterval.Second, startdate, resultDate, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
				}
				if (string.CompareOrdinal(resultValue, "") != 0 && double.TryParse(resultValue, out double volumeValue)) {
					volume = volumeValue;
				}
				// A missing or unparseable previous value counts as 0, so the first reading's rate
				// is its whole volume over the time since the start.
				if (string.CompareOrdinal(prevResultValueAH, "") != 0 && double.TryParse(prevResultValueAH, out double prevVolumeValue)) {
					prevVolume = prevVolumeValue;
				} else {
					prevVolume = 0.0;
				}
				// A negative volume or a non-positive interval skips every write, including the
				// overall rate and its error flag.
				if (!(volume < 0.0) && intervalSeconds > 0) {
					// Rate per minute is (current cumulative volume - previous) / seconds *
					// 60. A volume in liters is also multiplied by 1000 and rounded to a
					// whole number. Example: 2.5 L now,
					// 1.0 L before, 300 s gives 1.5 * 1000 / 300 * 60 = 300 mL/min.
					flowRate = ((!fromLiters) ? Math.Round((volume - prevVolume) / intervalSeconds * 60.0, 3) : Math.Round((volume - prevVolume) * 1000.0 / intervalSeconds * 60.0, 0));
					// Example: a total of 6 mL over 1200 s gives 6 / 1200 * 60 = 0.3; 6 L gives 6
					// * 1000 / 1200 * 60 = 300. It stays 0 when the total or overall time is
					// unusable, and that 0 is still stored.
					if (double.TryParse(totalVolume, out totalVolumeValue) && overallSeconds > 0) {
						overallFlowRate = ((!fromLiters) ? Math.Round(totalVolumeValue / overallSeconds * 60.0, 3) : Math.Round(totalVolumeValue * 1000.0 / overallSeconds * 60.0, 0));
					}
					DataRow[] overallRows = e.Row.Table.DataSet.Tables["WaterLevel_Purge"].Select($"sys_loc_code='{sysLocCode.Replace("'", "''")}' and sys_sample_code='{sysSampleCode.Replace("'", "''")}'");
					if (overallRows.Length > 0) {
						overallRows[0]["overall_flow_rate"] = overallFlowRate.ToString();
						DataRow currentRow = overallRows[0];
						decimal actionLevel;
						// CustomUserError is set when the overall rate exceeds the cached action
						// level and cleared otherwise; an unparseable action level leaves the
						// existing flag unchanged.
						if (decimal.TryParse(cachedActionLevel, out actionLevel)) {
							if (overallFlowRate > Convert.ToDouble(actionLevel)) {
								AddError(currentRow, overallRows[0].Table.Columns["overall_flow_rate"], EddErrors.CustomUserError);
							} else {
								RemoveError(currentRow, overallRows[0].Table.Columns["overall_flow_rate"], EddErrors.CustomUserError);
							}
						}
					}
					// The flow rate is upserted at this reading's date; the elapsed-time result,
					// when its code and unit are configured, stores the interval in seconds under
					// that unit.
					UpdateResultValue(flowRateCasrn, sysLocCode, sysSampleCode, resultFraction, resultDate, Conversions.ToString(flowRate), flowRateUnit, matrix, remark, taskCode, analyticMethod);
					if (elapsedTimeCasrn.Length > 0 & (elapsedTimeUnit.Length > 0)) {
						UpdateResultValue(elapsedTimeCasrn, sysLocCode, sysSampleCode, resultFraction, resultDate, Conversions.ToString(intervalSeconds), elapsedTimeUnit, matrix, remark, taskCode, analyticMethod);
					}
				}
			}
		} catch (Exception ex) {
			_Log.Error(ex.Message, ex);
		}
	}

	/// <summary>
	/// Drawdown is the current depth minus the depth of the row EDPHelper.ReturnLatestRecord
	/// returns from all depth readings of the same location, sample and fraction. It is written
	/// under the DRAWDOWN code with the depth row's unit. Unlike the flow and alkalinity
	/// calculations it does not check IsEdge or IsLoading.
	/// </summary>
	private void EDGE_Drawdown_Calc(DataColumnChangeEventArgs e) {
		DataRow dataRow = e.Row;
		string depthCasrn = GetCachedRemapInternal("cas_rn", "DEPTH_TO_WATER", "DrawDownCalc", ref Efd.package);
		if (string.IsNullOrEmpty(depthCasrn) || dataRow.IsNull("cas_rn")) {
			return;
		}
		string drawdownCasrn = GetCachedRemapInternal("cas_rn", "DRAWDOWN", "DrawDownCalc", ref Efd.package);
		try {
			// cas_rn is compared case-insensitively with the configured depth code.
			if (!string.IsNullOrEmpty(drawdownCasrn) && !dataRow.IsNull("result_value") && !dataRow.IsNull("sys_sample_code") && !dataRow.IsNull("sys_loc_code") && !dataRow.IsNull("result_date") && string.CompareOrdinal(e.Row["cas_rn"].ToString().ToLower(), depthCasrn.ToLower()) == 0) {
				string sysSampleCode = dataRow["sys_sample_code"].ToString().Trim();
				string sysLocCode = dataRow["sys_loc_code"].ToString().Trim();
				string resultFraction = dataRow["fraction"].ToString().Trim();
				string matrix = dataRow["sample_matrix_code"].ToString();
				string remark = dataRow["remark"].ToString();
				string taskCode = dataRow["task_code"].ToString();
				string analyticMethod = dataRow["analytic_method"].ToString();
				string unit = dataRow["result_unit"].ToString();
				string filterExpression = $"sys_loc_code='{sysLocCode.Replace("'", "''")}' and sys_sample_code='{sysSampleCode.Replace("'", "''")}' and fraction='{resultFraction}' and cas_rn='{depthCasrn}' ";
				DataRow[] array = Efd.Tables["FieldResults_v1"].Select(filterExpression);
				DataRow previousRow = EDPHelper.ReturnLatestRecord(array, "result_date", 1);
				if (previousRow != null) {
					string currentText = e.Row["result_value"].ToString();
					string previousText = previousRow["result_value"].ToString();
					if (double.TryParse(currentText, out double currentDepth) && double.TryParse(previousText, out double previousDepth)) {
						// Example: current 12.46 and reference 10.2 give 2.26, rounded to 2.3; a
						// non-numeric value on either side skips the write.
						double drawdown = currentDepth - previousDepth;
						drawdown = Math.Round(drawdown, 1);
						DateTime curr_date = Conversions.ToDate(dataRow["result_date"]);
						UpdateResultValue(drawdownCasrn, sysLocCode, sysSampleCode, resultFraction, curr_date, Conversions.ToString(drawdown), unit, matrix, remark, taskCode, analyticMethod);
					}
				}
			}
		} catch (Exception ex) {
			_Log.Error(ex.Message, ex);
		}
	}

	private void EDGE_Drawdown_Calc(DataRow row) {
		if (IsEdge && !IsLoading) {
			GetCachedRemapInternal("cas_rn", "DEPTH_TO_WATER", "DrawDownCalc", ref Efd.package);
		}
	}

	/// <summary>
	/// Reruns the flow calculation for the purge row's sample, using its earliest VOL_PURGE result
	/// (matched by sample code only) as the changed row. The event args carry no column or proposed
	/// value, which EDGE_Flow_Calc does not read, and its IsEdge, IsLoading and cas_rn checks still
	/// apply.
	/// </summary>
	private void UpdateFlowData(DataRow purgeRow) {
		if (purgeRow != null && !purgeRow.IsNull("sys_sample_code")) {
			string filterExpression = $"cas_rn = '{VOL_PURGE}' and sys_sample_code = '{purgeRow["sys_sample_code"].ToString()}'";
			DataRow[] array = FieldResults_v1.Select(filterExpression, "result_date");
			if (array.Length > 0) {
				EDGE_Flow_Calc(new DataColumnChangeEventArgs(array[0], null, null));
			}
		}
	}

	/// <summary>
	/// Returns alert_purge_criteria of the first Location_v1 row for the location, or "" when the
	/// location is not found.
	/// </summary>
	private string getAlertPurgevalue(string sys_loc_code) {
		string result = string.Empty;
		DataRow[] array = Efd.Tables["Location_v1"].Select($"sys_loc_code='{sys_loc_code.Replace("'", "''")}'");
		if (array.Length > 0) {
			result = array[0]["alert_purge_criteria"].ToString();
		}
		return result;
	}
}
