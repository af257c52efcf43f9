/*
 * Holds a named class declaration as a node in a tree. Each instance keeps three maps, keyed by
 * ID, for nested classes, properties and methods; the Register methods fill them and replace
 * entries that share an ID. GetClassDeklaration walks a dotted path down through the nested class
 * maps and can create missing levels on the way. PrintDebugTree walks the same tree, builds the
 * dotted path as it goes and hands each property and method to an Evaluator. Subclasses supply the
 * declaration text.
 */
using ExpressionEvaluator.Deklarations.Methods;
using ExpressionEvaluator.Deklarations.Properties;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ExpressionEvaluator.Deklarations.Classes
{
    public abstract class AbstractClass
    {
        /// <summary>
        /// Renders this class, together with what is registered in it, as source text; SharedClass
        /// does this recursively through its nested classes.
        /// </summary>
        public abstract string GetDeclarationText();

        #region "Properties"

        private string _ID;
        public string ID
        {
            get { return _ID; }
            set { _ID = value; }
        }

        /// <summary>
        /// Each key is the object's ID at the moment it was registered, compared case-sensitively
        /// by the default string comparer; changing an ID later does not move the entry.
        /// </summary>
        protected Dictionary<string, AbstractClass> _RegisteredClasses = new Dictionary<string, AbstractClass>();
        protected Dictionary<string, AbstractMethod> _RegisteredMethods = new Dictionary<string, AbstractMethod>();
        protected Dictionary<string, AbstractProperty> _RegisteredProperties = new Dictionary<string, AbstractProperty>();
        
        /// <summary>
        /// A null or empty ID is rejected first, so the evaluator's name check never sees null;
        /// both failures throw a plain Exception.
        /// </summary>
        public AbstractClass(string psID)
        {
            if (string.IsNullOrEmpty(psID))
            {
                throw new Exception("Keine KlassenID angegeben");
            }
            if (!Evaluator.IsValidVBDeclarationName(psID))
            {
                throw new Exception("Die ID '" + psID + "' is kein gülter ClassName");
            }

            _ID = psID;
        }

        #endregion

        /// <summary>
        /// Swaps in fresh empty maps, so this level forgets all its nested classes, properties and
        /// methods; the dropped objects themselves are left unchanged.
        /// </summary>
        public void ClearDeklarations()
        {
            _RegisteredClasses = new Dictionary<string, AbstractClass>();
            _RegisteredMethods = new Dictionary<string, AbstractMethod>();
            _RegisteredProperties = new Dictionary<string, AbstractProperty>();
        }

        private string GetTabString(int piTabCount)
        {
            string sbResult = null;
            sbResult = "";
            for (int i = 0, loopTo = piTabCount - 1; i <= loopTo; i++)
                sbResult += "\t";
        
            return sbResult;
        }

        /// <summary>
        /// Example: on class Sub with psClassString "Root" the path becomes "Root.Sub", while a
        /// null or empty psClassString gives just "Sub". All properties are passed on first, then
        /// all methods, then each nested class recurses with the extended path.
        /// </summary>
        public void PrintDebugTree(int piClassLevel, string psClassString, Evaluator poCallBackEvaluator)
        {
            if (string.IsNullOrEmpty(psClassString))
            {
                psClassString = ID;
            }
            else
            {
                psClassString = psClassString + "." + ID;
            }

            foreach (var oProp in _RegisteredProperties)
            {
                poCallBackEvaluator.GetVariable(psClassString, oProp.Value.ID);    
            }

            foreach (var oProp in _RegisteredMethods)
            {
                poCallBackEvaluator.CallMethod(psClassString, oProp.Value.ID);    
            }

            foreach (var oSubClass in _RegisteredClasses)
            {
                oSubClass.Value.PrintDebugTree(piClassLevel + 1, psClassString, poCallBackEvaluator);
            }
        }


        /// <summary>
        /// Resolves a dotted path relative to this class, one segment per call. For "A.B" it looks
        /// up A here, then asks A for "B". A missing segment is created as a SharedClass when
        /// pbCreateIfNotExists is true; otherwise the lookup returns null. A null path throws on
        /// Trim. An empty segment, as in "A..B", makes the SharedClass constructor throw when
        /// creating, and levels already created before that stay registered.
        /// </summary>
        public AbstractClass GetClassDeklaration(string psClassNamespace, bool pbCreateIfNotExists)
        {
            string lsClassName = psClassNamespace.Trim();
            if (lsClassName.Length == 0)
            {
                throw new System.Exception("Der ClassNamespace darf nicht leer sein");
            }

            List<string> loTemp = lsClassName.Split('.').ToList();

            if (!ClassDeklarationExists(loTemp[0]))
            {
                if (pbCreateIfNotExists)
                {
                    _RegisteredClasses.Add(loTemp[0], new SharedClass(loTemp[0]));
                }
                else
                {
                    return null;
                }
            }

            AbstractClass oClass = _RegisteredClasses[loTemp[0]];

            if (loTemp.Count == 1 )
            {
                return oClass;
            }

            // Only the first segment is dropped here; the rest is joined again and trimmed by the
            // recursive call.
            loTemp.RemoveAt(0);
            return oClass.GetClassDeklaration(string.Join(".", loTemp), pbCreateIfNotExists);
        }

        #region "Klassen Deklarationen"

        public bool ClassDeklarationExists(string psID)
        {
            return _RegisteredClasses.ContainsKey(psID);
        }


        public void UnregisterClassDeklaration(string psID)
        {
            _RegisteredClasses.Remove(psID);
        }

        /// <summary>
        /// Replaces any entry with the same ID, so the last registration wins; a null argument
        /// throws as soon as its ID is read.
        /// </summary>
        public void RegisterClassDeklaration(AbstractClass poClass)
        {
            if (ClassDeklarationExists(poClass.ID))
            {
                UnregisterClassDeklaration(poClass.ID);
            }

            _RegisteredClasses.Add(poClass.ID, poClass);
        }
        #endregion

        #region "Property Deklarationen"

        public bool PropertyDeklarationExists(string psID)
        {
            return _RegisteredProperties.ContainsKey(psID);
        }


        public void UnregisterPropertyDeklaration(string psID)
        {
            _RegisteredProperties.Remove(psID);
        }

        /// <summary>
        /// Uses the same replace-on-duplicate rule as class registration.
        /// </summary>
        public void RegisterPropertyDeklaration(AbstractProperty poProperty)
        {
            if (PropertyDeklarationExists(poProperty.ID))
            {
                UnregisterPropertyDeklaration(poProperty.ID);
            }

            _RegisteredProperties.Add(poProperty.ID, poProperty);
        }
        #endregion
        #region "Expression Deklarationen"

        public bool MethodDeklarationExists(string psID)
        {
            return _RegisteredMethods.ContainsKey(psID);
        }


        public void UnregisterMethodDeklaration(string psID)
        {
            _RegisteredMethods.Remove(psID);
        }

        /// <summary>
        /// Uses the same replace-on-duplicate rule: a method registered again under an existing ID
        /// replaces the earlier one.
        /// </summary>
        public void RegisterMethodDeklaration(AbstractMethod poMethod)
        {
            if (MethodDeklarationExists(poMethod.ID))
            {
                UnregisterMethodDeklaration(poMethod.ID);
            }

            _RegisteredMethods.Add(poMethod.ID, poMethod);
        }
        #endregion

    }
}
