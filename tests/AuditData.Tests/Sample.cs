using System;
using AuditData.DatastoreItems;
using AuditData.DatastoreItems.Branches;
using AuditData.DatastoreItems.ClassElements;
using AuditData.DatastoreItems.Contents;
using AuditData.Handler;
using AuditData.TreeNodes;
using AuditData.TreeNodes.Branches;
using AuditData.TreeNodes.ClassElements;
using AuditData.TreeNodes.Contents;
using Xunit;

namespace AuditData.Tests
{
    /// <summary>
    /// A small audit container built through the code's own API: a class "Firma" with the numeric
    /// variable "Umsatz" (250), and a document with one chapter holding a paragraph that shows the
    /// value, a condition on it, a table and a list.
    /// </summary>
    internal sealed class Sample
    {
        public readonly Datastore DS = new Datastore();
        public readonly ClassTree Classes;
        public readonly DocumentTree Document;
        public readonly DialogTree Dialogs;
        public readonly ClassNode Company;
        public readonly NumericVariableNode Revenue;
        public readonly ChapterNode Chapter;
        public readonly ParagraphNode Paragraph;
        public readonly IfNode BigRevenue;
        public readonly TableNode Table;
        public readonly ListNode List;

        public Sample()
        {
            Classes = BaseTree.CreateTree<ClassTree>(DS);
            Document = BaseTree.CreateTree<DocumentTree>(DS);
            Dialogs = BaseTree.CreateTree<DialogTree>(DS);

            Company = Add<ClassNode>(Classes.RootNode, typeof(ClassItem), "Firma");
            Revenue = Add<NumericVariableNode>(Company, typeof(NumericVariableItem), "Umsatz");
            SetValue(Revenue.Item, 250m, new DateTime(2024, 1, 1));

            Chapter = Add<ChapterNode>(Document.RootNode, typeof(ChapterItem), "Kapitel", "Ergebnis");
            Paragraph = Add<ParagraphNode>(Chapter, typeof(ParagraphItem), "Absatz");
            Text(Paragraph, "Der Umsatz beträgt");
            Reference<NumericVariableNode>(Paragraph, Revenue.Item);
            Text(Paragraph, "Euro.");

            BigRevenue = Add<IfNode>(Chapter, typeof(IfItem), "Gross");
            BigRevenue.Item.ParameterTreeHandler = BaseTree.CreateTree<ParameterTree>(DS, BigRevenue.Item);
            Reference<NumericVariableNode>(BigRevenue.Item.ParameterTreeHandler.RootNode, Revenue.Item).ParameterName = "u";
            BigRevenue.Item.FunctionText = "result = u.Value > 100";
            Text(Add<ParagraphNode>(BigRevenue, typeof(ParagraphItem), "Gross-Absatz"), "Ein großer Umsatz.");

            Table = Add<TableNode>(Chapter, typeof(TableItem), "Tabelle");
            Add<TableColumnNode>(Table, typeof(TableColumnItem), "S1").Item.ColWidth = 30;
            Add<TableColumnNode>(Table, typeof(TableColumnItem), "S2").Item.ColWidth = 10;
            TableRowNode loRow = Add<TableRowNode>(Table, typeof(TableRowItem), "Z1");
            Text(Add<TableCellNode>(loRow, typeof(TableCellItem), "A1"), "Posten");
            Reference<NumericVariableNode>(Add<TableCellNode>(loRow, typeof(TableCellItem), "B1"), Revenue.Item);

            List = Add<ListNode>(Chapter, typeof(ListItem), "Liste");
            Text(List, "Erster Punkt");
            Text(Add<ListNode>(List, typeof(ListItem), "Unterliste"), "Unterpunkt");
        }

        public T Add<T>(BaseBranchNode poParent, Type poItemType, string psName, string psText = null) where T : BaseNode
        {
            BaseItem loItem = DS.CreateNewItem(poItemType);
            loItem.Name = psName;
            loItem.Text = psText ?? psName;
            T loNode = (T)loItem.CreateNewDeclarationNode();
            poParent.AddNode(loNode);
            return loNode;
        }

        public T Reference<T>(BaseBranchNode poParent, BaseItem poItem) where T : BaseNode
        {
            T loNode = (T)poItem.CreateNewReferenceNode();
            poParent.AddNode(loNode);
            return loNode;
        }

        public TextNode Text(BaseBranchNode poParent, string psText)
        {
            return Add<TextNode>(poParent, typeof(TextItem), "Text", psText);
        }

        public static void SetValue(BaseClassVariableItem poItem, object poValue, DateTime pdModified, string psUser = "pruefer")
        {
            poItem.Assignment = new ClassVariableAssignment() { Value = poValue };
            poItem.ValueModifyDateTime = pdModified;
            poItem.ValueModifyWinLogin = psUser;
        }

        /// <summary>
        /// Compiles the container's functions as the editor does before it builds a document.
        /// </summary>
        public void Compile()
        {
            Assert.Null(new AssemblyBuilder().Compile(DS, (ClassTreeRootNode)Classes.RootNode, (DocumentTreeRootNode)Document.RootNode, (DialogTreeRootNode)Dialogs.RootNode));
        }
    }
}
