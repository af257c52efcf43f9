/*
 * Numeric variable item with decimal as its base type, registered with the expression evaluator as
 * a DecimalProperty and backed by a DecimalVariable. It checks the fallback text with
 * Convert.ToDecimal and passes it to the evaluator as text. It also keeps design-time settings for
 * optional bounds, an input format and an import inversion flag. ValueFormatedString in the base
 * class converts the fallback to decimal before applying a display format.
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
    public sealed class NumericVariableItem : BaseClassVariableItem
    {
        #region  Eigenschaften - DesignTime
        /// <summary>
        /// The bound flags and the bound values are stored independently. Nothing here checks that
        /// MinValue is at most MaxValue.
        /// </summary>
        private bool _UseMinValue;
        private bool _UseMaxValue;


        private bool _InvertImportValue;
        private decimal _MinValue = 0.0M;
        private decimal _MaxValue = 1M;
        private string _InputFormat = "0";

        #endregion

        private static Logger _moLogger = LogManager.GetCurrentClassLogger();

        public NumericVariableItem()
            : base()
        {
        }




        /// <summary>
        /// Any assignment counts as valid; the value is not compared with MinValue or MaxValue
        /// here.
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



        /// <summary>
        /// Convert.ToDecimal uses the current culture's separators. For example, "1,5" is one and a
        /// half where the comma is the decimal separator, but 15 where it is the group separator.
        /// An empty fallback is skipped, and a failure adds one message.
        /// </summary>
        public override List<string> GetDeclarationErrors()
        {
            List<string> loResult = null;
            decimal ldbTmp;

            loResult = new List<string>();

            loResult = new List<string>();

            try
            {
                if (IsOptional())
                {
                    ldbTmp = Convert.ToDecimal(this.NotAssignedValue);
                }
            }
            catch (Exception ex)
            {
               loResult.Add("Optionaler Wert ist ungültig: " + ex.Message);

            }
 
            return loResult;
        }

        public override Type GetBaseValueType()
        {
            return typeof(Decimal);
        }

        public override string GetBaseValueTypeText()
        {
            return "Zahl";
        }





        #region IExprEvalRegisterable Members

        public override  Type GetExprEvalValueType()
        {
            return typeof(DecimalVariable);
        }

        public override  Type GetNodeType()
        {
            return typeof(NumericVariableNode);
        }

        public override  BaseNode CreateNewReferenceNode()
        {
            return InitNewItemNode(new NumericVariableNode());
        }

        /// <summary>
        /// Adds one DecimalProperty under the "PROP_" name and returns the same SharedClass it was
        /// given.
        /// </summary>
        public override  SharedClass RegisterToExpressionEvaluator(Evaluator poEvaluator, SharedClass poEvaluatorClass)
        {
            poEvaluatorClass.RegisterPropertyDeklaration(new DecimalProperty(GetEvaluatorMethodName()) );            

            return poEvaluatorClass;

        }

        /// <summary>
        /// Same order as the Boolean item, except the fallback is passed as raw text rather than a
        /// parsed decimal. Failures from CallVariableItem or the Value setter are kept in
        /// LastSetValueException for display.
        /// </summary>
        public override void SetValueToExpressionEvaluator()
        {
            try
            {
                LastSetValueException = null;

                if (AssemblyBuilder.CanItemInvoke(this))
                {
                    DecimalVariable loVariable = (DecimalVariable)AssemblyBuilder.CallVariableItem(this);

                    if (IsAssigned)
                    {
                        loVariable.Value = Assignment.Value;
                        loVariable.IsNull = Assignment.IsNull;
                    }
                    else if (IsOptional())
                    {
                        loVariable.Value = NotAssignedValue;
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

            if ((String.IsNullOrWhiteSpace(Name) | pbDisplayItemType))
            {
                lsResult = "%Eingabe (numerisch)";
            }
            else
            {
                lsResult = Name;
            }


            Logging.TraceLeaveMethods(); 
            return lsResult;
        }


        public override bool HasTestValue()
        {
            return false;
        }


        #region Eigenschaften - DesignTime



        public bool InvertImportValue
        {
            get
            {
                return _InvertImportValue;
            }
            set
            {
                _InvertImportValue = value;
            }
        }

        public bool UseMinValue
		{
			get
			{
				return _UseMinValue;
			}
			set
			{
				_UseMinValue = value;
			}
		}
		
		public decimal MinValue
		{
			get
			{
				return _MinValue;
			}
			set
			{
				_MinValue = value;
			}
		}

        public bool UseMaxValue
		{
			get
			{
				return _UseMaxValue;
			}
			set
			{
				_UseMaxValue = value;
			}
		}
		
		public decimal MaxValue
		{
			get
			{
				return _MaxValue;
			}
			set
			{
				_MaxValue = value;
			}
		}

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
        #endregion

        protected override Logger moLogger
        {
            get { return _moLogger; }
		}
    }

}
