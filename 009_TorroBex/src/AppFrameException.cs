/*
 * Exception that carries a solution text, the name and declaring class of the method that raised
 * it, and an error namespace and number. Three constructors find that method themselves by taking
 * one frame up the current stack. The fourth constructor takes the method, namespace and number
 * from its caller. Where these are not given, ErrorNumber is 0 and ErrorNamespace is empty.
 */
using System;
using System.Diagnostics;
using System.Reflection;

namespace TorroBex
{
	/// <summary>
	/// Delivers the detail information from an exception.
	/// </summary>
	public class AppFrameException : Exception
	{
		public string SolutionDetails;
		public string MethodName;
		public string ClassName;
		public string ErrorNamespace;
		public long ErrorNumber;

        public AppFrameException(string psMessage, string psSolutionDetails) : base(psMessage)
        {
            SolutionDetails = psSolutionDetails;

            StackTrace _oStackTrace = new StackTrace();
            // Frame 0 is this constructor, so frame 1 is the method that created the exception.
            System.Diagnostics.StackFrame _oStackFrame = _oStackTrace.GetFrame(1);
            MethodBase _oMethod = _oStackFrame.GetMethod();

            this.MethodName = _oMethod.Name;
            this.ClassName = _oMethod.DeclaringType.ToString();
            this.ErrorNumber = 0;
            this.ErrorNamespace = "";
        }

		public AppFrameException(string psMessage): base(psMessage)
		{
            StackTrace _oStackTrace = new StackTrace();
            // When a derived constructor such as BindingException's chains here, frame 1 is that
            // constructor, so MethodName becomes .ctor and ClassName the derived type.
            System.Diagnostics.StackFrame _oStackFrame = _oStackTrace.GetFrame(1);
            MethodBase _oMethod = _oStackFrame.GetMethod();

			this.MethodName = _oMethod.Name;
			this.ClassName = _oMethod.DeclaringType.ToString();
			this.ErrorNumber = 0;
			this.ErrorNamespace = "";

            // Set to an empty string rather than left null, unlike the two-argument constructor,
            // which stores whatever solution text it is given.
            this.SolutionDetails = "";

		}
		public AppFrameException(string psMessage, string psSolutionDetails, Exception poInnerException)
			: base(psMessage, poInnerException)
		{
			StackTrace _oStackTrace = new StackTrace();
			System.Diagnostics.StackFrame _oStackFrame = _oStackTrace.GetFrame(1);
			MethodBase _oMethod = _oStackFrame.GetMethod();

			this.MethodName = _oMethod.Name;
			this.ClassName = _oMethod.DeclaringType.ToString();
			this.ErrorNumber = 0;
			this.ErrorNamespace = "";

			this.SolutionDetails = psSolutionDetails;

		}

		public AppFrameException(string psMessage, string psSolutionDetails, System.Exception poInnerException, string psErrNamespace, long plErrNumber, System.Reflection.MethodBase poMethod)
			: base(psMessage, poInnerException)
		{
			// The caller supplies the method, for example MethodBase.GetCurrentMethod(), so no
			// stack walk happens here.
			this.MethodName = poMethod.Name;
			this.ClassName = poMethod.DeclaringType.ToString();
			this.ErrorNumber = plErrNumber;
			this.ErrorNamespace = psErrNamespace;

			this.SolutionDetails = psSolutionDetails;

		}




		private void SetStackTrace()
		{

			StackTrace _oStackTrace = new StackTrace();
			StackFrame[] _aoStackFrames;
			_aoStackFrames = _oStackTrace.GetFrames();


			foreach (StackFrame _oStackFrame in _aoStackFrames)
			{
				MethodBase _oMethod = _oStackFrame.GetMethod();
			}

		}

	}

}
