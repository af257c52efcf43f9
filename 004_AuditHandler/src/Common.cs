using System;

namespace AuditHandler
{
    public class Common
    {
        private static string _AuditHandlerDLLVersionComplete = "";
        public static string AuditHandlerDLLVersionComplete() {
            // An empty cache means the version is not yet computed, so only the first call does
            // the reflection lookup.
            if (_AuditHandlerDLLVersionComplete == "") {
                var oDLLName = System.Reflection.Assembly.GetAssembly(typeof(Container)).GetName();
                Version loInitVersion = oDLLName.Version;
                _AuditHandlerDLLVersionComplete = loInitVersion.Major.ToString();
                _AuditHandlerDLLVersionComplete = _AuditHandlerDLLVersionComplete + "." + loInitVersion.Minor.ToString();
                _AuditHandlerDLLVersionComplete = _AuditHandlerDLLVersionComplete + "." + loInitVersion.Build.ToString();
            }
            
            return _AuditHandlerDLLVersionComplete;
        }
    }
}
