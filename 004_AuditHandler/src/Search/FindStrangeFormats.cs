using System;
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
	/// Search filter that reports class element formats, on the declaration or on any referencing
	/// node, that do not fit the element: a format on a text or yes/no element, a format the value
	/// cannot be written with, or a number format that shows no digit at all. Each finding adds its
	/// own line.
	/// </summary>
	public sealed class FindStrangeFormats : BaseSearchSettings
	{
		/// <summary>
		/// The tooltip is built from this text plus the time extension.
		/// </summary>
		public override string GetSearchShortDescription() { return "Auffällige Formatangaben"; }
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
			rsFindText = "";
			if (!(poItemToCheck is BaseClassElementItem) || poItemToCheck is IfItem) return false;

			foreach (BaseNode loNode in poItemToCheck.NodesRefHandler.References.Values)
			{
				BaseClassElementNode loElementNode = loNode as BaseClassElementNode;
				if (loElementNode == null || string.IsNullOrEmpty(loElementNode.ValueFormat)) continue;
				string lsFormat = loElementNode.ValueFormat;
				string lsLine = "";

				if (poItemToCheck is StringVariableItem || poItemToCheck is StringFunctionItem
					|| poItemToCheck is BooleanVariableItem || poItemToCheck is BooleanFunctionItem)
				{
					lsLine = "Formatangabe '" + lsFormat + "' bei einem Text- oder Ja/Nein-Element";
				}
				else
				{
					// A sample value shows what the format makes of a number or a date.
					object loSample = (poItemToCheck is NumericVariableItem || poItemToCheck is NumericFunctionItem)
						? 1234.5m : new DateTime(2001, 2, 3);
					try
					{
						string lsSample = String.Format("{0:" + lsFormat + "}", loSample);
						if (loSample is decimal && lsSample.IndexOfAny("0123456789".ToCharArray()) < 0)
						{
							lsLine = "Formatangabe '" + lsFormat + "' zeigt keine Ziffer des Werts";
						}
					}
					catch (FormatException)
					{
						lsLine = "Formatangabe '" + lsFormat + "' ist ungültig";
					}
				}

				if (lsLine != "" && !rsFindText.Contains(lsLine)) rsFindText = rsFindText + "\n" + lsLine;
			}

			rsFindText = rsFindText.Trim('\n');
			return rsFindText != "";
		}
	}
}
