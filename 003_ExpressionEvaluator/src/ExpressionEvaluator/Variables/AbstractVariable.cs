namespace ExpressionEvaluator.Variables
{
    /// <summary>
    /// Base type for values held in the generated shared fields; IsNull is kept apart from Value,
    /// so a variable can be marked null while still holding a typed default.
    /// </summary>
    public abstract class AbstractVariable
    {
        private bool _IsNull = false;
        /// <summary>
        /// Der Wert der Variablen
        /// </summary>
        public abstract object Value
        {
            get;
            set;
        }

        /// <summary>
        /// Zeilf den Debug-Text-Wert zurück
        /// </summary>
        public abstract string GetDebugString();
        /// <summary>
        /// Zeilf den .NET-Datentyp als Deklarations-text zurück
        /// </summary>
        public abstract string GetDeclarationText();

        /// <summary>
        /// Setzt/liefert NULL-Status für DB-Freundlichkeit
        /// </summary>
        public bool IsNull
        {
            get
            {
                return _IsNull;
            }
            set
            {
                _IsNull = value;
            }
        }

      
    }
}
