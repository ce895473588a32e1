/*
 * Plain data shapes with only public fields. SuperHyperData holds rows, checked-row IDs, a total
 * row count, a dirty key and label text. Each SuperHyperRow has a uid, a row number, columns and
 * URLs, and ColumnWidth holds min and max bounds plus percent and locked flags.
 */
namespace EvbeDex.HyperControls
{
    public class SuperHyperData
    {
        public SuperHyperRow[] rows;
        public string[] checkedRows;
        public int totalRows;
        public string dirtyKey;
        public string labelText;
    }

    public class SuperHyperRow
    {
        public string uid;
        public int rowNumber;
        public bool d;
        public bool n;
        public SuperHyperColumn[] columns;
        public string[] urls;
    }

    public class ColumnWidth
    {
        public int min;
        public int max;
        public bool percent;
        public bool locked;
    }
}
