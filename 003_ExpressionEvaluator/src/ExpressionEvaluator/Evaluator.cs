using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.CodeDom.Compiler;
using Microsoft.VisualBasic;
using ExpressionEvaluator.Deklarations.Classes;
using ExpressionEvaluator.Deklarations.Properties;
using ExpressionEvaluator.Deklarations.Methods;
using ExpressionEvaluator.Variables;
using ExpressionEvaluator.Exceptions;
using System.Text.RegularExpressions;
using System.Text;
namespace ExpressionEvaluator
{
    /// <summary>
    /// Holds nested class declarations, generates one Visual Basic source from them, compiles it in
    /// memory and gives access to its fields and methods by name.
    /// </summary>
    public sealed class Evaluator
    {
        private string _CompiledSourceCode = "";
        private object _Evaluator;
        /// <summary>
        /// Null whenever registrations changed since the last successful Compile; CallMethod
        /// refuses to run while it is null.
        /// </summary>
        private Assembly _Assembly;
        private Dictionary<string, AbstractClass> _RegisteredClasses = new Dictionary<string, AbstractClass>();

        public const string _DynamicNamespace = "ExpressionEvaluator.Dynamics";
        public const string _DynamicClassName = "EvaluatorAssembly";

        public string CompiledSourceCode
        {
            get { return _CompiledSourceCode; }
        }
        /// <summary>
        /// Walks upward from the given 1-based line of the compiled source to the nearest line
        /// starting with 'EREF: and returns the text after that marker, or an empty string if none
        /// is found.
        /// </summary>
        public string GetExternalRefForLineNumber(int piLineNumber)
        {
            if (string.IsNullOrEmpty(_CompiledSourceCode)) throw new Exception("Es wurd noch nicht compiliert!");
            string[] lTokens = _CompiledSourceCode.Split('\n');
            // Line numbers count from 1, array indices from 0; for line 5 the search starts at
            // index 4.
            int liLn = piLineNumber - 1;
            string lsRef = "";
            while (liLn >= 0)
            {
                // The search relies on Compile having normalised line ends to \r\n, so splitting
                // at \n leaves a trailing \r that TrimStart does not touch but StartsWith ignores.
                string tokenToCompare = lTokens[liLn].TrimStart();
                if (tokenToCompare.StartsWith("'EREF:"))
                {
                    lsRef = tokenToCompare.Substring(6);
                    break;
                }
                liLn--;
            }

            return lsRef;
        }
        /// <summary>
        /// Prüft ob aktuell ein Assembly zur Verfügung steht
        /// </summary>
        public bool HasAssembly()
        {
            if (_Assembly == null)
            {
                return false;
            }
            else return true;
        }
        /// <summary>
        /// Prüft ob der Namen für VisualBasic-Binaer gültig ist
        /// </summary>
        public static bool IsValidVBDeclarationName(string psName)
        {
            // The name must start with a letter, underscore or German umlaut/ß and may then also
            // contain digits; \z rejects a trailing newline that $ would let through.
            return System.Text.RegularExpressions.Regex.Match(psName, @"^[a-zA-Z_äÄöÖüÜß][a-zA-Z0-9_äÄöÖüÜß]*\z", RegexOptions.IgnoreCase).Success;
        }

        #region Class-Deklarationen
        /// <summary>
        /// Prüft ob ein ClassNamespace exisitert
        /// </summary>
        private bool ClassDeklarationExists(string psID)
        {
            try
            {
                return _RegisteredClasses.ContainsKey(psID);
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        /// <summary>
        /// Löst die Verweisung auf einen registrierten Klassen
        /// </summary>
        /// <param name="psID">Die ID/Der Name des Einträgs></param>
        public void UnregisterClassDeklaration(string psID)
        {
            _RegisteredClasses.Remove(psID);
        }
        /// <summary>
        /// Registriert eine Klasse
        /// </summary>
        /// <param name="poClass">Die Klasse</param>
        public void RegisterClassDeklaration(AbstractClass poClass)
        {
            // Registering an ID again replaces the earlier class instead of throwing on the
            // duplicate key.
            if (ClassDeklarationExists(poClass.ID))
            {
                UnregisterClassDeklaration(poClass.ID);
            }
            _RegisteredClasses.Add(poClass.ID, poClass);

        }
        /// <summary>
        /// liefert die Klasse zurück
        /// </summary>
        /// <param name="psClassNamespace">Der Namespace der Klasse</param>
        public AbstractClass GetClassDeklaration(string psClassNamespace, bool pbCreateIfNotExists)
        {
            try
            {
                string lsID = psClassNamespace.Trim();
                if (lsID.Length == 0)
                {
                    // An empty or whitespace-only path is rejected before splitting, because
                    // "".Split would still yield one empty token.
                    throw new Exception("Der ClassNamespace darf nicht leer sein");
                }
                var lTokens = lsID.Split('.').ToList();

                if (!ClassDeklarationExists(lTokens[0]))
                {
                    if (pbCreateIfNotExists)
                    {
                        // Only the top level is created here; deeper levels are created, if at
                        // all, by the class's own GetClassDeklaration.
                        _RegisteredClasses.Add(lTokens[0], new SharedClass(lTokens[0]));
                    }
                    else throw new ClassNotFoundException("Die Klasse " + psClassNamespace + " konnte nicht gefunden werden");
                }
                AbstractClass deklaration = _RegisteredClasses[lTokens[0]];
                if (lTokens.Count == 1)
                {
                    return deklaration;
                }
                else
                {
                    lTokens.RemoveAt(0);
                    return deklaration.GetClassDeklaration(string.Join(".", lTokens), pbCreateIfNotExists);
                }
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        #endregion
        #region Property-Deklarationen
        /// <summary>
        /// Registriert eine Eigenschaft
        /// </summary>
        /// <param name="poProperty">Die Eigenschaft</param>
        public void RegisterPropertyDeklaration(string psClassNamespace, AbstractProperty poProperty)
        {
            try
            {
                AbstractClass poClass = GetClassDeklaration(psClassNamespace, true);
                if (poClass == null)
                {
                    throw new Exception("ClassNamespace " + psClassNamespace + " konnte nicht gefunden werden");
                }
                poClass.RegisterPropertyDeklaration(poProperty);
                // Any change to the declarations drops the compiled assembly, so values and
                // methods cannot be read from a build that no longer matches.
                _Evaluator = null;
                _Assembly = null;
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        /// <summary>
        /// Löst die Verweisung auf eine registrierte Eigenschaft
        /// </summary>
        /// <param name="psPropertyID">Die ID/der Name der Eigenschaft></param>
        public void UnregisterPropertyDeklaration(string psClassNamespace, string psPropertyID)
        {
            try
            {
                // Unregistering never creates a missing class; an unknown path ends in
                // ClassNotFoundException.
                AbstractClass poClass = GetClassDeklaration(psClassNamespace, false);
                if (poClass == null)
                {
                    throw new Exception("ClassNamespace " + psClassNamespace + " konnte nicht gefunden werden");
                }
                poClass.UnregisterPropertyDeklaration(psPropertyID);
                _Evaluator = null;
                _Assembly = null;
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        #endregion
        #region Methoden-Deklarationen
        /// <summary>
        /// Registriert eine Methode
        /// </summary>
        /// <param name="poMethod">Die Methode</param>
        public void RegisterMethodDeklaration(string psClassNamespace, AbstractMethod poMethod)
        {
            try
            {
                AbstractClass poClass = GetClassDeklaration(psClassNamespace, true);
                if (poClass == null)
                {
                    throw new Exception("ClassNamespace " + psClassNamespace + " konnte nicht gefunden werden");
                }
                poClass.RegisterMethodDeklaration(poMethod);
                _Evaluator = null;
                _Assembly = null;
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        /// <summary>
        /// Löst die Verweisung auf einen registrierten Ausdruck
        /// </summary>
        /// <param name="psMethodID">Die ID/der Name des Ausdrucks></param>
        public void UnregisterMethodDeklaration(string psClassNamespace, string psMethodID)
        {
            try
            {
                AbstractClass poClass = GetClassDeklaration(psClassNamespace, false);
                if (poClass == null)
                {
                    throw new Exception("ClassNamespace " + psClassNamespace + " konnte nicht gefunden werden");
                }
                poClass.UnregisterMethodDeklaration(psMethodID);
                _Evaluator = null;
                _Assembly = null;
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        #endregion
        /// <summary>
        /// Löscht alle registrierten Eigenschaften und Ausdrücke
        /// </summary>
        public void Clear()
        {
            try
            {
                _Evaluator = null;
                _Assembly = null;
                // Classes stay registered; only their properties and methods are cleared.
                foreach (KeyValuePair<string, AbstractClass> item in _RegisteredClasses)
                {
                    item.Value.ClearDeklarations();
                }
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }

        /// <summary>
        /// Liefert den Text aller Deklarationen aller registrierten Eigenschaften und Ausdrücke
        /// </summary>
        public string GetDeclarationText()
        {
            try
            {
                StringBuilder loSB = new StringBuilder();
                loSB.AppendLine("Imports System");
                loSB.AppendLine("Imports System.Collections.Generic");
                loSB.AppendLine("Imports System.Math");
                loSB.AppendLine("Imports Microsoft.VisualBasic");
                loSB.AppendLine("Imports ExpressionEvaluator.Variables");
                loSB.AppendLine("Imports ExpressionEvaluator.Exceptions");
                loSB.AppendLine();

                loSB.AppendLine("Namespace " + _DynamicNamespace);
                loSB.AppendLine("Public Class " + _DynamicClassName);


                // ThreadStatic gives each thread its own call stack, so calls on different threads
                // do not trip each other's circular check; it must be set by InitCallStack on
                // every thread before use.
                loSB.AppendLine("   <ThreadStatic> Private Shared _CallStack as List(of String)");
                loSB.AppendLine("'============ SubClasses =============");

                foreach (KeyValuePair<string, AbstractClass> item in _RegisteredClasses)
                {
                    loSB.AppendLine(item.Value.GetDeclarationText());
                }
                loSB.AppendLine("'============ Stack-Functions =============");
                loSB.AppendLine("   Public Shared Sub InitCallStack()");
                loSB.AppendLine("       _CallStack = New List(Of String)");
                loSB.AppendLine("   End Sub");
                loSB.AppendLine();
                loSB.AppendLine("   Public Shared Sub AddToCallStack(psMethodID as String, psStackID as String)");

                // A stack ID already on the stack means the method is reached again within its own
                // call and is reported as circular.
                loSB.AppendLine("       if _CallStack.Contains(psStackID) then throw new CircularMethodException(\"Circular reference in method \" & psMethodID)");

                loSB.AppendLine("       _CallStack.Add(psStackID)");
                loSB.AppendLine("   End Sub");


                loSB.AppendLine();

                loSB.AppendLine("   Public Shared Sub RemoveFromCallStack(psStackID as String)");
                // Removes only the first occurrence, which matches the single entry AddToCallStack
                // allows per ID.
                loSB.AppendLine("       if _CallStack.Contains(psStackID) then _CallStack.Remove(psStackID)");
                loSB.AppendLine("   End Sub");

                loSB.AppendLine("End Class");
                loSB.AppendLine("End Namespace");

                return loSB.ToString();

            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        /// <summary>
        /// *Compiliert alle registrierten Eigenschaften und Ausdrücke in ein Assembly
        /// </summary>
        public CompilerResults Compile()
        {
            CompilerResults results = null;
            try
            {
                // Cleared first so a failed compile never leaves an older assembly in use.
                _Evaluator = null;
                _Assembly = null;
                // In-process VB compile (Roslyn) instead of CodeDom's VBCodeProvider, which needs an external vbc/vbnc
                {
                    CompilerParameters loParameters;

                    _CompiledSourceCode = GetDeclarationText();
                    // Turns every \r\n, \r and \n into \r\n: \r\n first becomes \r\r, then \n\n,
                    // then \r\n\r\n, so existing CRLF line ends become blank-line pairs and line
                    // numbers in errors refer to this text.
                    _CompiledSourceCode = _CompiledSourceCode.Replace("\n", "\r").Replace("\r", "\n").Replace("\n", "\r\n");
                    loParameters = new CompilerParameters();

                    loParameters.IncludeDebugInformation = false;
                    loParameters.GenerateInMemory = true;
                    loParameters.WarningLevel = 4;
                    loParameters.TreatWarningsAsErrors = false;
                    string loBaseDirectory = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                    // The generated code uses the variable and exception types, so this library
                    // must be referenced from the directory of the running assembly.
                    loParameters.ReferencedAssemblies.AddRange(new string[] { "System.dll", "Microsoft.VisualBasic.dll", Path.Combine(loBaseDirectory, "ExpressionEvaluator.dll") });

                    // Compile the assembly with the appropriate references
                    results = InProcessVBCompiler.CompileAssemblyFromSource(loParameters, _CompiledSourceCode);
                    if (!results.Errors.HasErrors)
                    {
                        //_Evaluator ist eine Instanz des Ausdruck-Assemblies
                        _Evaluator = results.CompiledAssembly.CreateInstance(_DynamicNamespace + "." + _DynamicClassName);
                        _Assembly = results.CompiledAssembly;
                    }
                }
                return results;
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        /// <summary>
        /// *Liefert den momentanen Wert eines Properties
        /// </summary>
        /// <param name="psPropertyID">ID der gewünschten Property</param>
        public AbstractVariable GetVariable(string psClassNamespace, string psPropertyID)
        {
            try
            {
                // Throws NullReferenceException, wrapped below, if nothing has been compiled yet.
                Type loClassType = _Assembly.GetType(_DynamicNamespace + "." + _DynamicClassName + "+" + psClassNamespace.Replace(".", "+"));
                if (loClassType != null)
                {
                    // Returns the live variable object stored in the shared field, so changing its
                    // Value affects later method calls on every thread.
                    FieldInfo loField = loClassType.GetField(psPropertyID, BindingFlags.Public | BindingFlags.Static | BindingFlags.FlattenHierarchy);
                    if (loField != null)
                    {
                        return ((AbstractVariable)loField.GetValue(null));
                    }
                    else throw new PropertyNotFoundException("Das Property " + psPropertyID + " ist nicht in der Klasse " + psClassNamespace + " registriert");
                }
                else throw new Exception("Klasse nicht gefunden:" + _DynamicNamespace + "." + _DynamicClassName + "+" + psClassNamespace.Replace(".", "+"));

            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
        /// <summary>
        /// *Ruft ein Ausdruck auf
        /// </summary>
        /// <param name="psMethodID">ID der gewünschten Methode</param>
        public AbstractVariable CallMethod(string psClassNamespace, string psMethodID)
        {
            //Prüfen ob schon ein Assembly vohanden ist
            if (_Assembly == null)
            {
                throw new AssemblyNotAvailableException("Es steht kein Assembly zur Verfügung");
            }
            try
            {
                if (_Evaluator == null)
                {
                    throw new Exception("Es steht keine Einstiegsklasse für das aktuelle Assembly zur Verfügung");
                }
                Type loClassType = _Assembly.GetType(_DynamicNamespace + "." + _DynamicClassName + "+" + psClassNamespace.Replace(".", "+"));

                // Get the Type capable of invocing the method
                // Get the instance of the object with the method to invoke
                MethodInfo loInitStackMethod = _Evaluator.GetType().GetMethod("InitCallStack");
                if (loInitStackMethod != null)
                {
                    // Must run before every top-level call, because the stack is per thread and
                    // starts as Nothing on a new thread.
                    loInitStackMethod.Invoke(_Evaluator, null);
                    MethodInfo loExpressionMethod = loClassType.GetMethod(psMethodID);
                    if (loExpressionMethod != null)
                    {
                        try
                        {
                            return (AbstractVariable)loExpressionMethod.Invoke(null, null);
                        }
                        catch (Exception ex)
                        {
                            // Reflection wraps exceptions thrown by the called code in
                            // TargetInvocationException; body and circular errors are unwrapped so
                            // callers can catch them by type.
                            if (ex.InnerException is MethodBodyException)
                            {
                                // Rethrowing the inner exception this way resets its stack trace.
                                throw ex.InnerException;
                            }
                            else if (ex.InnerException is CircularMethodException)
                            {
                                throw ex.InnerException;
                            }
                            else
                            {
                                throw new ExpressionEvaluatorException(ex.Message, ex);
                            }
                        }
                    }
                    else
                    {
                        throw new MethodNotFoundException("Der Ausdruck " + psMethodID + " ist nicht in der Klasse " + psClassNamespace + " registriert.");
                    }
                }
                else
                {
                    throw new ExpressionEvaluatorException("Funktion InitCallStack konnte nicht gefunden werden.");
                }
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }

        }
        /// <summary>
        /// Hilfe für das Entwickeln
        /// </summary>
        public void PrintDebugTree()
        {
            try
            {
                foreach (KeyValuePair<string, AbstractClass> item in _RegisteredClasses)
                {
                    item.Value.PrintDebugTree(0, "", this);
                }
            }
            catch (ExpressionEvaluatorException)
            {
                throw;
            }
            catch (Exception ex)
            {
                throw new ExpressionEvaluatorException(ex.Message, ex);
            }
        }
    }
}
