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
	/// Item of the Numeric Function
	/// </summary>
	[Serializable]
	public sealed class NumericFunctionItem : BaseClassFunctionItem
	{
		#region private Variable

		#endregion

		#region Constructor

		/// <summary>
		/// creates new instance of NumericFunctionItem
		/// </summary>
		public NumericFunctionItem() : base()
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
			// Decimal rather than double, in line with the DecimalVariable and DecimalMethod used
			// by the evaluator.
			return typeof(Decimal);
		}

		/// <summary>
		/// Returns BaseValue text of Variable - a human readable value type
		/// </summary>
		/// <returns></returns>
		public override string GetBaseValueTypeText()
		{
			return "Zahl";
		}

		/// <summary>
		/// Returns the result of the Excel-Type function
		/// </summary>
		/// <returns></returns>
		public override ExpressionEvaluator.Variables.AbstractVariable GetMethodResult()
		{
			// A failed call leaves the exception on the item and returns null.
			ExpressionEvaluator.Variables.AbstractVariable loReturn = null;
			loReturn = null;
			// es werden ausschließlich vom Funktionsbefehl geregelte Exceptions von außen gefangen
			try
			{
				// The cast to DecimalVariable must match the DecimalMethod registration; a
				// mismatch ends up in LastRuntimeMethodException.
				return (ExpressionEvaluator.Variables.DecimalVariable)AssemblyBuilder.CallMethodItem(this);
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
			return typeof(ExpressionEvaluator.Variables.DecimalVariable);
		}

		/// <summary>
		/// gets the type of the node
		/// </summary>
		/// <returns></returns>
		public override System.Type GetNodeType()
		{
			// Item and node types are paired one to one.
			return typeof(TreeNodes.ClassElements.NumericFunctionNode);
		}

		/// <summary>
		/// //  creates a new node of the item - overwrite
		/// </summary>
		/// <returns></returns>
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new TreeNodes.ClassElements.NumericFunctionNode(), Guid.Empty);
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
				new ExpressionEvaluator.Deklarations.Methods.DecimalMethod(GetEvaluatorMethodName(),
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
				// The % prefix marks the generic type label.
				lsReturnValue = "%Ergebnis (numerisch)";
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
