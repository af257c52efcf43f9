using System;
using System.Diagnostics;
using System.Reflection;

namespace PritaNex
{
    /// <summary>
    /// Die AppFrameException ist die Hauptexception für das AnwendungsFramework.
    /// Alle anderen Exceptions des Frameworks leiten sich von dieser ab.
    /// </summary>
    /// <remarks>Die mitgegebenen Exceptions sollen verwendet werden um Microsoft-Exceptions weiterzuleiten oder 
    /// um bei Bedarf neue Exceptions aufzurufen um spezifische Fehler zu kapseln.</remarks>
    public class AppFrameException : Exception
    {
        /// <summary>
        /// Die Lösungsdetails zu einer Exception.
        /// </summary>
        public String SolutionDetails;
        /// <summary>
        /// Der Methodenname in welchem die Exception aufgetreten ist.
        /// </summary>
        public String MethodName;
        /// <summary>
        /// Der Klassenname in welchem die Exception aufgetreten ist.
        /// </summary>
        public String ClassName;
        /// <summary>
        /// Falls es sich um einen Microsoft-Fehler handelt, muss hier der Namespace angegeben werden
        /// </summary>
        public String ErrorNamespace;
        /// <summary>
        /// Falls es sich um einen Microsoft-Fehler handelt, muss hier die Fehlernummer angegeben werden
        /// </summary>
        public Int64 ErrorNumber;

        public AppFrameException(string psMessage, string psSolutionDetails):base(psMessage)
    {
      SolutionDetails = psSolutionDetails;
      //use stack frame to get name of method and class
      StackFrame sf = new StackFrame(1);  // 1 = caller
      MethodBase m = sf.GetMethod();
      MethodName = m.Name;
      // A method with no declaring type, such as a dynamic method, would make this throw a
      // NullReferenceException while the exception is still being constructed.
      ClassName = m.DeclaringType.ToString();
      ErrorNumber = 0;
      ErrorNamespace = "";
       
      
    }
    
        public AppFrameException(string psMessage): base(psMessage)
        {
            // user stack frame to get name of method and class
            StackFrame sf = new StackFrame(1);
            MethodBase m = sf.GetMethod();
            MethodName = m.Name;
            ClassName = m.DeclaringType.ToString();
            ErrorNumber = 0;
            ErrorNamespace = "";
            SolutionDetails = "";
        }


        public AppFrameException(string psMessage, string psSolutionDetails, Exception poInnerException): base(psMessage, poInnerException)
        {
            //uer stack frame to get name of method and class
            StackFrame sf = new StackFrame(1);
            MethodBase m = sf.GetMethod();
            MethodName = m.Name;
            ClassName = m.DeclaringType.ToString();
            ErrorNumber = 0;
            ErrorNamespace = "";
            SolutionDetails = psSolutionDetails;
        }

    /// <summary>
    /// This overload takes the method explicitly instead of walking the stack, so it stays correct
    /// when the exception is built in a helper on someone else's behalf.
    /// </summary>
    public AppFrameException(string psMessage, string psSolutionDetails, Exception poInnerException, string psErrNamespace, long plErrNumber, MethodBase poMethod):base(psMessage, poInnerException)
    {
      MethodName = poMethod.Name;
      ClassName = poMethod.DeclaringType.ToString();
      ErrorNumber = plErrNumber;
      ErrorNamespace = psErrNamespace;
      SolutionDetails = psSolutionDetails;
     
    }
        /// <summary>
        /// Walks the whole current stack but keeps nothing; no field changes.
        /// </summary>
        void SetStackTrace()
        {
            StackTrace st = new StackTrace();
            StackFrame[] sfs = st.GetFrames();
            foreach (StackFrame sf in sfs)
            {
                MethodBase Method = sf.GetMethod();
            }
        }
    }
}
