/*
 * Validates and fills in values on EDD data rows as columns change. The work covers the LNAPL
 * group lookup, product thickness, barometric correction of depth to water, a threshold check that
 * marks logger datum qualifiers, action-level limits, sample-code numbering and copying well
 * attributes from reference tables. Most handlers take a DataColumnChangeEventArgs and read or
 * write e.Row in place, and most are gated on IsEdge, with several also skipping while IsLoading.
 * Findings go through paired AddError/RemoveError calls, so a later call with the opposite outcome
 * clears a mark set earlier. Lookups use DataTable.Select filters on Efd tables, Live_Logger_Ref,
 * EDGE_Historical and Location_v1, with single quotes doubled inside the literals.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using SyreRa.EDP;
using log4net;

public partial class EDGE_Handler : EddCustomHandler
{
	/// <summary>
	/// Runs only when lnapl_cas_rn is still null and rt_group exists. It takes the rt_group rows
	/// whose group_type is lnaplGroupCode and stores the group_code of the first one with an
	/// rt_group_member row for this sys_loc_code. A null sys_loc_code or no matching group leaves
	/// the column null.
	/// </summary>
	private void RetrieveLNAPLCasRn(DataColumnChangeEventArgs e)
	{
		if (e.Row.IsNull("lnapl_cas_rn") && Efd.package.Tables.Contains("rt_group"))
		{
			DataRow[] array = Efd.package.Tables["rt_group"].Select($"group_type = '{lnaplGroupCode}'");
			string strMemberCode = null;
			if (!e.Row["sys_loc_code"].Equals(DBNull.Value))
			{
				strMemberCode = Conversions.ToString(e.Row["sys_loc_code"]);
			}
			if (strMemberCode != null)
			{
				DataRow[] array2 = array;
				// The break keeps the first matching group in Select order, so a location that
				// belongs to two LNAPL groups gets only the earlier one.
				foreach (DataRow dataRow in array2)
				{
					string strGroupCode = Conversions.ToString(dataRow["group_code"]);
					// Quotes are doubled so a code such as O'Neil stays a valid filter literal
					// instead of ending the string early.
					if (Efd.package.Tables["rt_group_member"].Select($"group_code = '{strGroupCode.Replace("'", "''")}' and member_code = '{strMemberCode.Replace("'", "''")}'").Count() > 0)
					{
						e.Row["lnapl_cas_rn"] = strGroupCode;
						break;
					}
				}
			}
		}
	}

	/// <summary>
	/// CalculateDifferences gets the LNAPL text first and the water-level text second. A positive
	/// result is written as text. Zero or negative blanks the thickness and marks both source
	/// columns ERR_GROUND_WATER_BEL_PROD. A failed calculation just blanks the thickness.
	/// </summary>
	public void GetLnaplThickness(DataRow dr, string waterLevelColumn, string lnaplColumn, string thicknessColumn)
	{
		if (IsLoading || !IsEdge)
		{
			return;
		}
		decimal resultValue = default(decimal);
		if (CalculateDifferences(dr[lnaplColumn].ToString(), dr[waterLevelColumn].ToString(), ref resultValue))
		{
			// The early return keeps the marks just added; falling through would clear them again
			// below.
			if (decimal.Compare(resultValue, decimal.Zero) <= 0)
			{
				dr[thicknessColumn] = string.Empty;
				AddError(dr, dr.Table.Columns[lnaplColumn], EddErrors.ERR_GROUND_WATER_BEL_PROD);
				AddError(dr, dr.Table.Columns[waterLevelColumn], EddErrors.ERR_GROUND_WATER_BEL_PROD);
				return;
			}
			dr[thicknessColumn] = resultValue.ToString();
		}
		else
		{
			dr[thicknessColumn] = string.Empty;
		}
		// Reached after a positive result or a failed calculation, so a mark left by an earlier
		// non-positive result on this row is cleared.
		RemoveError(dr, dr.Table.Columns[lnaplColumn], EddErrors.ERR_GROUND_WATER_BEL_PROD);
		RemoveError(dr, dr.Table.Columns[waterLevelColumn], EddErrors.ERR_GROUND_WATER_BEL_PROD);
	}

	/// <summary>
	/// Checks e.ProposedValue, the incoming value, rather than the stored cell. A value that parses
	/// as a decimal and is zero or below marks the column ERR_GROUND_WATER; an empty, non-numeric
	/// or positive value clears the mark.
	/// </summary>
	private void LnaplERR(DataColumnChangeEventArgs e)
	{
		if (IsLoading || !IsEdge)
		{
			return;
		}
		decimal depth;
		if (!string.IsNullOrEmpty(e.ProposedValue.ToString()) && decimal.TryParse(Conversions.ToString(e.ProposedValue), out depth) && decimal.Compare(depth, decimal.Zero) <= 0)
		{
			AddError(e.Row, e.Column, EddErrors.ERR_GROUND_WATER);
		}
		else
		{
			RemoveError(e.Row, e.Column, EddErrors.ERR_GROUND_WATER);
		}
	}

	/// <summary>
	/// Computes corrected_dtw = dtw_realtime − calibration pressure × k + current pressure × k,
	/// rounded to 3 decimals. Here k depends on depth_unit. It needs bp_current, depth_unit,
	/// dtw_realtime and bp_time_of_calibration all present and numeric; otherwise it returns
	/// without touching corrected_dtw.
	/// </summary>
	private void Calc_CorrectedDtW(DataColumnChangeEventArgs e)
	{
		if (IsLoading || !IsEdge)
		{
			return;
		}
		double barometricReading = 0.0;
		double dtw = 0.0;
		double pressureReading = 0.0;
		string barUnitSrc = "PSI";
		string barUnitSrc2 = "PSI";
		string barUnitDest = "PSI";
		if (e.Row.IsNull("bp_current") || e.Row.IsNull("depth_unit") || e.Row.IsNull("dtw_realtime") || e.Row.IsNull("bp_time_of_calibration"))
		{
			return;
		}
		string barCurrentFromRow = Conversions.ToString(e.Row["bp_current"]);
		// The seed value is overwritten by TryParse, and a failed parse returns before the
		// converted value is used.
		decimal numericFromRow = new decimal(barometricReading);
		bool num = decimal.TryParse(barCurrentFromRow, out numericFromRow);
		barometricReading = Convert.ToDouble(numericFromRow);
		if (!num)
		{
			return;
		}
		string dtwRealFromRow = Conversions.ToString(e.Row["dtw_realtime"]);
		numericFromRow = new decimal(dtw);
		bool num2 = decimal.TryParse(dtwRealFromRow, out numericFromRow);
		dtw = Convert.ToDouble(numericFromRow);
		if (!num2)
		{
			return;
		}
		string pressureTimeFromRow = Conversions.ToString(e.Row["bp_time_of_calibration"]);
		numericFromRow = new decimal(pressureReading);
		bool num3 = decimal.TryParse(pressureTimeFromRow, out numericFromRow);
		pressureReading = Convert.ToDouble(numericFromRow);
		if (!num3)
		{
			return;
		}
		// The calibration reading's unit comes from this location's TROLL_BP entry and the current
		// reading's unit from the first WS_BAROP entry. Both default to PSI, and barUnitSrc2 stays
		// PSI as the second argument of both factor lookups.
		DataRow[] array = Live_Logger_Ref.Select($"sys_loc_code='{e.Row["sys_loc_code"].ToString().Replace("'", "''")}' and value_parameter = 'TROLL_BP'");
		if (array.Length != 0)
		{
			barUnitSrc = Conversions.ToString(array[0]["unit1"]);
		}
		array = Live_Logger_Ref.Select($"value_parameter = 'WS_BAROP'");
		if (array.Length != 0)
		{
			barUnitDest = Conversions.ToString(array[0]["unit1"]);
		}
		// When GetConversionFactor returns no factor for a pair, the reading is left unscaled.
		double? barometricMultiplier = GetConversionFactor(barUnitSrc, barUnitSrc2);
		if (barometricMultiplier.HasValue)
		{
			pressureReading *= barometricMultiplier.Value;
		}
		barometricMultiplier = GetConversionFactor(barUnitDest, barUnitSrc2);
		if (barometricMultiplier.HasValue)
		{
			barometricReading *= barometricMultiplier.Value;
		}
		// depth_unit is lower-cased, so "FT" and "Ft." match. Example in feet with no factors: dtw
		// 10, calibration 14.7, current 14.5 gives 10 − 33.957 + 33.495 = 9.538. Any unit not
		// listed returns and leaves corrected_dtw as it was.
		switch (Conversions.ToString(e.Row["depth_unit"]).ToLower())
		{
		case "ft":
		case "feet":
		case "ft.":
			pressureReading *= 2.31;
			barometricReading *= 2.31;
			e.Row["corrected_dtw"] = Math.Round(dtw - pressureReading + barometricReading, 3);
			return;
		case "m":
		case "meter":
		case "m.":
			break;
		default:
			return;
		}
		// Reached only through the break for the meter spellings; the same formula is used with
		// the meter multiplier.
		pressureReading *= 0.7032496149020;
		barometricReading *= 0.7032496149020;
		e.Row["corrected_dtw"] = Math.Round(dtw - pressureReading + barometricReading, 3);
	}

	/// <summary>
	/// Acts only on changes to water_level_depth or corrected_dtw. The threshold comes from
	/// WS_BAROP value3 and the flag codes from FLAG_SERIES value1, split on '|'. When the absolute
	/// difference exceeds the threshold, each code found as a value in the location's logger header
	/// row sets the matching datum_qualifier_N to WARN.
	/// </summary>
	public void FindDifference(DataColumnChangeEventArgs e)
	{
		if (!e.Column.ColumnName.ToLower().Equals("water_level_depth") && !e.Column.ColumnName.ToLower().Equals("corrected_dtw"))
		{
			return;
		}
		decimal waterLevelDepth = default(decimal);
		decimal correctedDTW = default(decimal);
		decimal threshhold = default(decimal);
		string barometricPressureThreshold = string.Empty;
		if (Live_Logger_Ref == null)
		{
			return;
		}
		DataRow[] array = Live_Logger_Ref.Select($"value_parameter = 'WS_BAROP'");
		if (array.Length != 0)
		{
			barometricPressureThreshold = array[0]["value3"].ToString();
		}
		List<string> differenceFlagCodes = new List<string>();
		DataRow[] array2 = Live_Logger_Ref.Select($"value_parameter = 'FLAG_SERIES'");
		// Without a FLAG_SERIES entry there is nothing to mark or clear, so existing marks stay as
		// they are.
		if (array2.Length == 0)
		{
			return;
		}
		if (array2[0]["value1"].ToString().Contains("|"))
		{
			string[] array3 = array2[0]["value1"].ToString().Split(new char[1] { '|' });
			for (int j = 0; j < array3.Length; j = checked(j + 1))
			{
				string code = array3[j];
				differenceFlagCodes.Add(code);
			}
		}
		else
		{
			differenceFlagCodes.Add(array2[0]["value1"].ToString());
		}
		// Any missing or non-numeric input returns before either branch, so marks from an earlier
		// evaluation are neither added nor cleared.
		if (!decimal.TryParse(e.Row["corrected_dtw"].ToString(), out correctedDTW) || string.IsNullOrEmpty(e.Row["water_level_depth"].ToString()) || !decimal.TryParse(Conversions.ToString(e.Row["water_level_depth"]), out waterLevelDepth) || string.IsNullOrEmpty(barometricPressureThreshold) || string.IsNullOrEmpty(e.Row["logger_id"].ToString()) || string.IsNullOrEmpty(e.Row["sys_loc_code"].ToString()) || !decimal.TryParse(barometricPressureThreshold, out threshhold))
		{
			return;
		}
		// Example: water_level_depth 12.40 and corrected_dtw 12.10 give 0.30. With a threshold of
		// 0.25 this takes the warning branch; at exactly 0.25 it clears, because the comparison is
		// strictly greater.
		decimal diff = Math.Abs(decimal.Subtract(waterLevelDepth, correctedDTW));
		string rowFilter2 = $"sys_loc_code='{e.Row["sys_loc_code"].ToString().Replace("'", "''")}'";
		// The header is found through the first Live_Logger_Data row for the location. No such row
		// means neither branch runs.
		DataRow[] array4 = Efd.Tables["Live_Logger_Data"].Select(rowFilter2);
		string headerID = string.Empty;
		if (array4.Length != 0)
		{
			headerID = array4[0]["header_id"].ToString();
			string rowFilter = $"header_id='{headerID}'";
			DataRow[] array5 = Efd.Tables["Live_Logger_Data_Header"].Select(rowFilter);
			string datumQualifierString = string.Empty;
			int datumQualifierNum = 0;
			// A header lookup with no rows also falls to the clearing branch, which then clears
			// only the corrected_dtw mark.
			if (decimal.Compare(diff, threshhold) > 0 && array5.Length != 0)
			{
				foreach (string differenceFlagCode in differenceFlagCodes)
				{
					// Searches the header row's values, not its column names, for the flag code,
					// ignoring case. The first matching column wins.
					int columnCount = Enumerable.Count(array5[0].ItemArray);
					for (int i = 0; i < columnCount; i = checked(i + 1))
					{
						if (array5[0].ItemArray[i].ToString().ToUpper().Equals(differenceFlagCode.ToUpper()))
						{
							// The first run of digits in the matching column's name picks the
							// qualifier column. For example, a code found in a column named flag_3
							// leads to datum_qualifier_3.
							datumQualifierNum = Conversions.ToInteger(Regex.Match(array5[0].Table.Columns[i].ColumnName, "\\d+").ToString());
							datumQualifierString = "datum_qualifier_" + datumQualifierNum.ToString();
							break;
						}
					}
					// The qualifier is written only if that column exists in the header table. The
					// corrected_dtw mark is added once for each code that resolves to a column.
					if (!string.IsNullOrEmpty(datumQualifierString) && datumQualifierString.Contains("datum_qualifier") && array5[0].Table.Columns.Contains(datumQualifierString))
					{
						array5[0][datumQualifierString] = "WARN";
						AddError(array5[0], array5[0].Table.Columns[datumQualifierString], EddErrors.ERR_ATTENTION);
						AddError(e.Row, e.Row.Table.Columns["corrected_dtw"], EddErrors.ERR_ATTENTION);
					}
				}
			}
			else
			{
				// Clearing mirrors the warning path: the same column search for each code, then
				// the mark is removed and the qualifier emptied.
				RemoveError(e.Row, e.Row.Table.Columns["corrected_dtw"], EddErrors.ERR_ATTENTION);
				if (array5.Length != 0)
				{
					foreach (string differenceFlagCode2 in differenceFlagCodes)
					{
						int columnCount2 = Enumerable.Count(array5[0].ItemArray);
						for (int i2 = 0; i2 < columnCount2; i2 = checked(i2 + 1))
						{
							if (array5[0].ItemArray[i2].ToString().ToUpper().Equals(differenceFlagCode2.ToUpper()))
							{
								datumQualifierNum = Conversions.ToInteger(Regex.Match(array5[0].Table.Columns[i2].ColumnName, "\\d+").ToString());
								datumQualifierString = "datum_qualifier_" + datumQualifierNum.ToString();
								break;
							}
						}
						if (!string.IsNullOrEmpty(datumQualifierString) && datumQualifierString.Contains("datum_qualifier") && array5[0].Table.Columns.Contains(datumQualifierString))
						{
							RemoveError(array5[0], array5[0].Table.Columns[datumQualifierString], EddErrors.ERR_ATTENTION);
							array5[0][datumQualifierString] = string.Empty;
						}
					}
				}
			}
		}
	}

	/// <summary>
	/// Matches rt_mth_anl_group_member rows on the row's remark (as the method analyte group code)
	/// and its cas_rn. Each matching row sets or clears ERR_RESULT_VALUE, so the last match
	/// decides, and no match leaves the mark unchanged. Any exception is logged and the mark
	/// cleared.
	/// </summary>
	private void EDGE_ERR00(DataColumnChangeEventArgs e)
	{
		DataRow dataRow = e.Row;
		try
		{
			if (!dataRow.IsNull("cas_rn") && !dataRow.IsNull("remark"))
			{
				string method_analyte = dataRow["remark"].ToString();
				string cas_rn = dataRow["cas_rn"].ToString();
				string criteria = $"method_analyte_group_code='{method_analyte.Replace("'", "''")}' and cas_rn='{cas_rn.Replace("'", "''")}'";
				DataRow[] drArray = Efd.package.Tables["rt_mth_anl_group_member"].Select(criteria);
				int k = 0;
				while (k < drArray.Length)
				{
					DataRow dr = drArray[k];
					if (!string.IsNullOrEmpty(dr["remark"].ToString()))
					{
						// A member remark containing EDGE_TEXT allows a non-numeric result_value.
						if (dr["remark"].ToString().Trim().Contains("EDGE_TEXT"))
						{
							RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_RESULT_VALUE);
						}
						else
						{
							double value;
							// A member with any other remark requires a numeric result; an empty
							// result_value fails TryParse here and is marked.
							if (!double.TryParse(dataRow["result_value"].ToString(), out value))
							{
								AddError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_RESULT_VALUE);
							}
							else
							{
								RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_RESULT_VALUE);
							}
						}
					}
					else if (!string.IsNullOrEmpty(dataRow["result_value"].ToString()) && !double.TryParse(dataRow["result_value"].ToString(), out double _))
					{
						AddError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_RESULT_VALUE);
					}
					else
					{
						RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_RESULT_VALUE);
					}
					checked
					{
						k++;
					}
				}
			}
		}
		catch (Exception ex)
		{
			_Log.Error(ex.Message, ex);
			RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_RESULT_VALUE);
		}
	}

	/// <summary>
	/// Checks result_value against warning limits for each action level. The level must have no
	/// Location or one equal to sys_loc_code, ignoring case. Missing tables, no levels, or a
	/// missing or non-numeric input clears ERR_ATTENTION and stops. Within-range results, an empty
	/// level code and a missing unit conversion clear and return at once. Otherwise each level
	/// leaves its outcome and the last one processed stands.
	/// </summary>
	private void EDGE_ERR01(DataColumnChangeEventArgs e)
	{
		if (!IsEdge)
		{
			return;
		}
		DataRow dataRow = e.Row;
		try
		{
			if (!Efd.package.Tables.Contains("dt_action_level_parameter") || !Efd.package.Tables.Contains("rt_unit_conversion_factor") || Efd.package.Tables["dt_action_level_parameter"].Rows.Count == 0 || actionLevelsList.Count == 0 || dataRow.IsNull("cas_rn") || dataRow.IsNull("result_value") || dataRow.IsNull("result_unit") || (schemaActionLevelMatrixCheck && dataRow.IsNull("sample_matrix_code")) || !double.TryParse(dataRow["result_value"].ToString(), out double outCon))
			{
				RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
				return;
			}
			string locationString = dataRow["sys_loc_code"].ToString().Trim();
			foreach (ActionLevel level in actionLevelsList)
			{
				if (!string.IsNullOrEmpty(level.Location) && string.Compare(level.Location, locationString, true) != 0)
				{
					continue;
				}
				if (Operators.CompareString(level.Code, string.Empty, TextCompare: false) == 0)
				{
					RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
					return;
				}
				string cas = dataRow["cas_rn"].ToString().Trim();
				string unit = dataRow["result_unit"].ToString().Trim();
				outCon = double.Parse(dataRow["result_value"].ToString());
				if (analytic_method.Length > 0)
				{
					analytic_method.Replace("'", "''");
				}
				StringBuilder criteriaBuilder = new StringBuilder();
				// The filter keeps only parameter rows with at least one limit and a non-empty
				// unit. The first match is used.
				criteriaBuilder.Append($"param_code='{cas.Replace("'", "''")}' and action_level_code='{level.Code.Replace("'", "''")}' and (warning_level is not null or warning_level_min is not null) and unit is not null and LEN(unit) > 0 ");
				if (schemaActionLevelMatrixCheck)
				{
					// With the matrix check on, sample_matrix_code is required by the guard above
					// and narrows the match.
					criteriaBuilder.Append($"and matrix='{dataRow["sample_matrix_code"].ToString()}'");
				}
				DataRow[] matrix_dr = Efd.package.Tables["dt_action_level_parameter"].Select(criteriaBuilder.ToString());
				if (matrix_dr.Length != 0)
				{
					DataRow dr = matrix_dr[0];
					// When the result unit differs from the limit unit, the result is
					// multiplied by this level's conversion factor. For example, 500 with
					// factor 0.001 becomes 0.5, which is then compared with a range such as 1
					// to 10. No factor clears the flag.
					if (Operators.CompareString(unit.ToLower(), dr["unit"].ToString().ToLower(), TextCompare: false) != 0)
					{
						string conversionFilter = $"reported_unit='{unit.Replace("'", "''")}' and target_unit='{dr["unit"].ToString().Replace("'", "''")}'";
						DataRow[] conversion = Efd.package.Tables["rt_unit_conversion_factor"].Select(conversionFilter);
						if (conversion.Length == 0)
						{
							RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
							return;
						}
						double conversionFactor = double.Parse(conversion[0]["conversion_factor"].ToString());
						outCon *= conversionFactor;
					}
					// Both limits are inclusive. Example: limits 1 to 10 with value 0.5 is
					// outside, so execution falls through to AddError, while 10 itself clears.
					if (!dr.IsNull("warning_level") && !dr.IsNull("warning_level_min"))
					{
						double warningLevel = double.Parse(dr["warning_level"].ToString());
						double warningLevelMin = double.Parse(dr["warning_level_min"].ToString());
						if (outCon <= warningLevel && outCon >= warningLevelMin)
						{
							RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
							return;
						}
					}
					else if (!dr.IsNull("warning_level"))
					{
						double warningLevel2 = double.Parse(dr["warning_level"].ToString());
						if (outCon <= warningLevel2)
						{
							RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
							return;
						}
					}
					else if (!dr.IsNull("warning_level_min"))
					{
						double warningLevelMin2 = double.Parse(dr["warning_level_min"].ToString());
						if (outCon >= warningLevelMin2)
						{
							RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
							return;
						}
					}
					else
					{
						RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
						return;
					}
					// A marked level does not return, so a later applicable level can still clear
					// the mark.
					AddError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
				}
				else
				{
					// No parameter row for this level clears the mark and moves to the next level.
					RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
				}
			}
		}
		catch (Exception ex)
		{
			_Log.Error(ex.Message, ex);
			RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_ATTENTION);
		}
	}

	/// <summary>
	/// Builds sys_sample_code as sys_loc_code + "-e" + index, adding "(start-endunit)" for the soil
	/// matrix SO. It skips comment rows, non-EDGE rows, rows without location or matrix, and SO
	/// rows lacking start_depth, end_depth or depth_unit.
	/// </summary>
	private void EDGE_ERR02(DataColumnChangeEventArgs e)
	{
		// Returns only when loading and EDGE are both set; non-EDGE rows are stopped by the next
		// check instead.
		if (IsLoading && IsEdge)
		{
			return;
		}
		DataRow dr = e.Row;
		if (Efd.IsCommentRow(e.Row) || !IsEdge || dr.IsNull("sys_loc_code") || dr.IsNull("sample_matrix_code"))
		{
			return;
		}
		if (Operators.CompareString(dr["sample_matrix_code"].ToString().ToUpper(), "SO", TextCompare: false) == 0 && (dr.IsNull("start_depth") || dr.IsNull("end_depth") || dr.IsNull("depth_unit")))
		{
			return;
		}
		string taskCode = dr["task_code"].ToString();
		string EDDVersion;
		// The version is the text between the first { and the first }, so "GW{3}" gives "3".
		// Because the test is > 0, a brace at position 0 is not used and "{3}" falls back to "1".
		if (taskCode.IndexOf("{") > 0 && taskCode.IndexOf("}") > 0)
		{
			EDDVersion = checked(taskCode.Substring(taskCode.IndexOf("{") + 1, taskCode.IndexOf("}") - taskCode.IndexOf("{") - 1));
		}
		else
		{
			EDDVersion = "1";
		}
		string parentSysSamCode = dr["sys_loc_code"].ToString();
		// Finds rows in the same table at the same location whose code starts with the location
		// plus "-e" (% is the LIKE wildcard). For example, "MW-1-e2" or "MW-1-e1(0-5ft)".
		DataRow[] existingSamples = dr.Table.Select($"sys_sample_code like '{parentSysSamCode.Replace("'", "''")}-e%' and sys_loc_code='{parentSysSamCode.Replace("'", "''")}'");
		if (existingSamples.Length != 0)
		{
			int prefixLength = checked(parentSysSamCode.Length + "-e".Length);
			int maxSOIndex = 0;
			int maxSO2 = 0;
			DataRow[] array = existingSamples;
			// Skips the current row and tracks the highest index. For SO rows the digits before
			// "(" are used, so "MW-1-e2(0-5ft)" gives 2; for other rows the whole suffix must be
			// numeric.
			for (int i = 0; i < array.Length; i = checked(i + 1))
			{
				DataRow row = array[i];
				if (!row.Equals(e.Row))
				{
					if (Operators.CompareString(row["sample_matrix_code"].ToString().ToUpper(), "SO", TextCompare: false) == 0)
					{
						taskCode = row["sys_sample_code"].ToString();
						if (int.TryParse(taskCode.Substring(prefixLength).Split('(')[0], out var newIndex) && newIndex > maxSOIndex)
						{
							maxSOIndex = newIndex;
						}
					}
					else
					{
						taskCode = row["sys_sample_code"].ToString();
						if (int.TryParse(taskCode.Substring(prefixLength), out int newIndex2) && newIndex2 > maxSO2)
						{
							maxSO2 = newIndex2;
						}
					}
				}
			}
			if (Operators.CompareString(dr["sample_matrix_code"].ToString().ToUpper(), "SO", TextCompare: false) == 0)
			{
				// For example, with highest soil index 2 and depths 5 to 10 ft, the code becomes
				// "MW-1-e3(5-10ft)".
				dr["sys_sample_code"] = $"{parentSysSamCode}-e{checked(maxSOIndex + 1)}({dr["start_depth"]}-{dr["end_depth"]}{dr["depth_unit"]})";
			}
			else if ((int.TryParse(EDDVersion, out var vers) && iGW == 0) & (vers > maxSO2))
			{
				dr["sys_sample_code"] = $"{parentSysSamCode}-e{vers}";
				iGW = checked(iGW + 1);
			}
			else
			{
				dr["sys_sample_code"] = $"{parentSysSamCode}-e{checked(maxSO2 + 1)}";
			}
		}
		else if (Operators.CompareString(dr["sample_matrix_code"].ToString().ToUpper(), "SO", TextCompare: false) == 0)
		{
			dr["sys_sample_code"] = $"{parentSysSamCode}-e1({dr["start_depth"]}-{dr["end_depth"]}{dr["depth_unit"]})";
		}
		else if (int.TryParse(EDDVersion, out int version))
		{
			dr["sys_sample_code"] = $"{parentSysSamCode}-e{version}";
		}
		else
		{
			dr["sys_sample_code"] = $"{parentSysSamCode}-e1";
		}
	}

	/// <summary>
	/// On EDGE rows it always clears ERR_QUALIFIER on result_value, then decides ERR_QUAL. The mark
	/// is cleared when cas_rn is missing or result_value is present. It is also cleared for a blank
	/// result that has a quantitation_limit, qualifier "&lt;" or "&gt;" and detect_flag N. Example:
	/// a blank result with qualifier "=" gets ERR_QUAL.
	/// </summary>
	private void EDGE_ERR05(DataColumnChangeEventArgs e)
	{
		DataRow dr = e.Row;
		if (IsEdge)
		{
			RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_QUALIFIER);
			if (dr.IsNull("cas_rn") || !dr.IsNull("result_value") || (dr.IsNull("result_value") && !dr.IsNull("quantitation_limit") && Operators.CompareString(dr["qualifier"].ToString().ToUpper(), "<", TextCompare: false) == 0 && Operators.CompareString(dr["detect_flag"].ToString().ToUpper(), "N", TextCompare: false) == 0))
			{
				RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_QUAL);
			}
			else if (dr.IsNull("cas_rn") || !dr.IsNull("result_value") || (dr.IsNull("result_value") && !dr.IsNull("quantitation_limit") && Operators.CompareString(dr["qualifier"].ToString().ToUpper(), ">", TextCompare: false) == 0 && Operators.CompareString(dr["detect_flag"].ToString().ToUpper(), "N", TextCompare: false) == 0))
			{
				RemoveError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_QUAL);
			}
			else
			{
				AddError(e.Row, e.Row.Table.Columns["result_value"], EddErrors.ERR_QUAL);
			}
		}
	}

	/// <summary>
	/// Fills a blank measured_depth_of_well from the first MEASURED_DEPTH entry for the location in
	/// EDGE_Historical, only when populate_measured_depth_of_well is set. depth_unit is copied only
	/// if it is blank, so a unit the user entered is kept.
	/// </summary>
	private void EDGE_GetWellDepth(DataColumnChangeEventArgs e)
	{
		try
		{
			DataRow dataRow = e.Row;
			if (IsEdge && populate_measured_depth_of_well && dataRow.IsNull("measured_depth_of_well"))
			{
				DataRow[] array = EDGE_Historical.Select($"value_parameter='MEASURED_DEPTH' and sys_loc_code='{dataRow["sys_loc_code"].ToString().Replace("'", "''")}'");
				if (array.Length != 0)
				{
					dataRow["measured_depth_of_well"] = array[0]["value"];
					if (!(dataRow["depth_unit"].ToString().Length > 0))
					{
						dataRow["depth_unit"] = array[0]["unit"];
					}
				}
			}
		}
		catch (Exception ex)
		{
			_Log.Error(ex.Message, ex);
		}
	}

	/// <summary>
	/// Copies total_depth (only when populate_measured_depth_of_well is set) and
	/// depth_to_top_of_screen from the location's first Location_v1 row into the read-only columns.
	/// A blank source value leaves the target unchanged.
	/// </summary>
	private void EDGE_GetWell_Info(DataColumnChangeEventArgs e)
	{
		try
		{
			DataRow dataRow = e.Row;
			if (IsEdge)
			{
				DataRow[] array = Location_v1.Select($"sys_loc_code='{dataRow["sys_loc_code"].ToString().Replace("'", "''")}'");
				if (array.Length != 0)
				{
					if (!string.IsNullOrEmpty(array[0]["total_depth"].ToString()) && populate_measured_depth_of_well)
					{
						dataRow["total_depth_readonly"] = array[0]["total_depth"];
					}
					if (!string.IsNullOrEmpty(array[0]["depth_to_top_of_screen"].ToString()))
					{
						dataRow["top_of_screen_readyonly"] = array[0]["depth_to_top_of_screen"];
					}
				}
			}
		}
		catch (Exception ex)
		{
			_Log.Error(ex.Message, ex);
		}
	}

	/// <summary>
	/// Fills a blank well_diameter from the location's inner_diameter entry in EDGE_Historical.
	/// diameter_unit is overwritten at the same time, so the unit always matches the copied value.
	/// </summary>
	private void EDGE_ERR13(DataColumnChangeEventArgs e)
	{
		try
		{
			DataRow dataRow = e.Row;
			string loc_str = dataRow["sys_loc_code"].ToString();
			if (IsEdge && dataRow.IsNull("well_diameter"))
			{
				DataRow[] array = EDGE_Historical.Select($"value_parameter='inner_diameter' and sys_loc_code='{loc_str.Replace("'", "''")}'");
				if (array.Length != 0)
				{
					dataRow["well_diameter"] = array[0]["value"];
					dataRow["diameter_unit"] = array[0]["unit"];
				}
			}
		}
		catch (Exception ex)
		{
			_Log.Error(ex.Message, ex);
		}
	}

	/// <summary>
	/// A PROTECTIVE_COVER segment gets end_depth "0". The comparison is case-sensitive.
	/// </summary>
	private void EDGE_ERR010(DataColumnChangeEventArgs e)
	{
		DataRow dr = e.Row;
		if (Efd.IsCommentRow(e.Row) || !IsEdge || dr.IsNull("sys_loc_code") || dr.IsNull("segment_type"))
		{
			return;
		}
		if (Operators.CompareString(dr["segment_type"].ToString(), segment_PROTECTIVE_COVER, TextCompare: false) == 0)
		{
			dr["end_depth"] = "0";
		}
	}

	/// <summary>
	/// For other segment rows at the same location, sets outer_diameter to a numeric inner_diameter
	/// plus 0.05, so 2 becomes 2.05. The current row is not changed. Only '*_CAP' uses a wildcard
	/// (any type ending in _CAP); the other three types must match exactly.
	/// </summary>
	private void EDGE_ERR11(DataColumnChangeEventArgs e)
	{
		DataRow dr = e.Row;
		if (!Efd.IsCommentRow(e.Row) && IsEdge && !dr.IsNull("sys_loc_code") && !dr.IsNull("segment_type"))
		{
			string parent_sys_loc_code = dr["sys_loc_code"].ToString();
			string filter = $"(segment_type like '*_CAP' or segment_type like 'SOLID_WELL_RISER' or segment_type like 'PROTECTIVE_COVER' or segment_type like 'SCREEN')  and sys_loc_code='{parent_sys_loc_code.Replace("'", "''")}'";
			DataRow[] array = dr.Table.Select(filter);
			for (int i = 0; i < array.Length; i = checked(i + 1))
			{
				DataRow row = array[i];
				if (!row.Equals(e.Row) && row["inner_diameter"] != DBNull.Value && double.TryParse(Conversions.ToString(row["inner_diameter"]), out var parsed_diameter))
				{
					row["outer_diameter"] = parsed_diameter + 0.05;
				}
			}
		}
	}
}
