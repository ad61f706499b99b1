// Stand-in for the application assembly SyreRa.EDGE.dll (the host program): a plain main window that
// the launcher starts, its current task, and the helper the format handler calls.
using System;
using System.Data;
using System.Linq;
using System.Windows.Forms;

namespace SyreRa.EDGE.Forms
{
    public class Main : Form
    {
        private static Main _instance;
        private readonly TaskChooser _taskChooser = new TaskChooser();

        public Main()
        {
            Text = "EDGE";
            _instance = this;
        }

        public static Main GetInstance()
        {
            return _instance ?? new Main();
        }

        public TaskChooser GetTaskChooser()
        {
            return _taskChooser;
        }
    }

    /// <summary>Holds the task the user works on; the host sets it when a task is chosen.</summary>
    public class TaskChooser
    {
        public Task Task = new Task();

        public Task GetTask()
        {
            return Task;
        }
    }

    public class Task
    {
        public DataRow DataRow;
    }
}

namespace SyreRa.EDGE.Extra.Helpers
{
    public static class EDPHelper
    {
        /// <summary>The record at position n (0 = the latest) of the rows ordered by the date in column, newest first.</summary>
        public static DataRow ReturnLatestRecord(DataRow[] rows, string column, int n)
        {
            var ordered = rows.Where(r => DateTime.TryParse(r[column].ToString(), out _))
                .OrderByDescending(r => DateTime.Parse(r[column].ToString())).ToList();
            return n < ordered.Count ? ordered[n] : null;
        }
    }
}
