using System;

namespace ExpressionEvaluator.Exceptions
{
    /// <summary>
    /// Globale Basisklasse für den Expression-Evaluator
    /// </summary>
    public class ExpressionEvaluatorException : Exception
    {
        public ExpressionEvaluatorException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
        public ExpressionEvaluatorException(string psMessage):
            base(psMessage)
        {
        
        }
    }
    /// <summary>
    /// Exception wenn ein Circular-Aufruf entdeckt wird (max 1 Aufruf pro Methode im Call-Stack)
    /// </summary>
    public class CircularMethodException : ExpressionEvaluatorException
    {
        public CircularMethodException(string psMessage):base(psMessage)
        {
        
        }
        public CircularMethodException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
    
    }
    /// <summary>
    /// Exception innerhalb der Methode
    /// </summary>
    public class MethodBodyException : ExpressionEvaluatorException
    {
        public MethodBodyException(string psMessage):base(psMessage)
        {
        
        }
        public MethodBodyException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
    
    }
    /// <summary>
    /// Exception wenn eine Methode nicht gefunden wird
    /// </summary>
    public class MethodNotFoundException : ExpressionEvaluatorException
    {
        public MethodNotFoundException(string psMessage):base(psMessage)
        {
        
        }
        public MethodNotFoundException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
    }
    /// <summary>
    /// Exception wenn eine Eigenschaft nicht gefunden wird
    /// </summary>
    public class PropertyNotFoundException : ExpressionEvaluatorException
    {
        public PropertyNotFoundException(string psMessage):base(psMessage)
        {
        
        }
        public PropertyNotFoundException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
    }
    /// <summary>
    /// Exception wenn eine Klasse nicht gefunden wird
    /// </summary>
    public class ClassNotFoundException : ExpressionEvaluatorException
    {
        public ClassNotFoundException(string psMessage):base(psMessage)
        {
        
        }
        public ClassNotFoundException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
    }
    /// <summary>
    /// Exception wenn kein Assembly vorhanden ist
    /// </summary>
    public class AssemblyNotAvailableException : ExpressionEvaluatorException
    {
        public AssemblyNotAvailableException(string psMessage):base(psMessage)
        {
        
        }
        public AssemblyNotAvailableException(string psMessage, Exception poInnerException):
            base(psMessage, poInnerException)
        {
        
        }
    }

}
