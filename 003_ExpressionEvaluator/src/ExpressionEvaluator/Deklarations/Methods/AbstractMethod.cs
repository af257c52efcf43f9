using System;
using System.Collections.Generic;
using ExpressionEvaluator.Variables;
using ExpressionEvaluator.Exceptions;
using System.Text.RegularExpressions;
using System.Reflection;

namespace ExpressionEvaluator.Deklarations.Methods
{
    /// <summary>
    /// A named expression with parameters that become generated Visual Basic method text;
    /// parameters are bound to global fields by their dotted names.
    /// </summary>
    public abstract class AbstractMethod
    {
        protected KeyValuePair<string, string> _SourceBlockInfos;
        public class ParamDefinition
        {
            public string LocalName;
            public string GlobalName;
            public Type ValueType;
            public ParamDefinition(string psLocalName, string psGlobalName, Type poValueType)
            {
                // The local name becomes a Visual Basic parameter name; the global name is checked
                // part by part because it is a dotted path into the generated classes.
                if (string.IsNullOrEmpty(psLocalName) || !Evaluator.IsValidVBDeclarationName(psLocalName))
                {
                    throw new Exception("Der Parametername '" + psLocalName + "' ist kein gültiger Name");
                }
                if (string.IsNullOrEmpty(psGlobalName) || !Array.TrueForAll(psGlobalName.Split('.'), Evaluator.IsValidVBDeclarationName))
                {
                    throw new Exception("Der Parameterverweis '" + psGlobalName + "' ist kein gültiger Name");
                }
                LocalName = psLocalName;
                GlobalName = psGlobalName;
                ValueType = poValueType;
            }
        }


        /// <summary>
        /// Die Parameterliste als Methodendeklaration in VisualBasic V1.0
        /// </summary>
        public abstract string GetDeclarationText();
        /// <summary>
        /// Die Liste der Parameter
        /// </summary>
        protected List<ParamDefinition> _ParameterDefinitions = new List<ParamDefinition>();

        /// <summary>
        /// Liste der Parameter
        /// </summary>
        public List<ParamDefinition> ParameterDefinitions
        {
            get
            {
                return _ParameterDefinitions;
            }
        }


        private string _MethodBody;
        /// <summary>
        /// Der Body-Text der Methode
        /// </summary>
        public string MethodBody
        {
            get
            {
                // Bodies are returned with \n line ends only; Compile later turns every line end
                // into \r\n.
                return _MethodBody.Replace("\r\n", "\n");
            }
            set
            {
                _MethodBody = value;
            }
        }

        private string _ID;
        /// <summary>
        /// ID der Methode
        /// </summary>
        public string ID
        {
            get
            {
                return _ID;
            }
            set
            {
                // Rejects any whitespace, including tabs and line breaks, not just spaces.
                Regex loRegEx = new Regex(@"\s");
                if (loRegEx.IsMatch(value))
                {
                    throw new Exception("Eine ID darf keine Leerzeichen enthalten!");
                }
                _ID = value;
            }
        }

        private string _ExternalRef;
        /// <summary>
        /// Externe Referenz der Methode
        /// </summary>
        public string ExternalRef
        {
            get
            {
                return _ExternalRef;
            }
            set
            {
                // Leading apostrophes are removed and line breaks replaced so the reference stays
                // on one Visual Basic comment line such as 'EREF:.
                _ExternalRef = value.TrimStart('\'').Replace("\n", " ");
            }
        }



        /// <summary>
        /// Konstruktor
        /// </summary>
        /// <param name="psID">ID der Eigenschaft</param>
        /// <param name="poParamDefs">Definitionen für Variablen für die Methode</param>
        /// <param name="psExpression">Der Code der Methode</param>
        protected AbstractMethod(string psID, List<ParamDefinition> poParamDefs, string psExpression, string psExternalRef)
        {
            if (string.IsNullOrEmpty(psID))
            {
                throw new Exception("Keine MethodID angegeben");
            }
            if (!Evaluator.IsValidVBDeclarationName(psID))
            {
                throw new Exception("Die ID '" + psID + "' is kein gülter MethodName");
            }
            // Setting ID through the property repeats the whitespace check after the name check
            // above.
            this.ID = psID;
            // ExternalRef must not be null, because its setter calls string methods on the value.
            this.ExternalRef = psExternalRef;
            this.MethodBody = psExpression;
            if (poParamDefs == null)
            {
                _ParameterDefinitions = new List<ParamDefinition>();
            }
            else
            {
                // The given list is kept as it is, not copied, so later changes by the caller or
                // AddParam show up in both places.
                _ParameterDefinitions = poParamDefs;
            }
        }
        /// <summary>
        /// Liefert den Text der Parameterdeklaration der Methode
        /// </summary>
        protected string GetParamDeclarationText()
        {
            string lsParams = null;
            lsParams = "";
            foreach (var item in _ParameterDefinitions)
            {
                // Builds e.g. "a As Double, b As Int64"; the leading ", " is trimmed below, and an
                // empty list yields an empty string.
                lsParams += ", " + item.LocalName + " As " + item.ValueType.Name;
            }
            lsParams = lsParams.Trim(',').Trim();
            return lsParams;
        }
        /// <summary>
        /// Liefert den Text der NULL-Initialisierung der Parameter
        /// </summary>
        protected string GetNull2ValueInit()
        {
            string lsText = null;
            lsText = "";
            foreach (var item in _ParameterDefinitions)
            {
                if (item.ValueType == typeof(decimal))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = 0.0\n";
                }
                else if (item.ValueType == typeof(double))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = 0.0\n";
                }
                else if (item.ValueType == typeof(long))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = 0\n";
                }
                else if (item.ValueType == typeof(uint))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = 0\n";
                }
                else if (item.ValueType == typeof(bool))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = false\n";
                }
                else if (item.ValueType == typeof(string))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = \"\"\n";
                }
                else if (item.ValueType == typeof(DateTime))
                {
                    lsText += "if " + item.LocalName + ".Value Is nothing then " + item.LocalName + ".Value = DateTime.MinValue\n";
                }
            }
            lsText = lsText.Trim(',').Trim();
            return lsText;
        }
        /// <summary>
        /// Liefert den Text der Parameter beim Aufruf der Methode
        /// </summary>
        protected string GetParamCallText()
        {
            string lsParams = null;
            lsParams = "";
            foreach (var item in _ParameterDefinitions)
            {
                // Each argument is the parameter's global name qualified by the outer class, e.g.
                // "EvaluatorAssembly.A.Total".
                lsParams += ", " + Evaluator._DynamicClassName+"." + item.GlobalName;
            }
            lsParams = lsParams.Trim(',').Trim();
            return lsParams;
        }
        /// <summary>
        /// Setzt eine Quellcode-Info
        /// </summary>
        public KeyValuePair<string, string> SourceBlockInfos
        {
            get
            {
                return _SourceBlockInfos;
            }
            set
            {
                _SourceBlockInfos = value;
            }
        }
        /// <summary>
        /// Fügt eine zus. Parameter hinzu
        /// </summary>
        public void AddParam(ParamDefinition poDef)
        {
            _ParameterDefinitions.Add(poDef);
        }

    }

}
