/*
 * Represents an if condition as a boolean function of the expression evaluator.
 * RegisterToExpressionEvaluator declares a BooleanMethod named after the item key, with parameters
 * taken from the parameter tree and the inherited FunctionText as its body. GetIfResult then runs
 * that method through the inherited GetMethodResult and reduces the outcome to a plain bool. It
 * gives false for any error or missing input.
 */
using System;
using ExpressionEvaluator.Deklarations.Methods;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes;
using System.Collections.Generic;
using ValbeTo;
using AuditData.CustomAttributes;
using ExpressionEvaluator;
using ExpressionEvaluator.Variables;
using ExpressionEvaluator.Deklarations;
using ExpressionEvaluator.Deklarations.Classes;
using AuditData.DatastoreItems.ClassElements;

namespace AuditData.DatastoreItems.Branches
{
	[Serializable()]
	public sealed class IfItem : AuditData.DatastoreItems.ClassElements.BooleanFunctionItem
	{
		private static NLog.Logger _moLogger = NLog.LogManager.GetCurrentClassLogger();


		public IfItem()
		{
		}
		
	
		/// <summary>
		/// Turns every hyphen in the key text into an underscore, so a key text "ab-cd" gives
		/// "WENN_ab_cd". Registration uses this same name.
		/// </summary>
		public override string GetEvaluatorMethodName()
		{
			return "WENN_" + base.Key.ToString().Replace("-", "_");
		}

		public bool GetIfResult()
		{
			bool result = false;
			result = false;
			// A non-null LastRuntimeMethodException makes the result false without evaluating.
			if (LastRuntimeMethodException != null)
			{
				return false;
			}
			// Evaluates only when AssemblyBuilder allows this item to be invoked and its parameter
			// variables are complete; otherwise the result is false.
			if (AssemblyBuilder.CanItemInvoke(this) && this.IsParamVariablesCompleted())
			{
				try
				{
					// This is a direct cast, so a result of another type throws and is caught
					// below as false. A null result, or a Value that converts to false, also
					// yields false.
					ExpressionEvaluator.Variables.BooleanVariable oResult = (ExpressionEvaluator.Variables.BooleanVariable)this.GetMethodResult();
					if (oResult != null && Convert.ToBoolean(oResult.Value))
					{
						return true;
					}
				}
				catch (Exception ex)
				{
					ex.Message.ToString();
					result = false;
				}
			}

			return result;
		}

		public override AuditData.TreeNodes.BaseNode CreateNewReferenceNode()
		{
			return this.InitNewItemNode(new IfNode(), System.Guid.Empty);
		}

		public override ExpressionEvaluator.Deklarations.Classes.SharedClass RegisterToExpressionEvaluator(ExpressionEvaluator.Evaluator poEvaluator, ExpressionEvaluator.Deklarations.Classes.SharedClass poEvaluatorClass)
		{
			List<AbstractMethod.ParamDefinition> oFunctionParamDefs = new List<AbstractMethod.ParamDefinition>();

			// Without a parameter tree, the method is registered with an empty parameter list.
			if (ParameterTreeHandler != null)
			{
				// Parameters follow the order of the root's child nodes. Each node must be a
				// BaseClassElementNode whose Item is a BaseClassElementItem, or a cast throws.
				foreach (AuditData.TreeNodes.ClassElements.BaseClassElementNode oParameter in ParameterTreeHandler.RootNode.Nodes)
				{
					BaseClassElementItem item = (AuditData.DatastoreItems.ClassElements.BaseClassElementItem)oParameter.Item;
					oFunctionParamDefs.Add(item.GetExprEvalParmDef(oParameter.ParameterName));
				}
			}

			// Passes the key text as the last argument. The method returns the same class instance
			// it received, now holding this declaration.
			poEvaluatorClass.RegisterMethodDeklaration(new BooleanMethod(this.GetEvaluatorMethodName(), oFunctionParamDefs, base.FunctionText, base.Key.ToString()));

			return poEvaluatorClass;
		}


		public override Type GetNodeType()
		{
			return typeof(IfNode);
		}

		public override string DisplayNameOrType(bool pbDisplayItemType = false)
		{
			ValbeTo.Logging.TraceEnterMethods();
			string result;
			if (string.IsNullOrWhiteSpace(this.Name) || pbDisplayItemType)
			{
				result = "%Wenn";
			}
			else
			{
				result = this.Name;
			}
			ValbeTo.Logging.TraceLeaveMethods();
			return result;
		}
	}
}
