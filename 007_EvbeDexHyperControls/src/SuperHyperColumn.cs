/*
 * A plain holder for one column entry, with two public string fields.
 */
namespace EvbeDex.HyperControls
{
    public class SuperHyperColumn
    {
        public string v;
        public string c;
    }
}
