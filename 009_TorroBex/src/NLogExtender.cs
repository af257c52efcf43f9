/*
 * Routes NLog events into an application callback. The constructor adds an ApplicationEventTarget
 * to the current LogManager configuration with a rule covering all loggers at Debug and above,
 * then reconfigures loggers that already exist. The target passes on only ApplicationEventInfo
 * events, and CatchEvent forwards them to the callback given at construction.
 */
using System;
using NLog;
using NLog.Config;
using NLog.Targets;

namespace TorroBex
{
	public class NLogExtender
	{
		#region Member

		private ApplicationEventTarget EventTarget;

		private ApplicationEventCallback moApplicationCallbackMethod;

		private void CatchEvent( ApplicationEventInfo eventInfo )
		{
			moApplicationCallbackMethod(eventInfo);
		}

		#endregion



		public NLogExtender( ApplicationEventCallback poCallback )
		{
			// move events to nlog
			EventTarget = new ApplicationEventTarget();
			EventTarget.EventReceived += CatchEvent;

			moApplicationCallbackMethod = poCallback;

			LogManager.Configuration.AddTarget("EventHandlerLog", EventTarget);

			// Step 4. Define rules
			var oRule1 = new LoggingRule("*", LogLevel.Debug, EventTarget);

			LogManager.Configuration.LoggingRules.Add(oRule1);
			LogManager.ReconfigExistingLoggers();
		}

		#region Subclass ApplicationEventInfo

		public delegate void ApplicationEventCallback( ApplicationEventInfo eventInfo );

		public class ApplicationEventInfo : LogEventInfo
		{
			// Public Methods - Constructors
			public ApplicationEventInfo(LogLevel level, string message) : base(level, "*", message) { }
		}

		public class ApplicationEventTarget : Target
		{
			public event Action<ApplicationEventInfo> EventReceived;

			protected override void Write(LogEventInfo logEvent)
			{
				// Any other LogEventInfo reaching this target is dropped silently.
				if (logEvent is ApplicationEventInfo)
					EventReceived?.Invoke((ApplicationEventInfo)logEvent);
			}
		}

		#endregion


	}
}
