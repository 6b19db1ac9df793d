// GhRun chart FILE [theme] [type]: opens LunchBox's chart dialog (nothing in the plug-ins opens
// it) with a table read from a CSV file: the first row names the columns, column 0 is X.
using System;
using System.Data;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Windows.Forms;

namespace GhRun
{
    public static class Chart
    {
        public static DataTable ReadCsv(string file)
        {
            var lines = File.ReadAllLines(file).Where(l => l.Trim().Length > 0).ToList();
            var table = new DataTable(Path.GetFileNameWithoutExtension(file));
            var head = lines[0].Split(',');
            table.Columns.Add(head[0].Trim(), typeof(string));
            foreach (var h in head.Skip(1)) table.Columns.Add(h.Trim(), typeof(double));
            foreach (var line in lines.Skip(1))
            {
                var cells = line.Split(',');
                table.Rows.Add(new object[] { cells[0].Trim() }
                    .Concat(cells.Skip(1).Select(c => (object)double.Parse(c.Trim(), CultureInfo.InvariantCulture))).ToArray());
            }
            return table;
        }

        public static int Show(string file, string theme, string type)
        {
            var table = ReadCsv(file);
            var form = new LunchBox.form_Chart(table, theme ?? "Excel", type ?? "Column");
            Application.Run(form);
            Console.WriteLine($"closed with theme \"{form._theme}\" and type \"{form._type}\"");
            return 0;
        }
    }
}
