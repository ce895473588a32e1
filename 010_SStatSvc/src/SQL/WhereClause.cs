/*
 * Conditions parsed from a where-clause string and tested against values. Each subclass's Parse
 * receives the full text and the index where its operator starts. The text before the index
 * becomes Item (trimmed, lower-cased and rejected if it holds a quote), and the text after the
 * operator, skipped by a fixed length per class, becomes the value. Numeric tests pass every value
 * when the value did not parse as an integer. String equality and ordering compare
 * case-insensitively.
 */
using System;

using SStatSvc.LogFiles.Smarter.Lookups;

namespace SStatSvc.SQL
{
    public class WhereClause
    {
        /// <summary>
        /// Left-hand side as lower-cased, trimmed text.
        /// </summary>
        public string Item = "";
        /// <summary>
        /// Value means stringValue.
        /// </summary>
        public string SVal = "";
        /// <summary>
        /// Value means integerValue.
        /// </summary>
        public int IVal = int.MinValue;

        public WhereClause() { }

        /// <summary>
        /// The base class accepts every value, and its Parse always reports failure.
        /// </summary>
        public virtual bool ValuePasses(string val)
        {
            return true;
        }
        public virtual bool ValuePasses(int val)
        {
            return true;
        }
        public virtual bool Parse(string text, int index)
        {
            return false;
        }
        /// <summary>
        /// Trims the value and strips one pair of surrounding single quotes: "'abc'" becomes "abc",
        /// while "''" or a lone "'" become empty. When parseInt is set, a failed parse stores
        /// int.MinValue, which makes the numeric tests accept everything. When it is not set, IVal
        /// is left as it was.
        /// </summary>
        protected void SetVal(string val, bool parseInt)
        {
            SVal = val.Trim();

            if (SVal.StartsWith("'") && SVal.EndsWith("'"))
            {
                if (SVal.Length > 2)
                    SVal = SVal.Substring(1, SVal.Length - 2);
                else
                    SVal = "";
            }

            try
            {
                if (parseInt)
                    IVal = int.Parse(SVal);
            }
            catch (Exception)
            {
                IVal = int.MinValue;
            }
        }
    }

    public class WhereClauseEQ : WhereClause
    {
        public override bool ValuePasses(string val)
        {
            return (string.Compare(SVal, val, true) == 0);
        }
        public override bool ValuePasses(int val)
        {
            // int.MinValue means no numeric value, so every integer passes.
            return (IVal == int.MinValue || val == IVal);
        }

        /// <summary>
        /// Example: "status=404" with index 6 gives Item "status", SVal "404" and IVal 404. A quote
        /// in Item returns false, and any other failure is rethrown as an exception quoting the
        /// text.
        /// </summary>
        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                SetVal(text.Substring(index+1), true);
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseLIKE : WhereClause
    {
        /// <summary>
        /// The type is chosen by Parse from where the '*' wildcards sit.
        /// </summary>
        private int type = -1; // -1 none, 0 both, 1 start, 2 end
        public override bool ValuePasses(string val)
        {
            switch (type)
            {
                case -1:
                    // No wildcard means a case-insensitive exact match.
                    return (string.Compare(val, SVal, true) == 0);
                case 0:
                    // Both wildcards mean the lower-cased value must contain SVal.
                    return (!(val.ToLower().IndexOf(SVal) == -1));
                case 1:
                    return (val.ToLower().StartsWith(SVal) || val.Equals(SVal));
                case 2:
                    return (val.ToLower().EndsWith(SVal) || val.Equals(SVal));
                default:
                    return true;
            }
        }
        /// <summary>
        /// Integers never match a LIKE condition.
        /// </summary>
        public override bool ValuePasses(int val)
        {
            return false;
        }

        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // The value starts six characters past the index.
                SetVal(text.Substring(index +6), false);

                // A lone "*" is rejected as a condition.
                if (SVal == "*")
                    return false;

                // "*abc*" gives type 0 and "abc", "*abc" gives type 2, and "abc*" gives type 1;
                // "**" gives type 0 with an empty SVal, which every value contains.
                if (SVal.StartsWith("*")) 
                { 
                    if (SVal.EndsWith("*"))
                        type = 0; 
                    else 
                        type = 2; 
                }
                else 
                {
                    if (SVal.EndsWith("*")) 
                        type = 1; 
                    else 
                        type = -1; 
                }

                switch (type)
                {
                    case 0:  SVal = SVal.Substring(1, SVal.Length - 2); break;
                    case 2: SVal = SVal.Substring(1);                   break;
                    case 1: SVal = SVal.Substring(0, SVal.Length - 1);  break;
                }
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseNOTLIKE : WhereClause
    {
        private int type = -1; // -1 none, 0 both, 1 start, 2 end
        /// <summary>
        /// Negation of the LIKE tests, using the same wildcard types.
        /// </summary>
        public override bool ValuePasses(string val)
        {
            switch (type)
            {
                case -1:
                    return !(string.Compare(val, SVal, true) == 0);
                case 0:
                    return (val.ToLower().IndexOf(SVal) == -1);
                case 1:
                    return !val.ToLower().StartsWith(SVal);
                case 2:
                    return !val.ToLower().EndsWith(SVal);
                default:
                    return true;
            }
        }
        /// <summary>
        /// Integers never match a NOT LIKE condition either.
        /// </summary>
        public override bool ValuePasses(int val)
        {
            return false;
        }

        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // The value starts ten characters past the index; wildcard handling matches
                // WhereClauseLIKE.
                SetVal(text.Substring(index + 10), false);

                if (SVal == "*")
                    return false;

                if (SVal.StartsWith("*"))
                {
                    if (SVal.EndsWith("*"))
                        type = 0;
                    else
                        type = 2;
                }
                else
                {
                    if (SVal.EndsWith("*"))
                        type = 1;
                    else
                        type = -1;
                }

                switch (type)
                {
                    case 0: SVal = SVal.Substring(1, SVal.Length - 2); break;
                    case 2: SVal = SVal.Substring(1); break;
                    case 1: SVal = SVal.Substring(0, SVal.Length - 1); break;
                }
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseNEQ : WhereClause
    {
        public override bool ValuePasses(string val)
        {
            return !(string.Compare(SVal, val, true) == 0);
        }
        public override bool ValuePasses(int val)
        {
            // int.MinValue means no numeric value, so every integer passes.
            return (IVal == int.MinValue || val != IVal);
        }
        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // Skips a two-character operator.
                SetVal(text.Substring(index + 2), true);
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseGT : WhereClause
    {
        public override bool ValuePasses(string val)
        {
            // Passes when val sorts after SVal, case-insensitively: with SVal "m", "z" passes and
            // "a" fails.
            return (string.Compare(SVal, val, true) < 0);
        }
        public override bool ValuePasses(int val)
        {
            return (IVal == int.MinValue || val > IVal);
        }

        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // Skips a one-character operator.
                SetVal(text.Substring(index + 1), true);
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseGTE : WhereClause
    {
        public override bool ValuePasses(string val)
        {
            // Passes when val sorts after SVal or is equal to it, ignoring case.
            return (string.Compare(SVal, val, true) <= 0);
        }
        public override bool ValuePasses(int val)
        {
            return (IVal == int.MinValue || val >= IVal);
        }

        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // Skips a two-character operator.
                SetVal(text.Substring(index + 2), true);
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseLT : WhereClause
    {
        public override bool ValuePasses(string val)
        {
            // Passes when val sorts before SVal.
            return (string.Compare(SVal, val, true) > 0);
        }
        public override bool ValuePasses(int val)
        {
            return (IVal == int.MinValue || val < IVal);
        }

        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // Skips a one-character operator.
                SetVal(text.Substring(index + 1), true);
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

    public class WhereClauseLTE : WhereClause
    {
        public override bool ValuePasses(string val)
        {
            // Passes when val sorts before SVal or is equal to it.
            return (string.Compare(SVal, val, true) >= 0);
        }
        public override bool ValuePasses(int val)
        {
            return (IVal == int.MinValue || val <= IVal);
        }

        public override bool Parse(string text, int index)
        {
            try
            {
                Item = text.Substring(0, index).Trim().ToLower();

                if (Item.IndexOf("'") != -1)
                    return false;

                // Skips a two-character operator.
                SetVal(text.Substring(index + 2), true);
            }
            catch (Exception)
            {
                throw new Exception("There was an error in the where statement [" + text + "]");
            }
            return true;
        }
    }

}
