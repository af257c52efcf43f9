/*
 * Renders a class declaration as a Visual Basic NotInheritable class. The output starts with a
 * header line, then lists nested classes, then variables, then expressions, each section under its
 * own marker comment, and closes with End Class. Nested classes render through their own
 * GetDeclarationText, so the whole registered tree appears as nested blocks.
 */
using System.Collections.Generic;
using ExpressionEvaluator.Deklarations.Methods;
using ExpressionEvaluator.Deklarations.Properties;

namespace ExpressionEvaluator.Deklarations.Classes
{

    public sealed class SharedClass : AbstractClass
    {
        public SharedClass(string psID) : base(psID)
        {
        }


        public override string GetDeclarationText()
        {
            System.Text.StringBuilder sbClass = new System.Text.StringBuilder();
            // The ID goes into the header unchanged; the base constructor has already checked it
            // with the evaluator's name test.
            sbClass.AppendLine("Public NotInheritable  Class " + ID);
            

            sbClass.AppendLine("'============ SubClasses =============");
            foreach (KeyValuePair<string, AbstractClass> oClass in _RegisteredClasses)
            {
                sbClass.AppendLine(oClass.Value.GetDeclarationText());
            }

            sbClass.AppendLine("'============ Variables =============");
            foreach (KeyValuePair<string, AbstractProperty> oClass in _RegisteredProperties)
            {
                sbClass.AppendLine(oClass.Value.GetDeclarationText());
            }

            sbClass.AppendLine("'============ Expressions =============");
            foreach (KeyValuePair<string, AbstractMethod> oExpression in _RegisteredMethods)
            {
                sbClass.AppendLine(oExpression.Value.GetDeclarationText());
            }
            sbClass.AppendLine("End Class");

            return sbClass.ToString();

        }
    }
}
