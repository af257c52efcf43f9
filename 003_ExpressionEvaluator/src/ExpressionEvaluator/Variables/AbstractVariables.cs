using System;


namespace ExpressionEvaluator.Variables
{
    /// <summary>
    /// Type String-Variable
    /// </summary>
    public sealed class StringVariable : AbstractVariable
    {
        private string _Value;

        public override object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // Convert.ToString turns null into an empty string, not null.
                _Value = Convert.ToString(value);
            }
        }
        public StringVariable()
            : base()
        {

        }
        /// <summary>
        /// Liefert den Wert des Strings als Debug-String
        /// </summary>
        public override string GetDebugString()
        {
            // Value is only null if the getter is read before anything was assigned.
            if (this.Value == null)
            {
                return "\"\"," + IsNull.ToString();
            }
            else
            {
                return "\"" + Value.ToString() + "\"," + IsNull.ToString();
            }
        }
        /// <summary>
        /// Liefert die .NET-Deklaration als Text
        /// </summary>
        public override string GetDeclarationText()
        {
            return "New StringVariable()";
        }
    }
    /// <summary>
    /// Type Double-Variable
    /// </summary>
    public sealed class DoubleVariable : AbstractVariable
    {
        private double _Value;
        public override object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // Convert throws on text that is not a number and on null gives 0 instead of
                // throwing.
                _Value = Convert.ToDouble(value);
            }
        }
        public DoubleVariable()
            : base()
        {

        }

        /// <summary>
        /// Liefert den Wert des Strings als Debug-String
        /// </summary>
        public override string GetDebugString()
        {
            // The decimal comma of a German culture becomes a dot, e.g. "1,5" shows as
            // "1.5,False"; the last comma separates the IsNull flag.
            return Value.ToString().Replace(",", ".") + "," + IsNull.ToString();

        }
        /// <summary>
        /// Liefert die .NET-Deklaration als Text
        /// </summary>

            public override string GetDeclarationText()
        {
            return "New DoubleVariable()";
        }
    }

    /// <summary>
    /// Type Decimal-Variable
    /// </summary>
    public sealed class DecimalVariable : AbstractVariable
    {
        private decimal _Value;

        public override object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = Convert.ToDecimal(value);
            }
        }
        public DecimalVariable()
            : base()
        {

        }
        /// <summary>
        /// Liefert den Wert des Strings als Debug-String
        /// </summary>
        public override string GetDebugString()
        {
            return Value.ToString().Replace(",", ".") + "," + IsNull.ToString();
        }
        /// <summary>
        /// Liefert die .NET-Deklaration als Text
        /// </summary>
        public override string GetDeclarationText()
        {
            return "New DecimalVariable()";
        }
    }

    /// <summary>
    /// Type Long-Variable
    /// </summary>
    public sealed class LongVariable : AbstractVariable
    {
        private long _Value;
        public override object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // Convert.ToInt64 rounds fractional input to the nearest even integer, so 2.5
                // becomes 2 and 3.5 becomes 4.
                _Value = Convert.ToInt64(value);
            }
        }
        public LongVariable()
            : base()
        {

        }
        /// <summary>
        /// Liefert den Wert des Strings als Debug-String
        /// </summary>
        public override string GetDebugString()
        {
            return Value.ToString() + "," + IsNull.ToString();
        }
        /// <summary>
        /// Liefert die .NET-Deklaration als Text
        /// </summary>

        public override string GetDeclarationText()
        {
            return "New LongVariable()";
        }
    }
    /// <summary>
    /// Type Boolean-Variable
    /// </summary>
    public sealed class BooleanVariable : AbstractVariable
    {
        private bool _Value;
        public override object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // Unlike the other variable types, a value that cannot be converted becomes false
                // instead of throwing.
                try
                {
                    _Value = Convert.ToBoolean(value);
                }
                catch (Exception)
                {
                    _Value = false;
                }             
            }
        }
        public BooleanVariable()
            : base()
        {

        }

        /// <summary>
        /// Liefert den Wert des Strings als Debug-String
        /// </summary>
        public override string GetDebugString()
        {
            return Value.ToString() + "," + IsNull.ToString();
        }
        /// <summary>
        /// Liefert die .NET-Deklaration als Text
        /// </summary>

        public override string GetDeclarationText()
        {
            return "New BooleanVariable()";
        }
    }


    /// <summary>
    /// Type DateTime-Variable
    /// </summary>
    public sealed class DateTimeVariable : AbstractVariable
    {
        private DateTime _Value;
        public override object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                // Strings are parsed with the current culture.
                _Value = Convert.ToDateTime(value);
            }
        }
        public DateTimeVariable()
            : base()
        {

        }
        public override string GetDebugString()
        {
            return Value.ToString()+"," + IsNull.ToString();
        }


        /// <summary>
        /// Liefert die .NET-Deklaration als Text
        /// </summary>
        public override string GetDeclarationText()
        {
            return "New DateTimeVariable()";
        }
    }
}
