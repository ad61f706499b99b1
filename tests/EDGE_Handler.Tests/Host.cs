using System;
using System.Data;
using System.IO;
using SyreRa.EDP;

/// <summary>Does the host's part: loads the format's schema, takes the rows given, then attaches the handler.</summary>
public class Host
{
    public readonly EddFormatDefinition Efd = new EddFormatDefinition();

    public Host()
    {
        Efd.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EDGE_Handler.xsd"));
        Efd.package.ReadXmlSchema(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "EDGE_Package.xsd"));
    }

    /// <summary>Adds a row to a format or reference table from "column=value;..." pairs.</summary>
    public DataRow Add(string table, string values)
    {
        DataTable target = Efd.Tables[table] ?? Efd.package.Tables[table];
        DataRow row = target.NewRow();
        foreach (string pair in values.Split(';'))
        {
            string[] cell = pair.Split(new[] { '=' }, 2);
            row[cell[0].Trim()] = cell[1];
        }
        target.Rows.Add(row);
        return row;
    }

    public EDGE_Handler Attach()
    {
        var handler = new EDGE_Handler { Efd = Efd, IsEdge = true, IsLoading = false };
        handler.AddDataHandlers();
        return handler;
    }

    public DataRow[] Rows(string table, string filter) => Efd.Tables[table].Select(filter);
}
