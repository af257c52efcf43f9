/*
 * Boolean variable item: stores answers as bools and parses its fallback text with
 * StringToBoolean. It registers itself with the expression evaluator as a BooleanProperty named by
 * GetEvaluatorMethodName. SetValueToExpressionEvaluator copies the assignment, the parsed fallback
 * or a null value into the evaluator's BooleanVariable.
 */
using System;
using System.Collections.Generic;
using ExpressionEvaluator;
using ExpressionEvaluator.Deklarations.Classes;
using ExpressionEvaluator.Deklarations.Properties;
using ExpressionEvaluator.Variables;
using System.Windows.Forms;
using System.Xml.Serialization;
using AuditData.TreeNodes;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Branches;
using ValbeTo;
using NLog;



namespace AuditData.DatastoreItems.ClassElements
{
	[Serializable()]
	public sealed class BooleanVariableItem : BaseClassVariableItem
	{
        private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        public BooleanVariableItem()
            : base()
		{
		}


         public override string GetBaseValueTypeText()
        {
            return "Ja/Nein";
        }

        
         public override  Type GetBaseValueType()
        {
            return typeof(Boolean);
        }


        /// <summary>
        /// Returns an empty list when the fallback is empty or parses. Otherwise it returns one
        /// message carrying the parse error; for example, fallback "x" fails in Convert.ToBoolean.
        /// </summary>
        public override List<string> GetDeclarationErrors()
        {
            List<string> loResult = null;

            bool lbTmp = false;

            loResult = new List<string>();

            try
            {
                if (IsOptional())
                {
                    lbTmp = StringToBoolean(this.NotAssignedValue);
                }
            }
            catch (Exception ex)
            {
               loResult.Add("Optionaler Wert ist ungültig: " + ex.Message);
            }

            return loResult;
        }

		/// <summary>
		/// Any assignment counts as valid, including one flagged IsNull; the stored value itself is
		/// not inspected.
		/// </summary>
		public override Boolean HasValidValue()
		{
			Boolean lbResult = false;
			
			lbResult = false;

			if (IsAssigned)
			{
				lbResult = true;
			}


			return lbResult;
		}

		#region IExprEvalRegisterable Members

		public override  Type GetExprEvalValueType()
		{
			return typeof(BooleanVariable);
		}

        public override  Type GetNodeType()
		{
			return typeof(BooleanVariableNode);
		}

        public override  BaseNode CreateNewReferenceNode()
        {
            return InitNewItemNode(new BooleanVariableNode());
        }


        public override  SharedClass RegisterToExpressionEvaluator(Evaluator poEvaluator, SharedClass poEvaluatorClass)
        {
            poEvaluatorClass.RegisterPropertyDeklaration(new BooleanProperty(GetEvaluatorMethodName()));            

            return poEvaluatorClass;

        }

        /// <summary>
        /// Does nothing unless AssemblyBuilder reports the item can be invoked. An unanswered item
        /// without a fallback gets a null Value with IsNull false, so it is not presented as an
        /// explicit null answer. Any exception is kept in LastSetValueException, which
        /// ValueFormatedString then shows instead of the value.
        /// </summary>
        public override void SetValueToExpressionEvaluator()
        {
            try
            {
                LastSetValueException = null;

                if (AssemblyBuilder.CanItemInvoke(this))
                {
                    BooleanVariable loVariable = (BooleanVariable)AssemblyBuilder.CallVariableItem(this);

                    if (IsAssigned)
                    {
                        loVariable.Value = Assignment.Value;
                        loVariable.IsNull = Assignment.IsNull;
                    }
                    else if (IsOptional())
                    {
                        // Unlike the date and numeric items, the fallback is parsed before it is
                        // handed over, so "ja", "1" and "true" all become true.
                        loVariable.Value = StringToBoolean(this.NotAssignedValue);
                       loVariable.IsNull = false;
                    }
                    else
                    {
                        loVariable.Value = null;
                        loVariable.IsNull = false;
                    }
                }

            }
            catch (Exception ex)
            {
                LastSetValueException = new Exception("Laufzeitfehler: " + ex.Message);
            }
        }

        #endregion



        public override string DisplayNameOrType(bool pbDisplayItemType = false)
        {
            string lsResult = null;

            Logging.TraceEnterMethods();


            // The non-short-circuit | evaluates both sides. The type label is returned when the
            // name is blank or pbDisplayItemType is set.
            if ((String.IsNullOrWhiteSpace(Name) | pbDisplayItemType))
            {
                lsResult = "%Variable (ja/nein)";
            }
            else
            {
                lsResult = Name;
            }


           Logging.TraceLeaveMethods(); 
           return lsResult;
        }



        protected override Logger moLogger
        {
            get { return _moLogger; }
		}

        public override bool HasTestValue()
        {
            return false;
        }
    }
    	
}
