using System;
using System.Collections.Generic;
using System.Xml.Serialization;
using ValbeTo;
using AuditData.TreeNodes;
using ExpressionEvaluator.Deklarations.Methods;
using ExpressionEvaluator.Deklarations.Properties;

namespace AuditData.DatastoreItems.ClassElements
{
	/// <summary>
	/// Item of the DateTime Function
	/// </summary>
	[Serializable]
	public sealed class DateTimeFunctionItem : BaseClassFunctionItem
	{
		#region private Variable
		/// <summary>
		/// Default input pattern day.month.four-digit year, e.g. 31.12.2024.
		/// </summary>
		private string _InputFormat = "dd.MM.yyyy";
		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of DateTimeFunctionItem
		/// </summary>
		public DateTimeFunctionItem() : base()
		{
		}

		#endregion
		
		#region Overrides

		/// <summary>
		/// Returns the result of the Excel-Type function
		/// </summary>
		/// <returns></returns>
		public override ExpressionEvaluator.Variables.AbstractVariable GetMethodResult()
		{
			// Exceptions from the evaluator call are recorded on the item instead of being thrown;
			// null signals the failure to callers.
			ExpressionEvaluator.Variables.AbstractVariable loReturn = null;
			loReturn = null;
			// es werden ausschließlich vom Funktionsbefehl geregelte Exceptions von außen gefangen
			try
			{
				// The cast to DateTimeVariable must match the DateTimeMethod registered below; a
				// different result type is caught as a runtime error.
				return (ExpressionEvaluator.Variables.DateTimeVariable)AssemblyBuilder.CallMethodItem(this);
			}
			catch (Exception loException)
			{
				this.LastRuntimeMethodException = loException;
			}
			return loReturn;
		}

		/// <summary>
		/// gets the type of the value
		/// </summary>
		/// <returns></returns>
		public override System.Type GetExprEvalValueType()
		{
			// This type must stay in step with the method class registered in
			// RegisterToExpressionEvaluator.
			return typeof(ExpressionEvaluator.Variables.DateTimeVariable);
		}

		/// <summary>
		/// gets the type of the node
		/// </summary>
		/// <returns></returns>
		public override System.Type GetNodeType()
		{
			return typeof(TreeNodes.ClassElements.DateTimeFunctionNode);
		}

		/// <summary>
		/// //  creates a new node of the item - overwrite
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new TreeNodes.ClassElements.DateTimeFunctionNode(), Guid.Empty);
		}

		/// <summary>
		/// Registers the method to the ExpressionEvaluator Class
		/// </summary>
		/// <param name="poEvaluator"></param>
		/// <param name="plkEvaluatorClass"></param>
		/// <returns></returns>
		public override ExpressionEvaluator.Deklarations.Classes.SharedClass RegisterToExpressionEvaluator(
				ExpressionEvaluator.Evaluator poEvaluator,
				ExpressionEvaluator.Deklarations.Classes.SharedClass poEvaluatorClass)
		{

			//	Vorbereitung der Parameter
			List<AbstractMethod.ParamDefinition> lkParamDef = new List<AbstractMethod.ParamDefinition>();
			// Each parameter child adds one definition in tree order; the order fixes the position
			// of each argument in the compiled method.
			if (this.ParameterTreeHandler != null)
			{
				foreach (TreeNodes.ClassElements.BaseClassElementNode child in this.ParameterTreeHandler.RootNode.Nodes)
				{
					lkParamDef.Add(((BaseClassElementItem)child.Item).GetExprEvalParmDef(child.ParameterName));
				}
			}
			//	Methode hinzufügen
			poEvaluatorClass.RegisterMethodDeklaration(
				new ExpressionEvaluator.Deklarations.Methods.DateTimeMethod(GetEvaluatorMethodName(),
																			  lkParamDef ,
																			  FunctionText ,
																			  this.Key.ToString()));
			return poEvaluatorClass;
		}

		/// <summary>
		/// return display string for tree view and property window name info
		/// </summary>
		/// <param name="pbDisplayItemType">if true always item and no names are shown</param>
		/// <returns></returns>
		public override string DisplayNameOrType(bool pbDisplayItemType = false)
		{
			String lsReturnValue = null;
			Logging.TraceEnterMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			if (String.IsNullOrWhiteSpace(this.Name) || pbDisplayItemType)
			{
				// The % prefix marks the generic label used when no name is set.
				lsReturnValue = "%Ergebnis (Datum)";
			}
			else
			{
				lsReturnValue = this.Name;
			}
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		/// <summary>
		/// Returns BaseValue type of Variable - primitive .Net type of Assigned value
		/// </summary>
		/// <returns></returns>
		public override Type GetBaseValueType()
		{
			// The underlying .NET type; InputFormat only governs how a date is entered.
			return typeof(DateTime);
		}

		/// <summary>
		/// Returns BaseValue text of Variable - a human readable value type
		/// </summary>
		/// <returns></returns>
		public override string GetBaseValueTypeText()
		{
			return "Datum/Uhrzeit";
		}

		#endregion

		#region public Properties

		/// <summary>
		/// Eingabeformat des Datums
		/// </summary>
		public string InputFormat
		{
			get
			{
				return _InputFormat;
			}
			set
			{
				_InputFormat = value;
			}
		}

		/// <summary>
		/// Logger
		/// </summary>
		protected override NLog.Logger moLogger
		{
			get
			{
				return _moLogger;
			}
		}

		#endregion

		#region Logging

		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();

		#endregion

	}

}
