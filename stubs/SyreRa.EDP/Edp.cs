// Stand-in for the data-processing engine SyreRa.EDP that loads a format and hosts its handler:
// only the members the format handler calls on its host.
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace SyreRa.EDP
{
    public enum EddErrors
    {
        ERR_ATTENTION, ERR_GROUND_WATER, ERR_GROUND_WATER_BEL_PROD, ERR_QUAL, ERR_QUALIFIER, ERR_RESULT_VALUE,
        MissingValueWarning, ConditionalMissingValue, CustomUserError, PhOutsideRange
    }

    public class EddTable : DataTable
    {
    }

    /// <summary>The format's tables; package holds its reference data.</summary>
    public class EddFormatDefinition : DataSet
    {
        public DataSet package = new DataSet();
        public string Filename;

        /// <summary>Reads the format's table schema into EddTables.</summary>
        public void Load(string schemaFile)
        {
            Filename = schemaFile;
            var schema = new DataSet();
            schema.ReadXmlSchema(schemaFile);
            foreach (DataTable table in schema.Tables)
            {
                var eddTable = new EddTable { TableName = table.TableName };
                eddTable.Merge(table, false, MissingSchemaAction.Add);
                Tables.Add(eddTable);
            }
        }

        /// <summary>A row whose first cell starts with '#' is a comment.</summary>
        public bool IsCommentRow(DataRow row)
        {
            return row[0].ToString().StartsWith("#");
        }
    }

    public abstract class EddCustomHandler
    {
        public EddFormatDefinition Efd;
        public bool IsLoading;
        public bool IsEdge;

        /// <summary>Called by the host once the format and its data are loaded.</summary>
        public abstract void AddDataHandlers();

        public void AddError(DataRow row, DataColumn column, EddErrors code)
        {
            var codes = GetErrors(row, column);
            if (!codes.Contains(code.ToString()))
            {
                codes.Add(code.ToString());
                row.SetColumnError(column, string.Join(", ", codes));
            }
        }

        public void RemoveError(DataRow row, DataColumn column, EddErrors code)
        {
            var codes = GetErrors(row, column);
            if (codes.Remove(code.ToString()))
            {
                row.SetColumnError(column, string.Join(", ", codes));
            }
        }

        private static List<string> GetErrors(DataRow row, DataColumn column)
        {
            return row.GetColumnError(column).Split(new[] { ", " }, System.StringSplitOptions.RemoveEmptyEntries).ToList();
        }

        /// <summary>The internal value that the remap maps the external value of column to, or null.</summary>
        public string GetRemapInternal(string remapCode, string column, string externalValue, ref DataSet package)
        {
            return Remap(package, remapCode, column, "external_value", externalValue, "internal_value");
        }

        /// <summary>The external value that the remap maps the internal value of column from, or null.</summary>
        public string GetRemapExternal(string remapCode, string column, string internalValue, ref DataSet package)
        {
            return Remap(package, remapCode, column, "internal_value", internalValue, "external_value");
        }

        private static string Remap(DataSet package, string remapCode, string column, string from, string value, string to)
        {
            if (!package.Tables.Contains("rt_remap_detail") || value == null) return null;
            DataRow[] rows = package.Tables["rt_remap_detail"].Select(string.Format("remap_code = '{0}' and column_name = '{1}' and {2} = '{3}'",
                remapCode.Replace("'", "''"), column.Replace("'", "''"), from, value.Replace("'", "''")));
            return rows.Length > 0 ? rows[0][to].ToString() : null;
        }

        /// <summary>The sample_id of the row's sys_sample_code in the package's dt_sample; a new sample gets the next id.</summary>
        public int GetSampleId(DataRow eddRow, DataRow targetRow)
        {
            DataTable samples = Efd.package.Tables["dt_sample"];
            string code = eddRow["sys_sample_code"].ToString();
            DataRow[] rows = samples.Select(string.Format("sys_sample_code = '{0}'", code.Replace("'", "''")));
            if (rows.Length > 0) return System.Convert.ToInt32(rows[0]["sample_id"]);
            int id = samples.Rows.Cast<DataRow>().Select(r => System.Convert.ToInt32(r["sample_id"])).DefaultIfEmpty(0).Max() + 1;
            DataRow sample = samples.NewRow();
            sample["sample_id"] = id;
            sample["sys_sample_code"] = code;
            samples.Rows.Add(sample);
            return id;
        }
    }
}
