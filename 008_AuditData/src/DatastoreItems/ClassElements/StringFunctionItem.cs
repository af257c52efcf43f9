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
	/// Item of the String Function (has a result len > 0)
	/// </summary>
	[Serializable]
	public sealed class StringFunctionItem : BaseClassFunctionItem
	{
		#region private Variable

		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of StringFunctionItem
		/// </summary>
		public StringFunctionItem() : base()
		{
		}

		#endregion
		
		#region Overrides
		/// <summary>
		/// Returns BaseValue type of Variable - primitive .Net type of Assigned value
		/// </summary>
		/// <returns></returns>
		public override Type GetBaseValueType()
		{
			// The result is held as a plain .NET string.
			return typeof(String);
		}

		/// <summary>
		/// Returns BaseValue text of Variable - a human readable value type
		/// </summary>
		/// <returns></returns>
		public override string GetBaseValueTypeText()
		{
			return "Text";
		}

		/// <summary>
		/// Returns the result of the Excel-Type function
		/// </summary>
		/// <returns></returns>
		public override ExpressionEvaluator.Variables.AbstractVariable GetMethodResult()
		{
			// A failed evaluation is recorded on the item and null is returned.
			ExpressionEvaluator.Variables.AbstractVariable loReturn = null;
			loReturn = null;
			// es werden ausschließlich vom Funktionsbefehl geregelte Exceptions von außen gefangen
			try
			{
				// The cast to StringVariable must match the StringMethod registration; a mismatch
				// is caught as a runtime error.
				return (ExpressionEvaluator.Variables.StringVariable)AssemblyBuilder.CallMethodItem(this);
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
			// This type must stay in step with StringMethod below.
			return typeof(ExpressionEvaluator.Variables.StringVariable);
		}

		/// <summary>
		/// gets the type of the node
		/// </summary>
		/// <returns></returns>
		public override System.Type GetNodeType()
		{
			return typeof(TreeNodes.ClassElements.StringFunctionNode);
		}

		/// <summary>
		/// //  creates a new node of the item - overwrite
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new TreeNodes.ClassElements.StringFunctionNode(), Guid.Empty);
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
			// Parameter definitions follow the order of the parameter tree's child nodes.
			if (this.ParameterTreeHandler != null)
			{
				foreach (TreeNodes.ClassElements.BaseClassElementNode child in this.ParameterTreeHandler.RootNode.Nodes)
				{
					lkParamDef.Add(((BaseClassElementItem)child.Item).GetExprEvalParmDef(child.ParameterName));
				}
			}
			//	Methode hinzufügen
			poEvaluatorClass.RegisterMethodDeklaration(
				new ExpressionEvaluator.Deklarations.Methods.StringMethod(GetEvaluatorMethodName(),
																			  lkParamDef ,
																			  FunctionText,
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
				// The % prefix marks the generic type label.
				lsReturnValue = "%Ergebnis (alphanumerisch)";
			}
			else
			{
				lsReturnValue = this.Name;
			}
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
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
