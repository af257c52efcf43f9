using System;
using ExpressionEvaluator.Variables;


namespace ExpressionEvaluator.Deklarations.Properties
{
    /// <summary>
    /// A named field declaration for the generated class; the variable passed in gives both the
    /// field's type text and its initial value.
    /// </summary>
    public abstract class AbstractProperty
    {
        private AbstractVariable _DeklarationVariable;
        private string _ID;
        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public abstract string GetDeclarationText();
        /// <summary>
        /// Liefert die letzte zugewiesene Variable
        /// </summary>
        public AbstractVariable CurrentVariable
        {
            get
            {
                return _DeklarationVariable;
            }
        }
        /// <summary>
        /// ID der Property
        /// </summary>
        public string ID
        {
            get
            {
                return _ID;
            }
            set
            {
                _ID = value;
            }
        }


        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="psID">ID der Eigenschaft</param>
        /// <param name="poInitVariable">Initialisierungswert der Variablen</param>
        public AbstractProperty(string psID, AbstractVariable poInitVariable)
        {
            // The ID becomes a Visual Basic identifier in generated code, so it must pass the same
            // name rule as methods.
            if (string.IsNullOrEmpty(psID))
            {
                throw new Exception("Keine PropertyID angegeben");
            }
            if (!Evaluator.IsValidVBDeclarationName(psID))
            {
                throw new Exception("Die ID '" + psID + "' is kein gülter PropertyName");
            }
            if (poInitVariable == null)
            {
                throw new Exception("Die Variable darf nicht Nothing sein");
            }
            _ID = psID;
            _DeklarationVariable = poInitVariable;
        }

    }
    /// <summary>
    /// Property eines inline-Deklarierten Typs: String
    /// </summary>
    public sealed class StringProperty : AbstractProperty
    {
        public StringProperty(string psID)
            : base(psID, new StringVariable())
        {

        }


        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public override string GetDeclarationText()
        {
            // Produces e.g. " Public Shared Total as New StringVariable()"; one field for all threads,
            // since a shared field's initializer runs only once.
            return " Public Shared " + this.ID + " as " + this.CurrentVariable.GetDeclarationText();
        }
    }
    /// <summary>
    /// Property eines inline-Deklarierten Typs: Double
    /// </summary>
    public sealed class DoubleProperty : AbstractProperty
    {
        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public override string GetDeclarationText()
        {
            return " Public Shared " + this.ID + " as " + this.CurrentVariable.GetDeclarationText();
        }
        public DoubleProperty(string psID)
            : base(psID, new DoubleVariable())
        {

        }

    }
    /// <summary>
    /// Property eines inline-Deklarierten Typs: Decimal
    /// </summary>
    public sealed class DecimalProperty : AbstractProperty
    {
        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public override string GetDeclarationText()
        {
            return " Public Shared " + this.ID + " as " + this.CurrentVariable.GetDeclarationText();
        }
        public DecimalProperty(string psID)
            : base(psID, new DecimalVariable())
        {

        }
    }
    /// <summary>
    /// Property eines inline-Deklarierten Typs: Long
    /// </summary>
    public sealed class LongProperty : AbstractProperty
    {
        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public override string GetDeclarationText()
        {
            return " Public Shared " + this.ID + " as " + this.CurrentVariable.GetDeclarationText();
        }
        public LongProperty(string psID)
            : base(psID, new LongVariable())
        {

        }
    }
    /// <summary>
    /// Property eines inline-Deklarierten Typs: Boolean
    /// </summary>
    public sealed class BooleanProperty : AbstractProperty
    {
        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public override string GetDeclarationText()
        {
            return " Public Shared " + this.ID + " as " + this.CurrentVariable.GetDeclarationText();
        }
        public BooleanProperty(string psID)
            : base(psID, new BooleanVariable())
        {

        }
    }

    /// <summary>
    /// Property eines inline-Deklarierten Typs: DateTime
    /// </summary>
    public sealed class DateTimeProperty : AbstractProperty
    {
        /// <summary>
        /// Liefert den Text der DEklaration
        /// </summary>
        public override string GetDeclarationText()
        {
            return " Public Shared " + this.ID + " as " + this.CurrentVariable.GetDeclarationText();
        }
        public DateTimeProperty(string psID)
            : base(psID, new DateTimeVariable())
        {

        }
    }
}
