// Stand-in for the bcParser math-parser component (Bestcode.MathParser.MathParser): holds the expression and its
// variables and hands the evaluation on to NCalc (package NCalcSync). Variable names are matched without regard to case.
using System;
using System.Collections.Generic;
using NCalc;

namespace Bestcode.MathParser
{
    public class MathParser
    {
        private readonly Dictionary<string, object> _vars = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public string Expression { get; set; } = "";

        public void DeleteAllVars()
        {
            _vars.Clear();
        }

        /// <summary>Defines (or redefines) a variable with a value; the third argument is not used.</summary>
        public void CreateVar(string name, double value, object tag)
        {
            _vars[name] = value;
        }

        /// <summary>The value of Expression; throws when it does not parse or names an unknown variable or function.</summary>
        public double Evaluate()
        {
            var expression = new NCalc.Expression(Expression, ExpressionOptions.IgnoreCaseAtBuiltInFunctions);
            expression.EvaluateParameter += (name, args) =>
            {
                object value;
                if (_vars.TryGetValue(name, out value)) args.Result = value;
            };
            return Convert.ToDouble(expression.Evaluate());
        }
    }
}
