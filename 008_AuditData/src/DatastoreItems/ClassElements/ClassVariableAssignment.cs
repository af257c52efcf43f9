/*
 * Holds one runtime answer of a variable item: an untyped Value and an IsNull flag, plus a
 * RepetitionAnswer flag. All three are shown in a property grid under "Allgemein". The variable
 * items treat the mere existence of an instance as assigned, check IsNull before Value when
 * formatting, and copy both to the evaluator variable.
 */
using System;
using System.ComponentModel;

namespace AuditData.DatastoreItems.ClassElements
{
    [Serializable]
    public sealed class ClassVariableAssignment
    {
        private bool _IsNull = false;
        private object _Value = null;
        private bool _RepetitionAnswer = false;

        public ClassVariableAssignment()
            : base()
        {
        }

        [CategoryAttribute("Allgemein"), BrowsableAttribute(true), ReadOnlyAttribute(false), DescriptionAttribute("Wert zugeordnet"), DisplayName("Wert zugeordnet")]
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

        [CategoryAttribute("Allgemein"), BrowsableAttribute(true), ReadOnlyAttribute(false), DescriptionAttribute("Antwort zur Wiederholung vormerken"), DisplayName("Wiederholungsantwort")]
        public bool RepetitionAnswer
        {
            get
            {
                return _RepetitionAnswer;
            }
            set
            {
                _RepetitionAnswer = value;
            }
        }

        /// <summary>
        /// Untyped. The Boolean item's display converts it with Convert.ToBoolean, while the other
        /// items format it as it is.
        /// </summary>
        public object Value
        {
            get
            {
                return _Value;
            }
            set
            {
                _Value = value;
            }
        }
    }
}
