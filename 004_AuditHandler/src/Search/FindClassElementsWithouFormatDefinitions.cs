using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Serializer;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;

namespace AuditHandler.Search
{
	/// <summary>
	/// Search filter that reports numeric and date class elements whose declaration has no format.
	/// </summary>
	public sealed class FindClassElementsWithouFormatDefinitions : BaseSearchSettings
	{
		/// <summary>
		/// The tooltip is built from this text plus the time extension.
		/// </summary>
		public override string GetSearchShortDescription() { return "Datenstrukturelemente ohne Formatangabe"; }
		/// <summary>
		/// Der Hilfetext zur Suche
		/// </summary>
		/// <returns></returns>
		public override string GetTooltipInfo()
		{
			return GetSearchShortDescription() + this.GetTootipTimeExtension();
		}
		public override string GetSearchImageName() { return "variable"; }

		public override bool Match(BaseItem poItemToCheck, string psTempPath, ref string rsFindText)
		{
			// Only numbers and dates are shown through a format; an IfItem is a boolean function.
			if (poItemToCheck is NumericVariableItem || poItemToCheck is DateTimeVariableItem
				|| poItemToCheck is NumericFunctionItem || poItemToCheck is DateTimeFunctionItem)
			{
				BaseClassElementNode loDecNode = poItemToCheck.DeclarationNode as BaseClassElementNode;
				if (loDecNode != null && string.IsNullOrEmpty(loDecNode.ValueFormat))
				{
					rsFindText = "Keine Formatangabe in der Deklaration";
					return true;
				}
			}
			return false;
		}
	}
}
