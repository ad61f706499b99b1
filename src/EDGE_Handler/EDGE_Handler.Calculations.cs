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
	private void PopulateSafetyRecord(object sender, DataColumnChangeEventArgs e) {
		// checked makes integer overflow throw instead of wrapping.
		checked {
			if (e.Column.ColumnName.ToLower().Equals("param_unit") && e.Row["param_unit"].ToString().ToLower().Equals("post-job")) {
				DataRow dataRow = null;
				string str = Main.GetInstance().GetTaskChooser().GetTask()
					.DataRow["task_code"]
					.ToString();
				string text = e.Row["measurement_date"].ToString();
				DateTime result = DateTime.Now;
				DateTime result2 = DateTime.Now;
				// Only pre-job rows of the current task are candidates.
				IEnumerator enumerator = SafetyTable.Select(string.Format("{0} = '{1}' AND {2} = '{3}'", "task_code", str.Replace("'", "''"), "param_unit", "pre-job")).GetEnumerator();
				int num = 0;
				DataRow dataRow2;
				while (enumerator.MoveNext()) {
					DataRow dataRow3 = (dataRow2 = enumerator.Current as DataRow);
					// The first loop stops at the first pre-job row whose measurement_date parses,
					// and that date becomes the reference point.
					if (dataRow3 == null || string.IsNullOrEmpty(dataRow3["measurement_date"].ToString()) || !DateTime.TryParse(dataRow3["measurement_date"].ToString(), out result)) {
						continue;
					}
					dataRow = dataRow2;
					num++;
					break;
				}
				// Continues the same enumerator. A later row replaces the pick when its date is
				// not earlier than the picked row's date, so the latest row wins.
				while (enumerator.MoveNext()) {
					DataRow dataRow3 = (dataRow2 = enumerator.Current as DataRow);
					if (dataRow3 != null && !string.IsNullOrEmpty(dataRow3["measurement_date"].ToString()) && DateTime.TryParse(dataRow3["measurement_date"].ToString(), out result2) && DateTime.Compare(result, result2) <= 0) {
						dataRow = dataRow2;
						result = result2;
					}
				}
				if (dataRow != null) {
					try {
						enumerator = dataRow.Table.Columns.GetEnumerator();
						while (enumerator.MoveNext()) {
							DataColumn dataColumn = (DataColumn)enumerator.Current;
							// Fills only blank cells, so values typed into the post-job row are
							// never overwritten. The date and the pre/post flag always keep their
							// own values.
							if (!dataColumn.ColumnName.Equals("measurement_date") && !dataColumn.ColumnName.Equals("param_unit") && string.IsNullOrEmpty(e.Row[dataColumn].ToString())) {
								e.Row[dataColumn] = dataRow[dataColumn];
							}
						}
					} finally {
						if (enumerator is IDisposable) {
							(enumerator as IDisposable).Dispose();
						}
					}
				}
			}
		}
	}

	public void GetDataFromLiveLoggerRef(DataColumnChangeEventArgs e, string valuegroup) {
		checked {
			if (Live_Logger_Ref != null && IsEdge && !IsLoading) {
				if (string.CompareOrdinal(valuegroup.ToUpper(), "TROLL_BP") == 0) {
					// Single quotes in the location are doubled for the filter. Only the first
					// matching reference row is used.
					DataRow[] array = Live_Logger_Ref.Select(string.Format("sys_loc_code='{0}' and value_parameter = '{1}'", e.Row["sys_loc_code"].ToString().Replace("'", "''"), valuegroup));
					if (array.Length > 0) {
						if (DateTime.TryParse(Conversions.ToString(array[0]["sample_date"]), out DateTime result)) {
							e.Row["date_of_deployment"] = result.ToShortDateString();
						}
						e.Row["bp_time_of_calibration"] = array[0]["value1"];
					}
					DataRow[] array2 = Live_Logger_Ref.Select(string.Format("sys_loc_code='{0}' and value_parameter = '{1}'", e.Row["sys_loc_code"].ToString().Replace("'", "''"), "LOCATION_BARO"));
					if (array2.Length > 0) {
						e.Row["logger_id"] = array2[0]["value1"];
					}
				} else if (string.CompareOrdinal(valuegroup.ToUpper(), "WS_BAROP") == 0) {
					// The station barometric value is not filtered by location. The first row for
					// the parameter applies to every row.
					DataRow[] array3 = Live_Logger_Ref.Select($"value_parameter = '{valuegroup}'");
					if (array3.Length > 0) {
						e.Row["bp_current"] = array3[0]["value1"];
					}
				}
			}
		}
	}

	public string GetALKCasrn(string lookupcode) {
		checked {
			if (aj == null) {
				aj = new Dictionary<string, string>();
			}
			// Misses are cached as "" so the lookup table is searched once per code. Callers treat
			// "" as "not configured".
			if (!aj.ContainsKey(lookupcode)) {
				string analyte_group_code = "Alkalinity";
				DataRow[] array = Efd.package.Tables["rt_mth_anl_group_member"].Select($"method_analyte_group_code='{analyte_group_code}' and remark like '%{lookupcode}%'");
				if (array.Length > 0) {
					aj.Add(lookupcode, Conversions.ToString(array[0]["cas_rn"]));
				} else {
					aj.Add(lookupcode, "");
				}
			}
			return aj[lookupcode];
		}
	}

	public string GetALKCasrnUnit(string lookupcode) {
		checked {
			if (al == null) {
				al = new Dictionary<string, string>();
			}
			// Caches units separately from CAS numbers but with the same lookup and the same ""
			// for a miss.
			if (!al.ContainsKey(lookupcode)) {
				string analyte_group_code = "Alkalinity";
				DataRow[] array = Efd.package.Tables["rt_mth_anl_group_member"].Select($"method_analyte_group_code='{analyte_group_code}' and remark like '%{lookupcode}%'");
				if (array.Length > 0) {
					al.Add(lookupcode, Conversions.ToString(array[0]["default_units"]));
				} else {
					al.Add(lookupcode, "");
				}
			}
			return al[lookupcode];
		}
	}

	private void UpdateResultValue(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date, string value, string unit, string matrix, string remark, string task, string analytic_method) {
		string format = MyDateformat + " HH:mm:ss";
		curr_date.ToString(format);
		// Rows are matched on the formatted date string, so the format must match how result_date
		// is stored, or a duplicate row is added instead of updated.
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

	private void UpdateFieldSampleValue(string field, string sys_sample_code, string value, string unit) {
		DataRow[] array = Efd.Tables["FieldSample_v1"].Select($"sys_sample_code='{sys_sample_code.Replace("'", "''")}'");
		if (array.Length > 0) {
			// Stored as display text "value unit" rather than as a number.
			array[0][field] = value.ToString() + " " + unit;
		}
	}

	public void RefreshPurgeValue(string casrn, string sys_loc_code, string sys_sample_code, string start_date) {
		checked {
			DataRow[] array = Efd.Tables["FieldResults_v1"].Select($"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date<'{start_date}'  and cas_rn='{casrn}' ");
			if (array.Length <= 0) {
				return;
			}
			DataRow[] array2 = array;
			foreach (DataRow dataRow in array2) {
				// Assigning a value to itself still raises the column-change events, so handlers
				// recompute for readings before start_date.
				dataRow["result_value"] = dataRow["result_value"];
			}
		}
	}

	public string GetResultValueAH(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date) {
		checked {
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
	}

	public string GetprevResultDate(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date, DataRow currentDataRow) {
		checked {
			string format = MyDateformat + " HH:mm:ss";
			string filterExpression = $"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date<'{curr_date.ToString(format)}' and fraction='{fraction}' and cas_rn='{casrn}' ";
			// Newest first, skipping the row being edited, so the most recent earlier reading is
			// returned.
			DataRow[] array = Efd.Tables["FieldResults_v1"].Select(filterExpression, "result_date DESC");
			if (array.Length > 0) {
				DataRow[] array2 = array;
				foreach (DataRow dataRow in array2) {
					if (!dataRow.Equals(currentDataRow)) {
						return dataRow["result_date"].ToString();
					}
				}
			}
			return "";
		}
	}

	public string GetprevResultValueAH(string casrn, string sys_loc_code, string sys_sample_code, string fraction, DateTime curr_date, DataRow currentDataRow) {
		checked {
			string format = MyDateformat + " HH:mm:ss";
			string filterExpression = $"sys_loc_code='{sys_loc_code.Replace("'", "''")}' and sys_sample_code='{sys_sample_code.Replace("'", "''")}' and result_date<'{curr_date.ToString(format)}' and fraction='{fraction}' and cas_rn='{casrn}' ";
			// Same ordering and skip as GetprevResultDate, so the value and date come from the
			// same row.
			DataRow[] array = Efd.Tables["FieldResults_v1"].Select(filterExpression, "result_date DESC");
			if (array.Length > 0) {
				DataRow[] array2 = array;
				foreach (DataRow dataRow in array2) {
					if (!dataRow.Equals(currentDataRow)) {
						return dataRow["result_value"].ToString();
					}
				}
			}
			return "";
		}
	}

	private void EDGE_Alk_Calc(DataColumnChangeEventArgs e) {
		// Skips recalculation while data is loading, so bulk loads do not rewrite results.
		if (!IsEdge || IsLoading) {
			return;
		}
		string aLKCasrn = GetALKCasrn("{ALK}");
		string aLKCasrn2 = GetALKCasrn("{VOL}");
		string text = GetALKCasrn("{TITRATOR}");
		string aLKCasrnUnit = GetALKCasrnUnit("{ALK}");
		string text2 = e.Row["cas_rn"].ToString();
		// Runs only when the edited row is the volume or titrator result, not the computed
		// alkalinity row itself.
		if (string.CompareOrdinal(text2, aLKCasrn2) != 0 && string.CompareOrdinal(text2, text) != 0) {
			return;
		}
		DataRow dataRow = e.Row;
		checked {
			try {
				if (aLKCasrn2.Length > 0 && text.Length > 0 && aLKCasrn.Length > 0 && !dataRow.IsNull("cas_rn") && !dataRow.IsNull("result_value") && !dataRow.IsNull("sys_sample_code") && !dataRow.IsNull("sys_loc_code") && !dataRow.IsNull("result_date")) {
					// -1 marks "not found"; both inputs must be found and non-negative before
					// anything is written.
					double num = -1.0;
					double num2 = -1.0;
					DateTime curr_date = Conversions.ToDate(dataRow["result_date"]);
					string text3 = dataRow["sys_sample_code"].ToString().Trim();
					string text4 = dataRow["sys_loc_code"].ToString().Trim();
					string text5 = dataRow["fraction"].ToString().Trim();
					string text6 = Conversions.ToString(dataRow["sample_matrix_code"]);
					string text7 = Conversions.ToString(dataRow["remark"]);
					string text8 = dataRow["task_code"].ToString();
					string text9 = dataRow["analytic_method"].ToString();
					string resultValueAH = GetResultValueAH(text, text4, text3, text5, curr_date);
					double result;
					if (string.CompareOrdinal(resultValueAH, "") != 0 && double.TryParse(resultValueAH, out result)) {
						num = result;
					}
					string resultValueAH2 = GetResultValueAH(aLKCasrn2, text4, text3, text5, curr_date);
					double result2;
					if (string.CompareOrdinal(resultValueAH2, "") != 0 && double.TryParse(resultValueAH2, out result2)) {
						num2 = result2;
					}
					if (num >= 0.0 && num2 > 0.0) {
						// Alkalinity = 100 / sample volume * titrator reading, rounded to 3
						// places. Example: titrator 12.5 with volume 50 gives 100 / 50 * 12.5 =
						// 25.
						double num3 = global::System.Math.Round(100.0 / num2 * num, 3);
						UpdateResultValue(aLKCasrn, text4, text3, text5, curr_date, Conversions.ToString(num3), aLKCasrnUnit, text6, text7, text8, text9);
						UpdateFieldSampleValue("alkalinity_calc_value", text3, Conversions.ToString(num3), aLKCasrnUnit);
					}
				}
			} catch (Exception ex) {
				_Log.Error(ex.Message, ex);
			}
		}
	}

	private void EDGE_WL_Warning(DataColumnChangeEventArgs e) {
		DataRow row = e.Row;
		if (IsEdge) {
			List<string> list = new List<string>();
			string text = row["fld_qualifier"].ToString();
			// With an empty qualifier the list stays empty, so both errors are cleared.
			if (!string.IsNullOrEmpty(text)) {
				DataRow[] array = Efd.package.Tables["rt_lookup"].Select($"lookup_type='{fldQualifierWarning}' ");
				foreach (DataRow dataRow in array) {
					list.Add(dataRow["lookup_code"].ToString());
				}
			}
			// A qualifier on the warning list with a depth entered gets ConditionalMissingValue.
			// The same qualifier with no depth gets MissingValueWarning. Any other qualifier
			// clears both.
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
		row = null;
	}

	private void EDGE_Flow_Calc(DataColumnChangeEventArgs e) {
		checked {
			if (!IsEdge || IsLoading) {
				return;
			}
			string prev_date = string.Empty;
			string prev_value = string.Empty;
			// Each cas_rn and unit comes from remap data. An empty mapping disables the matching
			// step below.
			string cachedRemapInternal = GetCachedRemapInternal("cas_rn", "VOL_PURGE", "edge_alert_purge", ref Efd.package);
			string cachedRemapInternal2 = GetCachedRemapInternal("cas_rn", "FLOW_RATE", "edge_alert_purge", ref Efd.package);
			string text = Elasped_Time.ToString();
			string cachedRemapInternal3 = GetCachedRemapInternal("unit", "ELAPSED_TIME", "edge_alert_purge", ref Efd.package);
			string value = "mL/min";
			if (string.CompareOrdinal(e.Row["cas_rn"].ToString(), cachedRemapInternal) != 0) {
				return;
			}
			DataRow dataRow = e.Row;
			try {
				double num = 0.0;
				double num2 = 0.0;
				if (cachedRemapInternal2.Length > 0 && cachedRemapInternal.Length > 0 && !dataRow.IsNull("cas_rn") && !dataRow.IsNull("result_value") && !dataRow.IsNull("sys_sample_code") && !dataRow.IsNull("sys_loc_code") && !dataRow.IsNull("result_date")) {
					double num3 = 0.0;
					double num4 = 0.0;
					DateTime value2 = Conversions.ToDate(dataRow["result_date"]);
					DateTime startdate = Conversions.ToDate(dataRow["result_date"]);
					string text2 = dataRow["sys_sample_code"].ToString().Trim();
					string text3 = dataRow["sys_loc_code"].ToString().Trim();
					string text4 = dataRow["fraction"].ToString().Trim();
					string text5 = dataRow["sample_matrix_code"].ToString();
					string text6 = dataRow["remark"].ToString();
					string text7 = dataRow["task_code"].ToString();
					string text8 = dataRow["analytic_method"].ToString();
					string text9 = string.Empty;
					string text10 = string.Empty;
					double result = 0.0;
					DateTime result2 = Conversions.ToDate(dataRow["result_date"]);
					DateTime prevDate = default(DateTime);
					long overallSeconds = 0L;
					// Expects "volume|date". Index 0 is the total volume and index 1 is the latest
					// date. Fewer than two parts throws, and the catch below logs it.
					string[] array = GetMaxResultDateValue(cachedRemapInternal, text3, text2).ToString().Split('|');
					text9 = array[0];
					text10 = array[1];
					string actionlevelPurge = getPurgeActionlevel(text3, primaryorsecondary).ToString().Trim();
					string cachedActionLevel = GetCachedActionLevel(actionlevelPurge, cachedRemapInternal2, ref Efd.package);
					DataRow[] array2 = e.Row.Table.DataSet.Tables["WaterLevel_Purge"].Select($"sys_loc_code='{text3.Replace("'", "''")}' and sys_sample_code='{text2.Replace("'", "''")}'");
					string text11 = "mL";
					bool fromLiters = false;
					// Without a purge row or a vol_unit, the unit stays "mL/min" and startdate
					// stays the row's own date.
					if (array2.Length > 0 && !array2[0].IsNull("vol_unit")) {
						text11 = array2[0]["vol_unit"].ToString().Trim();
						switch (text11.ToLower()) {
							case "ml":
							case "ml.":
							case "milliliter":
								value = text11 + "/min";
								break;
							case "l":
							case "lit.":
							case "lit":
							case "liter":
								// Liters are reported as "mL/min" and scaled by 1000 below.
								// Gallon units keep their own name and are not scaled.
								value = "m" + text11 + "/min";
								fromLiters = true;
								break;
							case "g":
							case "gal.":
							case "gal":
							case "gallon":
							case "gallons":
								value = text11 + "/min";
								break;
						}
						prev_value = array2[0]["start_reading_date"].ToString();
						if (prev_value.Length > 0) {
							startdate = DateTime.Parse(prev_value);
						}
					}
					prev_date = GetprevResultDate(cachedRemapInternal, text3, text2, text4, value2, e.Row);
					if (prev_date.Length > 0) {
						prevDate = DateTime.Parse(prev_date);
					}
					string prevResultValueAH = GetprevResultValueAH(cachedRemapInternal, text3, text2, text4, value2, e.Row);
					string text12 = e.Row["result_value"].ToString();
					if (DateTime.TryParse(text10, out result2)) {
						overallSeconds = DateAndTime.DateDiff(DateInterval.Second, startdate, result2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
					}
					long num5;
					// The interval is measured from the previous reading. Without one, it runs
					// from start_reading_date, or from the row's own date, which gives 0 seconds
					// and skips the calculation.
					if (prev_date.Length > 0) {
						num5 = DateAndTime.DateDiff(DateInterval.Second, prevDate, value2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
					} else {
						num5 = DateAndTime.DateDiff(DateInterval.Second, startdate, value2, FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1);
					}
					if (string.CompareOrdinal(text12, "") != 0 && double.TryParse(text12, out double result3)) {
						num2 = result3;
					}
					if (string.CompareOrdinal(prevResultValueAH, "") != 0 && double.TryParse(prevResultValueAH, out double result4)) {
						num3 = result4;
					} else {
						num3 = 0.0;
					}
					if (!(num2 < 0.0) && num5 > 0) {
						// Rate per minute is (current cumulative volume - previous) / seconds *
						// 60. A volume in liters is also multiplied by 1000 and rounded to a
						// whole number. Example: 2.5 L now,
						// 1.0 L before, 300 s gives 1.5 * 1000 / 300 * 60 = 300 mL/min.
						num = ((!fromLiters) ? global::System.Math.Round((num2 - num3) / (double)num5 * 60.0, 3) : global::System.Math.Round((num2 - num3) * 1000.0 / (double)num5 * 60.0, 0));
						if (double.TryParse(text9, out result) && overallSeconds > 0) {
							// The overall rate is total volume over the seconds from
							// start_reading_date to the latest reading, using the same unit
							// scaling as the interval rate.
							num4 = ((!fromLiters) ? global::System.Math.Round(result / (double)overallSeconds * 60.0, 3) : global::System.Math.Round(result * 1000.0 / (double)overallSeconds * 60.0, 0));
						}
						DataRow[] array3 = e.Row.Table.DataSet.Tables["WaterLevel_Purge"].Select($"sys_loc_code='{text3.Replace("'", "''")}' and sys_sample_code='{text2.Replace("'", "''")}'");
						if (array3.Length > 0) {
							array3[0]["overall_flow_rate"] = num4.ToString();
							DataRow currentRow = array3[0];
							decimal result5;
							// A flag is set or cleared only when the action level parses as a
							// number. An unparseable level leaves any earlier flag in place.
							if (decimal.TryParse(cachedActionLevel, out result5)) {
								if (num4 > Convert.ToDouble(result5)) {
									AddError(currentRow, array3[0].Table.Columns["overall_flow_rate"], EddErrors.CustomUserError);
								} else {
									RemoveError(currentRow, array3[0].Table.Columns["overall_flow_rate"], EddErrors.CustomUserError);
								}
							}
						}
						UpdateResultValue(cachedRemapInternal2, text3, text2, text4, value2, Conversions.ToString(num), value, text5, text6, text7, text8);
						// The elapsed-time result is written only when both its cas_rn and its
						// unit are configured.
						if (text.Length > 0 & (cachedRemapInternal3.Length > 0)) {
							UpdateResultValue(text, text3, text2, text4, value2, Conversions.ToString(num5), cachedRemapInternal3, text5, text6, text7, text8);
						}
					}
				}
			} catch (Exception ex) {
				_Log.Error(ex.Message, ex);
			}
		}
	}

	private void EDGE_Drawdown_Calc(DataColumnChangeEventArgs e) {
		checked {
			DataRow dataRow = e.Row;
			string cachedRemapInternal = GetCachedRemapInternal("cas_rn", "DEPTH_TO_WATER", "DrawDownCalc", ref Efd.package);
			if (string.IsNullOrEmpty(cachedRemapInternal) || dataRow.IsNull("cas_rn")) {
				return;
			}
			string cachedRemapInternal2 = GetCachedRemapInternal("cas_rn", "DRAWDOWN", "DrawDownCalc", ref Efd.package);
			try {
				// Unlike the flow calculation, the cas_rn comparison here ignores case.
				if (!string.IsNullOrEmpty(cachedRemapInternal2) && !dataRow.IsNull("result_value") && !dataRow.IsNull("sys_sample_code") && !dataRow.IsNull("sys_loc_code") && !dataRow.IsNull("result_date") && string.CompareOrdinal(e.Row["cas_rn"].ToString().ToLower(), cachedRemapInternal.ToLower()) == 0) {
					string text2 = dataRow["sys_sample_code"].ToString().Trim();
					string text3 = dataRow["sys_loc_code"].ToString().Trim();
					string text4 = dataRow["fraction"].ToString().Trim();
					string text5 = dataRow["sample_matrix_code"].ToString();
					string text6 = dataRow["remark"].ToString();
					string text7 = dataRow["task_code"].ToString();
					string text8 = dataRow["analytic_method"].ToString();
					string value = dataRow["result_unit"].ToString();
					string format = MyDateformat + " HH:mm:ss";
					string filterExpression = $"sys_loc_code='{text3.Replace("'", "''")}' and sys_sample_code='{text2.Replace("'", "''")}' and fraction='{text4}' and cas_rn='{cachedRemapInternal}' ";
					DataRow[] array = Efd.Tables["FieldResults_v1"].Select(filterExpression);
					DataRow dataRow2 = EDPHelper.ReturnLatestRecord(array, "result_date", 1);
					if (dataRow2 != null) {
						string text9 = e.Row["result_value"].ToString();
						string text10 = dataRow2["result_value"].ToString();
						if (double.TryParse(text9, out double result) && double.TryParse(text10, out double result2)) {
							// Drawdown = current depth - depth from the record returned by
							// ReturnLatestRecord, rounded to 1 place. Example: 12.46 - 10.20 =
							// 2.26, which gives 2.3.
							double num = result - result2;
							num = global::System.Math.Round(num, 1);
							DateTime curr_date = Conversions.ToDate(dataRow["result_date"]);
							UpdateResultValue(cachedRemapInternal2, text3, text2, text4, curr_date, Conversions.ToString(num), value, text5, text6, text7, text8);
						}
					}
				}
			} catch (Exception ex) {
				_Log.Error(ex.Message, ex);
			}
			dataRow = null;
		}
	}

	private void EDGE_Drawdown_Calc(DataRow row) {
		if (IsEdge && !IsLoading) {
			GetCachedRemapInternal("cas_rn", "DEPTH_TO_WATER", "DrawDownCalc", ref Efd.package);
		}
	}

	private void UpdateFlowData(DataRow pureRow) {
		if (pureRow != null && !pureRow.IsNull("sys_sample_code")) {
			// Uses the earliest purge-volume row of the sample and raises the calculation through
			// synthetic event args with no column.
			string filterExpression = $"cas_rn = '{VOL_PURGE}' and sys_sample_code = '{pureRow["sys_sample_code"].ToString()}'";
			DataRow[] array = FieldResults_v1.Select(filterExpression, "result_date");
			if (array.Length > 0) {
				// EDGE_Flow_Calc returns early while loading or outside EDGE mode, so this call
				// does nothing then.
				EDGE_Flow_Calc(new DataColumnChangeEventArgs(array[0], null, null));
			}
		}
	}

	private string getAlertPurgevalue(string sys_loc_code) {
		string result = string.Empty;
		DataRow[] array = Efd.Tables["Location_v1"].Select($"sys_loc_code='{sys_loc_code.Replace("'", "''")}'");
		if (array.Length > 0) {
			result = array[0]["alert_purge_criteria"].ToString();
		}
		return result;
	}
}
