namespace EvbeDex.Web.WebControls
{
    /// <summary>
    /// Setting for a single date (Date).
    /// </summary>
    public class DateSetting : DatePicker
    {
        public DateSetting()
        {
            Mode = Modes.SingleDate;
        }
    }
}
