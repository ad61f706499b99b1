// Does the host's part for the format handler EDGE_Handler: loads the format's schema, its reference
// data and its data, attaches the handler, applies the edits given and prints the changed rows and
// the rows in error.
//
// Example <reference.xml> <data.xml> [edit ...]
//   TABLE ROW COLUMN VALUE         sets a cell (an empty VALUE clears it)
//   delete TABLE ROW               deletes a row
//   task CODE                      makes CODE the current task of the application
//   call FUNCTION TABLE ROW [ARG]  calls a mapping function on a row and prints what it returns
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Reflection;
using SyreRa.EDP;

public static class Program
{
    public static void Main(string[] args)
    {
        string folder = AppDomain.CurrentDomain.BaseDirectory;
        var efd = new EddFormatDefinition();
        efd.Load(Path.Combine(folder, "EDGE_Handler.xsd"));
        efd.package.ReadXmlSchema(Path.Combine(folder, "EDGE_Package.xsd"));
        efd.package.ReadXml(args[0]);
        efd.ReadXml(args[1]);
        efd.AcceptChanges();
        var handler = new EDGE_Handler { Efd = efd, IsEdge = true, IsLoading = false };
        handler.AddDataHandlers();

        for (int i = 2; i < args.Length; i++)
        {
            if (args[i] == "delete")
            {
                efd.Tables[args[++i]].Rows[int.Parse(args[++i])].Delete();
            }
            else if (args[i] == "task")
            {
                var tasks = new DataTable();
                tasks.Columns.Add("task_code");
                SyreRa.EDGE.Forms.Main.GetInstance().GetTaskChooser().Task.DataRow = tasks.Rows.Add(args[++i]);
            }
            else if (args[i] == "call")
            {
                MethodInfo function = typeof(EDGE_Handler).GetMethod(args[++i]);
                DataRow row = efd.Tables[args[++i]].Rows[int.Parse(args[++i])];
                object[] values = function.GetParameters().Select((p, n) => p.ParameterType == typeof(string) ? args[++i] : n == 0 ? row : (object)row.Table.NewRow()).ToArray();
                Console.WriteLine("{0} returns {1}", function.Name, function.Invoke(handler, values) ?? "null");
            }
            else
            {
                DataRow row = efd.Tables[args[i]].Rows[int.Parse(args[++i])];
                string column = args[++i], value = args[++i];
                row[column] = value.Length > 0 ? value : (object)DBNull.Value;
            }
        }

        foreach (DataTable table in efd.Tables)
        {
            foreach (DataRow row in table.Rows)
            {
                if (row.RowState == DataRowState.Deleted || (row.RowState == DataRowState.Unchanged && !row.HasErrors)) continue;
                Console.WriteLine("{0}[{1}]: {2}", table.TableName, table.Rows.IndexOf(row),
                    string.Join(", ", table.Columns.Cast<DataColumn>().Where(c => !row.IsNull(c)).Select(c => c.ColumnName + "=" + row[c])));
                foreach (DataColumn column in row.GetColumnsInError())
                {
                    Console.WriteLine("    ! {0}: {1}", column.ColumnName, row.GetColumnError(column));
                }
            }
        }
    }
}
