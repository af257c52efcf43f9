/*
 * Date/time variable item, registered with the expression evaluator as a DateTimeProperty and
 * backed by a DateTimeVariable. Its fallback text is checked with Convert.ToDateTime but handed to
 * the evaluator as text; ValueFormatedString converts it only for formatted display. InputFormat
 * and the two picker flags are design-time settings kept with the item.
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
	public sealed class DateTimeVariableItem : BaseClassVariableItem
	{
		#region  Eigenschaften - DesignTime
        private string _DefaultValue = string.Empty;

		/// <summary>
		/// Default custom .NET date pattern: two-digit day, two-digit month and four-digit year,
		/// separated by dots.
		/// </summary>
		private string _InputFormat = "dd.MM.yyyy";
		private bool _ShowDatePicker = true;
		private bool _ShowTimePicker;


		#endregion

        private static Logger _moLogger = LogManager.GetCurrentClassLogger();

		public DateTimeVariableItem() : base()
		{
		}

	

		/// <summary>
		/// As with the other variable items, any assignment counts as valid, including one flagged
		/// IsNull.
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
        /// Parses the fallback with Convert.ToDateTime under the current culture, so the same text
        /// can pass on one machine and fail on another. An empty fallback is skipped. Returns one
        /// message on failure, otherwise an empty list.
        /// </summary>
        public override List<string> GetDeclarationErrors()
        {
            List<string> loResult = null;

            DateTime lbTmp;

            loResult = new List<string>();

            loResult = new List<string>();

            try
            {
                if (IsOptional())
                {
                    lbTmp = Convert.ToDateTime(this.NotAssignedValue);
                }
            }
            catch (Exception ex)
            {
                loResult.Add("Optionaler Wert ist ungültig: " + ex.Message);

            }
 
            return loResult;
        }

        public override string GetBaseValueTypeText()
        {
            return "Datum/Uhrzeit";
        }
        public override Type GetBaseValueType()
        {
            return typeof(DateTime);
        }

		#region IExprEvalRegisterable Members

		public override  Type GetExprEvalValueType()
		{
			return typeof(DateTimeVariable);
		}

        public override  Type GetNodeType()
		{
			return typeof(DateTimeVariableNode);
		}

 
		public override BaseNode CreateNewReferenceNode()
		{
			return InitNewItemNode(new DateTimeVariableNode());
		}


        public override  SharedClass RegisterToExpressionEvaluator(Evaluator poEvaluator, SharedClass poEvaluatorClass)
        {
            poEvaluatorClass.RegisterPropertyDeklaration(new DateTimeProperty(GetEvaluatorMethodName()) );            

            return poEvaluatorClass;
        }

		/// <summary>
		/// Same order as the other items: assignment first, then fallback, then a null value with
		/// IsNull false. The fallback goes in as the raw NotAssignedValue string, not as a parsed
		/// DateTime. Exceptions from the lookup or the setters end up in LastSetValueException.
		/// </summary>
		public override void SetValueToExpressionEvaluator()
		{
			try
			{
				LastSetValueException = null;

				if (AssemblyBuilder.CanItemInvoke(this))
				{
                    DateTimeVariable loVariable = (DateTimeVariable)AssemblyBuilder.CallVariableItem(this);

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
                lsResult = "%Variable (Datum)";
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
		
		public bool ShowDatePicker
		{
			get
			{
				return _ShowDatePicker;
			}
			set
			{
				_ShowDatePicker = value;
			}
		}
		
		public bool ShowTimePicker
		{
			get
			{
				return _ShowTimePicker;
			}
			set
			{
				_ShowTimePicker = value;
			}
		}

        protected override Logger moLogger
        {
            get { return _moLogger; }
		}
	}

}
