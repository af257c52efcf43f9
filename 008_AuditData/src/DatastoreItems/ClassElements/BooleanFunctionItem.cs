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
	/// Item of the Boolean Function
	/// </summary>
	[Serializable]
	public class BooleanFunctionItem : BaseClassFunctionItem
	{
		#region Constructor

		/// <summary>
		/// creates new instance of BooleanFunction
		/// </summary>
		public BooleanFunctionItem() : base()
		{
		}

		#endregion

		#region Overrides
		/// <summary>
		/// gets the type of the value
		/// </summary>
		/// <returns></returns>
		public override Type GetExprEvalValueType()
		{
			// The evaluator result type has to agree with the cast in GetMethodResult and with the
			// BooleanMethod registered below.
			return typeof(ExpressionEvaluator.Variables.BooleanVariable);
		}

		/// <summary>
		/// gets the type of the node
		/// </summary>
		/// <returns></returns>
		public override System.Type GetNodeType()
		{
			return typeof(TreeNodes.ClassElements.BooleanFunctionNode);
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
			if (this.ParameterTreeHandler != null)
			{
				foreach (TreeNodes.ClassElements.BaseClassElementNode child in this.ParameterTreeHandler.RootNode.Nodes)
				{
					// Parameters are declared in the order of the parameter tree's child nodes, so
					// reordering the nodes changes the method signature.
					lkParamDef.Add(((BaseClassElementItem)child.Item).GetExprEvalParmDef(child.ParameterName));
				}
			}
			//	Methode hinzufügen
			poEvaluatorClass.RegisterMethodDeklaration(
				new ExpressionEvaluator.Deklarations.Methods.BooleanMethod(GetEvaluatorMethodName(),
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
				// The leading % marks a generic type label shown instead of a user-given name.
				lsReturnValue = "%Funktion (ja/nein)";
			}
			else
			{
				lsReturnValue = this.Name;
			}
			Logging.TraceLeaveMethods();  // wenn TraceOn, dann wird ein Logeitrag geschrieben, wenn verlassen wird 
			return lsReturnValue;
		}

		/// <summary>
		/// Returns the result of the Excel-Type function
		/// </summary>
		/// <returns></returns>
		public override ExpressionEvaluator.Variables.AbstractVariable GetMethodResult()
		{
			ExpressionEvaluator.Variables.AbstractVariable loReturn = null;
			// Any exception is recorded on the item and null is returned, which
			// ValueFormatedFunctionString reports as a runtime error.
			loReturn = null;
			// es werden ausschließlich vom Funktionsbefehl geregelte Exceptions von außen gefangen
			try
			{
				// A result that is not a BooleanVariable fails this cast and is recorded like any
				// other evaluation exception.
				return (ExpressionEvaluator.Variables.BooleanVariable)AssemblyBuilder.CallMethodItem(this);
			}
			catch (Exception loException)
			{
				this.LastRuntimeMethodException = loException;
			}
			return loReturn;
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

		#region public Functions

		//  überladung der CreateNewReferenceNode 
		public override BaseNode CreateNewReferenceNode()
		{
			// Guid.Empty is passed as the key for the new node.
			return this.InitNewItemNode(new TreeNodes.ClassElements.BooleanFunctionNode(), Guid.Empty);
		}

		public override Type GetBaseValueType()
		{
			return typeof(Boolean);
		}

		public override string GetBaseValueTypeText()
		{
			// Label shown to users for this type; German for yes/no.
			return "Ja/Nein";
		}

		#endregion

	}

}
